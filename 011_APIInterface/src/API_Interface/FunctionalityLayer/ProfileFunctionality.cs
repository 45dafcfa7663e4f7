using System;
using System.Linq;
using System.Collections.Generic;

using Syleza.Core;
using Syleza.Core.Layer;


using API_Interface.Geometry;


namespace API_Interface.FunctionalityLayer
{
    /// <summary>
    /// Holds the result of each query on the profile. Every query asks the Q3 access path first and
    /// calls the API directly only when that returns false.
    /// </summary>
    public class ProfileFunctionality
    {
        public List<int> ProfileIntegerData;
        public List<string> ProfileStringData;
        public List<double> ProfileDoubleData;
        public Point3D CenterofGravity;
        List<double> DoubleInternalGeometricList;

        public double Volume;
        public double SurfaceArea;
        public List<Point3D> CosPoints;
        public List<Point3D> RefCosPoints;

        ///list of cross sections that may exist for certial profiles. Not all profiles have cross sections in though
        public List<List<Point3D>> ProfileCrossSectionPoints;  

        public List<Point3D> PlateContourPoints;

        public int IntegerIndexValue;
        public string StringIndexValue;
        public double DoubleIndexValue;
        List<int> ProfileEndCutCstList;
        List<int> ProfileCutOutCstList;
        //Parent Job info
        public JobFunctionality MyJob;
        public List<Plane3D> EndCuts;
        public List<NegativeElement> CutOuts;

        public bool IsSweptAnd1Seg;
        //standard constructor
        public ProfileFunctionality(JobFunctionality _myJob)
        {
            CStoreLayer.Initialise();
            ProfileIntegerData = new List<int>();
            ProfileDoubleData = new List<double>();
            ProfileStringData = new List<string>();
            DoubleInternalGeometricList = new List<double>(5);
            CenterofGravity = new Point3D();
            CosPoints = new List<Point3D>();
            RefCosPoints = new List<Point3D>();
            IntegerIndexValue = 0;
            StringIndexValue = string.Empty;
            DoubleIndexValue = 0;
            ProfileCrossSectionPoints = new List<List<Point3D>>();
            PlateContourPoints = new List<Point3D>();
            ProfileEndCutCstList = new List<int>();
            ProfileCutOutCstList = new List<int>();
            MyJob = _myJob;
            EndCuts = new List<Plane3D>();
            CutOuts = new List<NegativeElement>();
            IsSweptAnd1Seg = false;
        }

        ~ProfileFunctionality()
        {
        }

        /// <summary>
        /// Gets a list of the integers from this profile using the SYLEZA API
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="IndexList">List of integer numbers corresponding to data types to be returned by this method. Refer to Boc3Ks.pdf or SYLEZA help to see what the integers mean</param>
        public void GetIntegerData(int IdentNumber, List<int> IndexList = null)
        {// 20240419 - 20240420 are reserved CST ids used by this project
            int cst = 0;
            // More than one index means the list is imported into a temporary CST within the
            // reserved id range and passed as a negative number. A single index is passed as it
            // is, and null passes 0.
            if (IndexList != null && IndexList.Count > 1)
                cst = -MyJob.CstImportInts(IndexList, 20240419, 20240420);  // indexList is positive (reserved CST ids) cst is negative in MyJob
            else if (IndexList != null)
                cst = IndexList[0];

            try
            {
                if (!MyJob.Q3AccessFunc(ref ProfileIntegerData, "GetProfileIntegerData", IdentNumber, cst))
                    ProfileIntegerData = Syleza_API.Profile_FuncionalityLayer.GetProfileIntegerData(IdentNumber, cst);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                // On failure, five zeros are appended to whatever list is present, so callers can
                // still read the first five entries.
                ProfileIntegerData.Add(0);
                ProfileIntegerData.Add(0);
                ProfileIntegerData.Add(0);
                ProfileIntegerData.Add(0);
                ProfileIntegerData.Add(0);
                
            }
            // The temporary CST is removed only after the query, and the removal is skipped if an
            // exception is thrown outside the try block.
            if (cst < 0)
                MyJob.CstRemove(-cst, 20240419, 20240420);
        }

        /// <summary>
        /// Gets an indexed value from the reserved INTEGER attrtibutes register with index 0-10.
        /// Who will remove the flags in advance for this function call CST or IDT.
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="Index">The INTEGER attribute index 0-10</param>
        public void GetIndexedIntegerValue(int IdentNumber, int Index)
        {
            if (!MyJob.Q3AccessFunc(ref IntegerIndexValue, "GetIntegerAttByIndex", IdentNumber, Index))
            IntegerIndexValue = (int)Syleza_API.Profile_FuncionalityLayer.GetIntegerAttByIndex(IdentNumber, Index);
        }

