using System;
using System.Collections.Generic;
using System.Linq;
using API_Interface.Geometry;

namespace API_Interface.FunctionalityLayer
{
    /// <summary>
    /// Reads weld data from the model into public fields; each read replaces the matching field, so
    /// callers read the result from the field after the call returns.
    /// </summary>
    public class WeldFunctionality
    {
        /// <summary>
        /// List to store Integer Values. It is refreshed when functions to read Welds are called
        /// </summary>
        public List<int> WeldIntegerData;
        /// <summary>
        /// List to store temporarily values
        /// </summary>
        private List<int> InternalList;
        /// <summary>
        /// List to store String Values. It is refreshed when functions to read Welds are called
        /// </summary>
        public List<string> WeldStringData;
        /// <summary>
        /// List to store Coordinates of Weld. Used for back compatibility with Version C# 3.0.1
        /// </summary>
        private List<double> ListofCosOfWeld;

        /// <summary>
        /// List to store Coordinates of Weld.
        /// </summary>
        public List<Point3D> CosPoints;
        /// <summary>
        /// List to store Coordinates of Weld.
        /// </summary>
        public List<Point3D> PolygonList;
        
        /// <summary>
        /// List to store Double Values. It is refreshed when functions to read Welds are called
        /// </summary>
        public List<double> WeldDoubleData;
        /// <summary>
        /// List to store Connected Items. Used for back compatibility with Version C# 3.0.1
        /// </summary>
        public List<int> ConnectedItems;
        /// <summary>
        /// Integer value based on the index used in functions GetIndexedXXXXValue.
        /// </summary>
        public int IntegerIndexValue;
        /// <summary>
        /// String value based on the index used in functions GetIndexedXXXXValue.
        /// </summary>
        public string StringIndexValue;
        /// <summary>
        /// Double value based on the index used in functions GetIndexedXXXXValue.
        /// </summary>
        public double DoubleIndexValue;
        /// <summary>
        /// List of connected profiles. It is refreshed when functions to read Welds are called
        /// </summary>
        public List<int> AssociatedProfiles;
        /// <summary>
        /// Object access for Job
        /// </summary>
        public JobFunctionality MyJob;

      
        /// <summary>
        /// WeldFunctionality Constructor
        /// </summary>
        /// <param name="_myJob">Job Functionality access</param>
        public WeldFunctionality(JobFunctionality _myJob)
        {
            WeldIntegerData = new List<int>();
            InternalList = new List<int>(4);
            WeldStringData = new List<string>();
            IntegerIndexValue = 0;
            StringIndexValue = "Null";
            DoubleIndexValue = 0.0;
            WeldDoubleData = new List<double>();
            CosPoints = new List<Point3D>();
            PolygonList = new List<Point3D>();
            ListofCosOfWeld = new List<double>(12);
            ConnectedItems = new List<int>();
            AssociatedProfiles = new List<int>();
            MyJob = _myJob;
        }


        /// <summary>
        /// WeldFunctionality Destructor
        /// </summary>
        ~WeldFunctionality()
        {

        }



        /// <summary>
        /// Gets the Weld integer Data
        /// </summary>
        /// <param name="WeldIdentNumber">The Weld's Unique Identification number</param>
        /// <param name="IndexList">List of indexes to use</param>
        public void GetIntegerData(int WeldIdentNumber, List<int> IndexList = null)
        {
            int index = 0;
            if(IndexList != null)
            {
                if (IndexList.Count > 1)
                {
                    // With more than one index, the list is imported and the returned handle is
                    // negated; a negative index tells the read call to use that imported list
                    // instead of a single attribute index.
                    index = -(MyJob.CstImportInts(IndexList, 20240419, 20240420));
                }
                else
                {
                    // Exactly one index is passed through directly. An empty non-null list throws
                    // here, because element 0 does not exist.
                    index = IndexList[0];
                }
            }

            // The job's access function is tried first; only when it returns false does the direct
            // API call fill the list.
            if (!MyJob.Q3AccessFunc(ref WeldIntegerData, "GetWeldIntegerData", WeldIdentNumber, index))
                WeldIntegerData = Syleza_API.Weld_FuncionalityLayer.GetWeldIntegerData(WeldIdentNumber, index);
            // The imported index list is released after the read, which needs the positive handle
            // again, so the sign is flipped back.
            if (index < 0)
            {
                MyJob.CstRemove(-index, 20240419, 20240420);
            }
        }

