/*
 * Loads one bolt's data, chosen by its ident number, into this object's public lists and fields,
 * with one getter for each kind of data. Each getter first passes its target field by ref to the
 * job's Q3AccessFunc. Only when that returns false is the field replaced with the result of the
 * matching Syleza_API call. Callers read the field after the call, so each call overwrites what
 * the previous call of the same kind stored. The three typed data getters may place a multi-entry
 * index list in the job's Cst table under a negative key and remove it afterwards.
 */
using System.Collections.Generic;
using API_Interface.Geometry;

namespace API_Interface.FunctionalityLayer
{
    /// <summary>
    /// Fetches one bolt's data into public lists and fields. Every getter first tries
    /// MyJob.Q3AccessFunc and calls the syleza API directly only when that returns false.
    /// </summary>
    public class BoltFunctionality
    {
        public List<string> BoltStringData;
        public List<int> BoltIntegerData;
        public List<double> BoltDoubleData;
        public List<Point3D> CosPoints;
        public List<Point3D> BoltPoints;
        public List<int> BoltPartners;

        public string StringIndexValue;
        public int IntegerIndexValue;
        public double DoubleIndexValue;

        /// <summary>
        /// The shared job object handles every Q3AccessFunc call and every Cst import and removal
        /// made by this instance.
        /// </summary>
        public JobFunctionality MyJob;

        /// <summary>
        /// All six lists are created here, so the getters can Clear them and pass them by ref
        /// without checking for null.
        /// </summary>
        public BoltFunctionality(JobFunctionality _myJob)
        {
            BoltStringData = new List<string>();
            BoltIntegerData = new List<int>();
            BoltDoubleData = new List<double>();
            CosPoints = new List<Point3D>();
            BoltPoints = new List<Point3D>();
            BoltPartners = new List<int>();
            // The integer and double index values start at 0, and the string value starts empty.
            StringIndexValue = string.Empty;
            MyJob = _myJob;
        }

        ~BoltFunctionality()
        {
        }