        /// <summary>
        /// Gets an indexed value from the reserved STRING attrtibutes register with index 0-10.
        /// Who will remove the flags in advance for this function call CST or IDT.
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="Index">The STRING attribute index 0-10</param>
        public void GetIndexedStringValue(int IdentNumber, int Index)
        {
            //just in case
            StringIndexValue = "";
            if (!MyJob.Q3AccessFunc(ref StringIndexValue, "GetStringAttByIndex", IdentNumber, Index))
            StringIndexValue = Syleza_API.Profile_FuncionalityLayer.GetStringAttByIndex(IdentNumber, Index);
        }

        /// <summary>
        /// Gets an indexed value from the reserved DOUBLE attrtibutes register with index 0-10.
        /// Who will remove the flags in advance for this function call CST or IDT.
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="Index">The DOUBLE attribute index 0-10</param>
        public void GetIndexedDoubleValue(int IdentNumber, int Index)
        {
            if (!MyJob.Q3AccessFunc(ref DoubleIndexValue, "GetDoubleAttByIndex", IdentNumber, Index))
            DoubleIndexValue = (double)Syleza_API.Profile_FuncionalityLayer.GetDoubleAttByIndex(IdentNumber, Index);
        }

        /// <summary>
        /// Gets a list of the strings from this profile using the SYLEZA API
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="IndexList">List of integer numbers corresponding to data types to be returned by this method. Refer to Boc3Ks.pdf or SYLEZA help to see what the integers mean</param>
        public void GetStringData(int IdentNumber, List<int> IndexList = null)
        {
            int cst = 0;
            if (IndexList != null && IndexList.Count > 1)
                cst = -MyJob.CstImportInts(IndexList, 20240419, 20240420);  // indexList is positive (reserved CST ids) cst is negative in MyJob
            else if (IndexList != null)
                cst = IndexList[0];

            if (!MyJob.Q3AccessFunc(ref ProfileStringData, "GetProfileStringData", IdentNumber, cst))
                ProfileStringData = Syleza_API.Profile_FuncionalityLayer.GetProfileStringData(IdentNumber, cst);

            if (cst < 0)
                MyJob.CstRemove(-cst, 20240419, 20240420);
        }

        /// <summary>
        /// Populates this profiles double data using the SYLEZA API
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="IndexList">List of integer numbers corresponding to data types to be returned by this method. Refer to Boc3Ks.pdf or SYLEZA help to see what the integers mean</param>
        public void GetDoubleData(int IdentNumber, List<int> IndexList = null)
        {
            int cst = 0;
            if (IndexList != null && IndexList.Count > 1)
                cst = -MyJob.CstImportInts(IndexList, 20240419, 20240420);  // indexList is positive (reserved CST ids) cst is negative in MyJob
            else if (IndexList != null)
                cst = IndexList[0];

            if (!MyJob.Q3AccessFunc(ref ProfileDoubleData, "GetProfileDoubleData", IdentNumber, cst))
                ProfileDoubleData = Syleza_API.Profile_FuncionalityLayer.GetProfileDoubleData(IdentNumber, cst);

            if (cst < 0)
                MyJob.CstRemove(-cst, 20240419, 20240420);
        }

        /// <summary>
        /// Populates this profiles geometric data using the SYLEZA API
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void GetGeometricData(int IdentNumber)
        {
            Volume = 0;
            SurfaceArea = 0;
            CenterofGravity.SetXYZ(0.0, 0.0, 0.0);
            DoubleInternalGeometricList.Clear();
            // The Q3 path may return only volume and surface (two values); the centre of gravity
            // is then fetched separately and added as entries 2 to 4.
            if (!MyJob.Q3AccessFunc(ref DoubleInternalGeometricList, "GetProfileVolumeandSurface",  IdentNumber, -99999999))
            {
                DoubleInternalGeometricList = Syleza_API.Profile_FuncionalityLayer.GetProfileGeometricDoubleData(IdentNumber);
            }
            else if(DoubleInternalGeometricList.Count == 2)
            {// So here we need union Q3 func "GetProfileCenterofGravity" 
                List<double> listCG = new List<double>();
                MyJob.Q3AccessFunc(ref listCG, "GetProfileCenterofGravity", IdentNumber, -99999999);
                for (int i = 0; i < listCG.Count; i++)
                    DoubleInternalGeometricList.Add(listCG[i]);
            }
            // Fields stay at zero when too few values come back.
            if (DoubleInternalGeometricList.Count > 0)
                Volume = DoubleInternalGeometricList[0];
            
            if (DoubleInternalGeometricList.Count > 1)
                SurfaceArea = DoubleInternalGeometricList[1];
            
            if (DoubleInternalGeometricList.Count > 4)
                CenterofGravity.SetXYZ(DoubleInternalGeometricList[2], DoubleInternalGeometricList[3], DoubleInternalGeometricList[4]);
        }