        /// <summary>
        /// Gets the Weld Double Data
        /// </summary>
        /// <param name="WeldIdentNumber">The Weld's Unique Identification number</param>
        /// <param name="IndexList">List of indexes to use</param>
        public void GetDoubleData(int WeldIdentNumber, List<int> IndexList = null)
        {
            int index = 0;
            if (IndexList != null)
            {
                if (IndexList.Count > 1)
                {
                    // Same scheme as the integer read: more than one index becomes a negated
                    // handle to an imported list.
                    index = -(MyJob.CstImportInts(IndexList, 20240419, 20240420));
                }
                else
                {
                    // An empty non-null list throws here as well.
                    index = IndexList[0];
                }
            }
            // The direct API call is used only when the job's access function returns false.
            if (!MyJob.Q3AccessFunc(ref WeldDoubleData, "GetWeldDoubleData", WeldIdentNumber, index))
                WeldDoubleData = Syleza_API.Weld_FuncionalityLayer.GetWeldDoubleData(WeldIdentNumber, index);
            // Releases the imported list only when a handle was created, which is the case
            // whenever the index is negative.
            if (index < 0)
            {
                MyJob.CstRemove(-index, 20240419, 20240420);
            }
        }

        /// <summary>
        /// Gets the Weld String Data
        /// </summary>
        /// <param name="WeldIdentNumber">The Weld's Unique Identification number</param>
        /// <param name="IndexList">List of indexes to use</param>
        public void GetStringData(int WeldIdentNumber, List<int> IndexList = null)
        {
            int index = 0;
            if (IndexList != null)
            {
                if (IndexList.Count > 1)
                {
                    // Same negated-handle scheme as the other list reads.
                    index = -(MyJob.CstImportInts(IndexList, 20240419, 20240420));
                }
                else
                {
                    // A single index is used as-is; an empty list throws.
                    index = IndexList[0];
                }
            }
            // Falls back to the direct API call only when the access function returns false.
            if (!MyJob.Q3AccessFunc(ref WeldStringData, "GetWeldStringData", WeldIdentNumber, index))
                WeldStringData = Syleza_API.Weld_FuncionalityLayer.GetWeldStringData(WeldIdentNumber, index);
            // Frees the imported index list with the positive handle.
            if (index < 0)
            {
                MyJob.CstRemove(-index, 20240419, 20240420);
            }
        }


       
        /// <summary>
        /// Gets the value of a single Weld's integer attribute
        /// Stores this value in the first position of the acceptor list of 
        /// the functionality layer.
        /// </summary>
        /// <param name="WeldIdentNumber">Identification number for identifying the
        /// selected Weld</param>
        /// <param name="Index">Index of DataIon the database the value of the user
        /// desired attribute is read from.
        /// </param>
        public void GetIndexedIntegerValue(int WeldIdentNumber, int Index)
        {
            // The result lands in IntegerIndexValue; the previous value stays until one of the two
            // reads assigns it.
            if (!MyJob.Q3AccessFunc(ref IntegerIndexValue, "GetIntegerAttByIndex", WeldIdentNumber, Index))
                IntegerIndexValue = (int)Syleza_API.Weld_FuncionalityLayer.GetIntegerAttByIndex(WeldIdentNumber, Index);
        }


        
        /// <summary>
        /// Gets the value of a single Weld's string attribute
        /// Stores this value in the first position of the acceptor list of 
        /// the functionality layer.
        /// </summary>
        /// <param name="WeldIdentNumber">Identification number for identifying the
        /// selected Weld</param>
        /// <param name="Index">Index of DataIon the database the value of the user
        /// desired attribute is read from.
        /// </param>
        public void GetIndexedStringValue(int WeldIdentNumber, int Index)
        {
            // The result lands in StringIndexValue, which starts as the text "Null" until a read
            // assigns it.
            if (!MyJob.Q3AccessFunc(ref StringIndexValue, "GetStringAttByIndex", WeldIdentNumber, Index))
                StringIndexValue = Syleza_API.Weld_FuncionalityLayer.GetStringAttByIndex(WeldIdentNumber, Index);
        }


        
        /// <summary>
        /// Gets the value of a single Weld's double attribute
        /// Stores this value in the first position of the acceptor list of 
        /// the functionality layer.
        /// </summary>
        /// <param name="WeldIdentNumber">Identification number for identifying the
        /// selected Weld</param>
        /// <param name="Index">Index of DataIon the database the value of the user
        /// desired attribute is read from.
        /// </param>
        public void GetIndexedDoubleValue(int WeldIdentNumber, int Index)
        {
            // The result lands in DoubleIndexValue.
            if (!MyJob.Q3AccessFunc(ref DoubleIndexValue, "GetDoubleAttByIndex", WeldIdentNumber, Index))
                DoubleIndexValue = (double)Syleza_API.Weld_FuncionalityLayer.GetDoubleAttByIndex(WeldIdentNumber, Index);
        }