        #region Restful Calls
        /// <summary>
        /// IndexList.Count should always be one
        /// </summary>
        /// <param name="BoltIdentNumber"></param>
        /// <param name="IndexList"></param>
        public void GetStringData(int BoltIdentNumber, List<int> IndexList = null)
        {
            // The key defaults to 0, and it stays 0 when IndexList is null or contains a 0
            // anywhere. A single-entry list such as [5] gives key 5. A longer list such as [3,7]
            // is imported through CstImportInts, and the returned number is negated, so a key
            // below zero marks an imported list that must be removed after the fetch. An empty
            // list passes the zero check and throws when IndexList[0] is read.
            int importKey_idx_uniques = 0;
            if (IndexList != null && IndexList.Count > 1 && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = -MyJob.CstImportInts(IndexList, 20240419, 20240420);
            else if (IndexList != null && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = IndexList[0];
            // When the direct call is used, BoltStringData becomes the returned list instance
            // rather than a refilled copy of the old one.
            if (!MyJob.Q3AccessFunc(ref BoltStringData, "GetBoltStringData", BoltIdentNumber, importKey_idx_uniques))
                BoltStringData = Syleza_API.Bolt_FuncionalityLayer.GetBoltStringData(BoltIdentNumber, importKey_idx_uniques);

            // clean Cst table
            if (importKey_idx_uniques < 0) MyJob.CstRemove(-importKey_idx_uniques, 20240419, 20240420);
        }

        /// <summary>
        /// IndexList.Count should always be one
        /// </summary>
        /// <param name="BoltIdentNumber"></param>
        /// <param name="IndexList"></param>
        public void GetIntegerData(int BoltIdentNumber, List<int> IndexList = null)
        {
            // The key is built by the same rules as in GetStringData, including the removal of any
            // imported Cst entry afterwards.
            int importKey_idx_uniques = 0;
            if (IndexList != null && IndexList.Count > 1 && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = -MyJob.CstImportInts(IndexList, 20240419, 20240420);
            else if (IndexList != null && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = IndexList[0];
            if (!MyJob.Q3AccessFunc(ref BoltIntegerData, "GetBoltIntegerData", BoltIdentNumber, importKey_idx_uniques))
                BoltIntegerData = Syleza_API.Bolt_FuncionalityLayer.GetBoltIntegerData(BoltIdentNumber, importKey_idx_uniques);

            // clean Cst table
            if (importKey_idx_uniques < 0) MyJob.CstRemove(-importKey_idx_uniques, 20240419, 20240420);
        }

        /// <summary>
        /// IndexList.Count should always be one
        /// </summary>
        /// <param name="BoltIdentNumber"></param>
        /// <param name="IndexList"></param>
        public void GetDoubleData(int BoltIdentNumber, List<int> IndexList = null)
        {
            // The key is built by the same rules as in GetStringData.
            int importKey_idx_uniques = 0;
            if (IndexList != null && IndexList.Count > 1 && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = -MyJob.CstImportInts(IndexList, 20240419, 20240420);
            else if (IndexList != null && IndexList.IndexOf(0) < 0)
                importKey_idx_uniques = IndexList[0];
            if (!MyJob.Q3AccessFunc(ref BoltDoubleData, "GetBoltDoubleData", BoltIdentNumber, importKey_idx_uniques))
                BoltDoubleData = Syleza_API.Bolt_FuncionalityLayer.GetBoltDoubleData(BoltIdentNumber, importKey_idx_uniques);

            // clean Cst table
            if (importKey_idx_uniques < 0) MyJob.CstRemove(-importKey_idx_uniques, 20240419, 20240420);
        }

        /// <summary>
        /// Retrieves and decomposes the ideal cross section of the barrel. It refers to the unmodified
        /// cross section 
        /// </summary>
        /// <param name="BoltIdentNumber"></param>
        public void GetCos(int BoltIdentNumber)
        {
            // CosPoints is cleared before the fetch, so it stays empty when the fetch does not
            // yield exactly 12 values.
            CosPoints.Clear();
            List<double> CosList = new List<double>();
            if (!MyJob.Q3AccessFunc(ref CosList, "GetBoltCos", BoltIdentNumber, -99999999))
                CosList = Syleza_API.Bolt_FuncionalityLayer.GetBoltCos(BoltIdentNumber);
            // Any other count is dropped without an error.
            if (CosList.Count == 12)
            {
                // The values are read as four consecutive x,y,z triples. For example, 1..12 gives
                // (1,2,3), (4,5,6), (7,8,9) and (10,11,12).
                for (int i = 0; i < 12; i += 3)
                    CosPoints.Add(new Point3D(CosList[i], CosList[i + 1], CosList[i + 2]));
            }
        }

        /// <summary>
        /// Retrieves and decomposes the points of the center line, of the this bolt
        /// </summary>
        /// <param name="BoltIdentNumber"></param>
        public void GetPoints(int BoltIdentNumber)
        {
            List<double> Points = new List<double>();
            if (!MyJob.Q3AccessFunc(ref Points, "GetBoltPoints", BoltIdentNumber, -99999999))
                Points = Syleza_API.Bolt_FuncionalityLayer.GetBoltPoints(BoltIdentNumber);
            // The old points are cleared only after the fetch has returned.
            BoltPoints.Clear();
            // A count that is not a multiple of three adds the complete triples and then throws
            // when a missing trailing value is read. With 7 values, two points are added before
            // Points[7] throws.
            for (int i = 0; i < Points.Count; i += 3)
                BoltPoints.Add(new Point3D(Points[i], Points[i + 1], Points[i + 2]));
        }

        /// <summary>
        /// Retrieves the bolts it is connected (partners) to
        /// </summary>
        /// <param name="IdentNumber"></param>
        public void GetPartners(int IdentNumber)
        {
            // The list is cleared first, so a caller holding the old list reference sees it empty
            // whenever the direct API call replaces the field with a new list.
            BoltPartners.Clear();
            if (!MyJob.Q3AccessFunc(ref BoltPartners, "GetBoltPartners", IdentNumber, -99999999))
                BoltPartners = Syleza_API.Bolt_FuncionalityLayer.GetBoltPartners(IdentNumber);
        }
        #endregion

        #region Rest Methods1
        public void GetIndexedStringValue(int BoltIdentNumber, int Index)
        {
            if (!MyJob.Q3AccessFunc(ref StringIndexValue, "GetStringAttByIndex", BoltIdentNumber, Index))
                StringIndexValue = Syleza_API.Bolt_FuncionalityLayer.GetStringAttByIndex(BoltIdentNumber, Index);
        }

        public void GetIndexedIntegerValue(int BoltIdentNumber, int Index)
        {
            // Unlike the other two indexed getters, this fallback goes through
            // Profile_FuncionalityLayer, and its result is cast to int.
            if (!MyJob.Q3AccessFunc(ref IntegerIndexValue, "GetIntegerAttByIndex", BoltIdentNumber, Index))
                IntegerIndexValue = (int)Syleza_API.Profile_FuncionalityLayer.GetIntegerAttByIndex(BoltIdentNumber, Index);
        }

        public void GetIndexedDoubleValue(int BoltIdentNumber, int Index)
        {
            if (!MyJob.Q3AccessFunc(ref DoubleIndexValue, "GetDoubleAttByIndex", BoltIdentNumber, Index))
                DoubleIndexValue = (double)Syleza_API.Bolt_FuncionalityLayer.GetDoubleAttByIndex(BoltIdentNumber, Index);
        }
        #endregion
    }
}