        /// <summary>
        /// Gets the Geometric points used to define the profile using the SYLEZA API
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        /// <param name="view">0 = main, 1 = interior, 2 = end, 3 = exterior</param>
        /// <param name="gp">Is COS extended beyond profile limits</param>
        public void GetCos(int IdentNumber, int view = 0, bool gp = false)
        {
            CosPoints.Clear();
            RefCosPoints.Clear();

            List<double> DoubleCosList = new List<double>();
            // View ?
            int key = view * 10;
            if (gp)
                ++key;
            if (!MyJob.Q3AccessFunc(ref DoubleCosList, "GetProfileCos", IdentNumber, key))
                DoubleCosList = Syleza_API.Profile_FuncionalityLayer.GetProfileCos(IdentNumber, view, gp);

            // The first 12 values are four COS points; values 12 to 23 are four reference COS
            // points.
            if (DoubleCosList.Count > 11)
            {
                for (int i = 0; i < 12; i+=3)
                    CosPoints.Add(new Point3D(DoubleCosList[i], DoubleCosList[i + 1], DoubleCosList[i + 2]));
            }
            if (DoubleCosList.Count > 23)
            {
                for (int j = 12; j < 24; j += 3)
                    RefCosPoints.Add(new Point3D(DoubleCosList[j], DoubleCosList[j + 1], DoubleCosList[j + 2]));
            }
        }

        /// <summary>
        /// Gets the cross section points of the profile if desired using the SYLEZA API.
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void GetCrossSections(int IdentNumber)
        {
            ProfileCrossSectionPoints.Clear();
            List<double> DoubleCrossSectionList = new List<double>();

            // From Boc3InfoManagerFunc.cpp it's "GetProfileCrossSections"
            if (!MyJob.Q3AccessFunc(ref DoubleCrossSectionList, "GetProfileCrossSections",  IdentNumber, -99999999))
                DoubleCrossSectionList = Syleza_API.Profile_FuncionalityLayer.GetProfileCrossSections(IdentNumber);

            List<List<double>> DoubleCrossSectionData = new List<List<double>>();
            List<double> tempList = new List<double>();
            int lenCSL = DoubleCrossSectionList.Count();
            for (int i = 0; i < lenCSL; i++)
            {
                double d = DoubleCrossSectionList[i];
                // This exact value separates the sections. Values after the last separator are
                // dropped, and each section must hold a multiple of 3 values or indexing throws.
                if (d != -4548.12121)
                {
                    tempList.Add(d);
                }
                else
                {
                    DoubleCrossSectionData.Add(tempList);
                    tempList = new List<double>();
                }
            }
            var lenCSD = DoubleCrossSectionData.Count;
            for (int j = 0; j < lenCSD; j++)
            {
                List<Point3D> pointList = new List<Point3D>();
                for (int k = 0; k < DoubleCrossSectionData[j].Count; k+=3)
                {
                    Point3D point = new Point3D(DoubleCrossSectionData[j].ElementAt(k), DoubleCrossSectionData[j].ElementAt(k + 1), DoubleCrossSectionData[j].ElementAt(k + 2));
                    pointList.Add(point);
                }
                ProfileCrossSectionPoints.Add(pointList);
            }
        }