        /// <summary>
        /// Gets the Weld minimum and maximum points
        /// </summary>
        public void GetCos(int WeldIdentNumber)
        {
            // Cleared first, so a failed or malformed read leaves no points rather than stale
            // ones.
            CosPoints.Clear();
            List<double> cosValues = new List<double>();
            // -99999999 fills the index slot, since this read takes no attribute index.
            if (!MyJob.Q3AccessFunc(ref cosValues, "GetWeldCos", WeldIdentNumber, -99999999))
                cosValues = Syleza_API.Weld_FuncionalityLayer.GetWeldCos(WeldIdentNumber);
            // Only a result of exactly 12 values is accepted, meaning four X,Y,Z triples; any
            // other count leaves CosPoints empty.
            if (cosValues.Count == 12)
            {
                // Steps in threes: values 0..2 form point 1, values 3..5 form point 2, and so on
                // up to values 9..11 for point 4.
                for (int cc=0;cc<12;cc+=3)
                {
                    CosPoints.Add(new Point3D( cosValues[cc], cosValues[cc+1], cosValues[cc+2]));
                }
            }
        }
  
        /// <summary>
        ///  Reads the connection of the parts to the given part.
        /// </summary>
        public void GetPartners(int IdentNumber)
        {
            // Cleared before the read. The access function or the API call may then replace the
            // list object entirely.
            AssociatedProfiles.Clear();
            if (!MyJob.Q3AccessFunc(ref AssociatedProfiles, "GetWeldPartners", IdentNumber, -99999999))
                AssociatedProfiles = Syleza_API.Weld_FuncionalityLayer.GetWeldPartners(IdentNumber);
        }

        /// <summary>
        /// Gets the Weld Polygon Points.
        /// </summary>
        public void GetPolygon(int WeldIdentNumber)
        {
            PolygonList.Clear();
            List<double> polygonValues = new List<double>();
            // -99999999 fills the index slot, as in GetCos.
            if (!MyJob.Q3AccessFunc(ref polygonValues, "GetWeldPolygon", WeldIdentNumber, -99999999))
                polygonValues = Syleza_API.Weld_FuncionalityLayer.GetWeldPolygon(WeldIdentNumber);
            // Needs at least six values, so at least two points, and a count divisible by 3.
            // Otherwise PolygonList stays empty; for example, 9 values give 3 points.
            if (polygonValues.Count > 5)
            {
                if (polygonValues.Count % 3 == 0)
                {
                    for (int cc = 0; cc < polygonValues.Count; cc += 3)
                    {
                        PolygonList.Add(new Point3D(polygonValues[cc], polygonValues[cc + 1], polygonValues[cc + 2]));
                    }
                }
            }
        }
    }
}