        /// <summary>
        /// Gets the end cuts from the profile if it has any
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void GetEndCuts(int IdentNumber)
        {
            bool CstListExists = false;
            ProfileEndCutCstList.Clear();
            // Needs at least three COS points, fetched with view 1 if missing; otherwise it
            // returns with EndCuts unchanged.
            if(CosPoints.Count < 3)
                GetCos(IdentNumber, 1);
            if (CosPoints.Count < 3)
                return;
            if (!MyJob.Q3AccessFunc(ref CstListExists, "GetProfileEndCuts", IdentNumber, -99999999))
            {
                int returnvalue = (int)Syleza_API.Profile_FuncionalityLayer.GetProfileEndCuts(IdentNumber);
                if (returnvalue < 0)
                {
                    int Cst = -returnvalue;
                    CstListExists = MyJob.BoApiCallbacksCst2List(Cst);

                }
            }
            // Results arrive through MyJob.ListofCstIds, shared job state filled by the callback.
            if (CstListExists && MyJob.ListofCstIds.Count >= 1)
            {
                var cstEndCuts = new List<int>(MyJob.ListofCstIds);
                // Only a single CST is read. EndCuts is never cleared here, so repeated calls add
                // to it.
                if (cstEndCuts.Count != 1)
                    return;

                var cstList = CStore.ExportDble(cstEndCuts[0]);
                // Nine values per end cut: three points defining the plane.
                for (int i = 0; i < cstList.Count; i += 9)
                {
                    EndCuts.Add(new API_Interface.Geometry.Plane3D(new Point3D(cstList[i], cstList[i + 1], cstList[i + 2]),
                         new Point3D(cstList[i + 3], cstList[i + 4], cstList[i + 5]),
                         new Point3D(cstList[i + 6], cstList[i + 7], cstList[i + 8]),
                         Plane3DType.GlobalXY));
                }
            }
        } 

        
        /// <summary>
        /// Gets the cut outs from the profile if it has any
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void GetCutOuts(int IdentNumber)
        {
            bool CstListExists = false;
            ProfileCutOutCstList.Clear();
            if (!MyJob.Q3AccessFunc(ref CstListExists, "GetProfileCutOuts", IdentNumber, -99999999))
            {
                int returnvalue = (int)Syleza_API.Profile_FuncionalityLayer.GetProfileCutOuts(IdentNumber);
                if (returnvalue < 0)
                {
                    int Cst = -returnvalue;
                    CstListExists = MyJob.BoApiCallbacksCst2List(Cst);
                }
            }
            if (CstListExists && MyJob.ListofCstIds.Count >= 1)
            {
                List<int> cstEndCuts = new List<int>(MyJob.ListofCstIds);
                for (int i = 0; i < cstEndCuts.Count; i++)
                {
                    List<double> cstList = CStore.ExportDble(cstEndCuts[i]);
                    // The first 12 values are four points: three fix the plane and the fourth
                    // gives the thickness by its distance from the first. The rest are x,y contour
                    // pairs. A short CST stops all remaining CSTs, not just this one.
                    if (cstList.Count < 21) // 12 for the plane, and 9 for the polygon area >= 3 points
                        return;
                    List<Point3D> Plane = new List<Point3D>();
                    Plane.Add(new Point3D(cstList[0], cstList[1], cstList[2]));
                    Plane.Add(new Point3D(cstList[3], cstList[4], cstList[5]));
                    Plane.Add(new Point3D(cstList[6], cstList[7], cstList[8]));
                    Plane.Add(new Point3D(cstList[9], cstList[10], cstList[11]));
                    double Thickness = Plane[0].GetDistance(Plane[3]);
                    Plane3D NegElementPlane = new Plane3D(Plane[0], Plane[1], Plane[2], Plane3DType.GlobalXY);
                    NegativeElement NegEle = new NegativeElement(NegElementPlane, Thickness);
                    // The step is 3 but only x and y are read, so each third value is skipped.
                    for (int j = 12; j < cstList.Count; j += 3)
                    {
                        NegEle.ContourPoints.Add(new Point2D(cstList[j], cstList[j + 1]));
                    }
                    CutOuts.Add(NegEle);
                }
            }
        }


        /// <summary>
        /// Checks if the profile is a swept profile which only consists of a 1 segment cylinder
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void IsSweptAnd1Segment(int IdentNumber)
        {
            int Swept1Seg = 0;
            if (!MyJob.Q3AccessFunc(ref Swept1Seg, "IsSweptAnd1SegmentEtl", IdentNumber, -99999999))
            Swept1Seg = (int)Syleza_API.Profile_FuncionalityLayer.IsSweptAnd1SegmentEtl(IdentNumber); // SWEPT[0-2]
            // Any nonzero result counts as true.
            IsSweptAnd1Seg = (Swept1Seg != 0) ? true : false;
        }

        /// <summary>
        /// Gets the plate contour points from the plate if any exists
        /// </summary>
        /// <param name="IdentNumber">The syleza idt number of the desired profile</param>
        public void GetPlateContour(int IdentNumber)
        {
            PlateContourPoints.Clear();
            List<double> PlateContour = new List<double>();
            if (!MyJob.Q3AccessFunc(ref PlateContour, "GetPlateContour", IdentNumber, -99999999))
                PlateContour = Syleza_API.Profile_FuncionalityLayer.GetPlateContour(IdentNumber);
            // Four values per point, the fourth cast to int and passed as the point's extra value.
            for (int i = 0; i < PlateContour.Count; i += 4)
                PlateContourPoints.Add(new Point3D(PlateContour[i], PlateContour[i + 1], PlateContour[i + 2], (int)PlateContour[i + 3]));

        }

        public void Get3DWukFile(int IdentOrCst, string wukfile)
        {
            //BOC_INT32 DLL_EXPORT_3C Get3DWukFile (BOC_INT32 idt, BOC_CHAR * Wukname)
            if (!MyJob.Q3AccessFunc(ref wukfile, "Get3DWukFile", IdentOrCst, -99999999))
                Syleza_API.Profile_FuncionalityLayer.Get3DWukFile(IdentOrCst, wukfile);

        }

    }
}
