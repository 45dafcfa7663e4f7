/*
 * Creates profiles and plates from the settings held in MyCreationData, by one of two paths. The
 * public overloads copy their arguments into MyCreationData and then call CreateProfile,
 * CreatePlate or CreateProfileOrPlate. When useFFEIN is set, or a plural overload is used,
 * CreateProfileOrPlate writes a text command script into MyJob.Commands.CommandList and runs it.
 * Otherwise the data is packed into CStore handles and registered under keys by SetBkzOnElm3DCsts.
 * It is then passed to MyJob.Q3AccessFunc, with CreateElm3D called when that returns false. Fields
 * an overload does not take, such as Points, DeltaStart or CDeltaY, keep whatever an earlier call
 * left there.
 */
using API_Interface.FunctionalityLayer;
using API_Interface.Geometry;
using Syleza.Core;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace API_Interface.CreationService
{
    public class ProfileCreationFunctionality
    {
        /// <summary>
        /// Every builder reads from this instance. The public overloads overwrite its fields in
        /// place, so its state carries over from one creation to the next.
        /// </summary>
        public ProfileCreationData MyCreationData;
        /// <summary>
        /// Supplies the command buffer, the CStore key registration and removal, and NextIdnr,
        /// which the script path checks before it builds anything.
        /// </summary>
        public JobFunctionality MyJob;

        /// <summary>
        /// Goes through setCreationData so that construction and later rebinding share one code
        /// path.
        /// </summary>
        public ProfileCreationFunctionality(ProfileCreationData _profileCreationData, JobFunctionality _myJob)
        {
            setCreationData(_profileCreationData, _myJob);
        }

        ~ProfileCreationFunctionality()
        {
        }

        /// <summary>
        /// Fills the five ref handles with CStore imports for a profile. The position of each entry
        /// in the int, double and text lists is its meaning, so reordering them changes what the
        /// consumer reads. This also rewrites MyCreationData.Plane when it rebuilds the plane from
        /// three points.
        /// </summary>
        private void GetProfileCreationCstores(ref int CstIntData, ref int CstDblData, ref int CstTxtData,
            ref int CstPlane, ref int CstPoints)
        {
            CstIntData = CStore.ImportInt(new List<int>()
            {
                MyCreationData.MarkNumber,
                (int) MyCreationData.View,
                (int) MyCreationData.CPoint,
                MyCreationData.MemberFamily,
                MyCreationData.MarkFamily,
                MyCreationData.ResolutionR1R2,
                MyCreationData.ResolutionBar
            });
            CstDblData = CStore.ImportDble(new List<double>()
            {
                MyCreationData.DeltaStart,
                MyCreationData.DeltaEnd,
                MyCreationData.RotationX,
                MyCreationData.CDeltaY,
                MyCreationData.CDeltaZ
            });
            CstTxtData = CStore.ImportTxt(new List<string>()
            {
                MyCreationData.Designation,
                MyCreationData.ProfileName,
                MyCreationData.Material,
                MyCreationData.StdComment,
                MyCreationData.InnerColor,
                MyCreationData.OuterColor
            });

            // With an empty or invalid plane and exactly three points, the plane is rebuilt from
            // those points. The new plane stays in MyCreationData for later calls.
            if ((MyCreationData.Plane.IsEmpty() || !MyCreationData.Plane.IsEquationOfPlaneFulfilled()) &&
                (MyCreationData.Points.Count == 3))
                MyCreationData.Plane = new Plane3D(MyCreationData.Points[0], MyCreationData.Points[1],
                    MyCreationData.Points[2], Plane3DType.GlobalXY);

            // Each plane is sent as four points of three coordinates, P0 to P3, giving twelve
            // doubles. If no valid plane is available, the fallback is the origin plus one point
            // at 1000 on each of X, Y and Z.
            if (MyCreationData.Plane.IsEmpty() || !MyCreationData.Plane.IsEquationOfPlaneFulfilled())
                CstPlane = CStore.ImportDble(new List<double>()
                {
                    0, 0, 0,
                    1000, 0, 0,
                    0, 1000, 0,
                    0, 0, 1000
                });
            else
                CstPlane = CStore.ImportDble(new List<double>()
                {
                    MyCreationData.Plane.P0().X, MyCreationData.Plane.P0().Y, MyCreationData.Plane.P0().Z,
                    MyCreationData.Plane.P1().X, MyCreationData.Plane.P1().Y, MyCreationData.Plane.P1().Z,
                    MyCreationData.Plane.P2().X, MyCreationData.Plane.P2().Y, MyCreationData.Plane.P2().Z,
                    MyCreationData.Plane.P3().X, MyCreationData.Plane.P3().Y, MyCreationData.Plane.P3().Z
                });

            List<double> tmpPoints = new List<double>();
            // pointCount is the number of points sent. It drops from 3 to 2 when the three points only
            // rebuild the reference plane. The third point then served as a plane definer and not
            // as a path point.
            int pointCount = MyCreationData.Points.Count;

            if (pointCount == 3)
            {
                Plane3D pln = new Plane3D(MyCreationData.Points[0], MyCreationData.Points[1], MyCreationData.Points[2],
                    Plane3DType.GlobalXY);
                if (!pln.IsEmpty() && !MyCreationData.Plane.IsEmpty())
                {
                    if (pln.Equals(MyCreationData.Plane))
                        pointCount = 2;
                }
            }

            // Reversal only happens here when two points are sent, by swapping them. With three or
            // more points the order is left as given.
            if ((pointCount == 2) && (MyCreationData.ReverseDirection))
            {
                tmpPoints.Add(MyCreationData.Points[1].X);
                tmpPoints.Add(MyCreationData.Points[1].Y);
                tmpPoints.Add(MyCreationData.Points[1].Z);

                tmpPoints.Add(MyCreationData.Points[0].X);
                tmpPoints.Add(MyCreationData.Points[0].Y);
                tmpPoints.Add(MyCreationData.Points[0].Z);
            }
            else
            {
                // Points are flattened into x,y,z triplets, so n points become 3n doubles. With no
                // points an empty list is imported.
                for (int i = 0; i < pointCount; i++)
                {
                    tmpPoints.Add(MyCreationData.Points[i].X);
                    tmpPoints.Add(MyCreationData.Points[i].Y);
                    tmpPoints.Add(MyCreationData.Points[i].Z);
                }
            }

            CstPoints = CStore.ImportDble(tmpPoints);
        }

        /// <summary>
        /// Fills the same five handles for a plate. The second int is fixed at 1 where the profile
        /// sends View, and CEdge takes the slot of CPoint. The plane is used as given, without the
        /// validity check and fallback that the profile path applies.
        /// </summary>
        private void GetPlateCreationCstores(ref int CstIntData, ref int CstDblData, ref int CstTxtData,
            ref int CstPlane, ref int CstPoints)
        {
            CstIntData = CStore.ImportInt(new List<int>()
            {
                MyCreationData.MarkNumber,
                1,
                (int) MyCreationData.CEdge,
                MyCreationData.MemberFamily,
                MyCreationData.MarkFamily,
                MyCreationData.ResolutionR1R2,
                MyCreationData.ResolutionBar
            });
            // Only CDeltaZ carries a value. The other slots are zero but kept, so that CDeltaZ
            // stays in the same fifth position the profile list uses.
            CstDblData = CStore.ImportDble(new List<double>()
            {
                0,
                0,
                0,
                0,
                MyCreationData.CDeltaZ
            });
            CstTxtData = CStore.ImportTxt(new List<string>()
            {
                MyCreationData.Designation,
                MyCreationData.ProfileName,
                MyCreationData.Material,
                MyCreationData.StdComment,
                MyCreationData.InnerColor,
                MyCreationData.OuterColor
            });
            CstPlane = CStore.ImportDble(new List<double>()
            {
                MyCreationData.Plane.P0().X, MyCreationData.Plane.P0().Y, MyCreationData.Plane.P0().Z,
                MyCreationData.Plane.P1().X, MyCreationData.Plane.P1().Y, MyCreationData.Plane.P1().Z,
                MyCreationData.Plane.P2().X, MyCreationData.Plane.P2().Y, MyCreationData.Plane.P2().Z,
                MyCreationData.Plane.P3().X, MyCreationData.Plane.P3().Y, MyCreationData.Plane.P3().Z
            });

            List<double> tmpPoints = new List<double>();
            // Z is forced to 0 for every point. For example (100, 50, 7) is sent as 100, 50, 0.
            for (int i = 0; i < MyCreationData.Points.Count; i++)
            {
                tmpPoints.Add(MyCreationData.Points[i].X);
                tmpPoints.Add(MyCreationData.Points[i].Y);
                tmpPoints.Add(0);
            }

            CstPoints = CStore.ImportDble(tmpPoints);
        }

        /// <summary>
        /// For each handle greater than 0, this writes the handle under a type/number key with a
        /// data-kind code: 1 for text, 2 for ints, 3 for doubles. Plane and points use 3 because
        /// they were imported with ImportDble. The pointer that comes back is freed at once. The
        /// result is whatever MyJob.CstImportInts returns for the list of all twelve key values.
        /// </summary>
        private int SetBkzOnElm3DCsts(int CstTxtData, int TxtCstType, int TxtCstNumber, int CstIntData,
            int IntCstType, int IntCstNumber, int CstDblData, int DblCstType, int DblCstNumber,
            int CstPlane, int PlaneCstType, int PlaneCstNumber, int CstPoints, int PointsCstType,
            int PointsCstNumber, int CstIdents, int IdentsCstType, int IdentsCstNumber)
        {
            // Reset after each block so a pointer returned by one write is never freed again by a
            // later block.
            int tmpCstPointer = 0;

            if (CstTxtData > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstTxtData, 1, TxtCstType, TxtCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            if (CstIntData > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstIntData, 2, IntCstType, IntCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            if (CstDblData > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstDblData, 3, DblCstType, DblCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            if (CstPlane > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstPlane, 3, PlaneCstType, PlaneCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            if (CstPoints > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstPoints, 3, PointsCstType, PointsCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            // Both callers pass 0 here, so this block is skipped for them, but its key pair is
            // still included in the list below.
            if (CstIdents > 0)
            {
                tmpCstPointer = MyJob.CstSetBkzAndWriteCst(CstIdents, 2, IdentsCstType, IdentsCstNumber);
                if (tmpCstPointer > 0) CStore.FreeCst(tmpCstPointer);
                tmpCstPointer = 0;
            }

            // The pairs are listed in the same order as the writes above, type before number for
            // each. The two trailing constants are passed as they stand, and the same pair is
            // given to CstRemove afterwards.
            return MyJob.CstImportInts(new List<int>()
            {
                TxtCstType, TxtCstNumber, IntCstType, IntCstNumber,
                DblCstType, DblCstNumber, PlaneCstType, PlaneCstNumber, PointsCstType, PointsCstNumber,
                IdentsCstType, IdentsCstNumber
            }, 20240419, 20240420);
        }

        /// <summary>
        /// Replaces both references; the settings object is not copied.
        /// </summary>
        public void setCreationData(ProfileCreationData _profileCreationData, JobFunctionality _myJob)
        {
            MyCreationData = _profileCreationData;
            MyJob = _myJob;
        }

        /// <summary>
        /// Changes only the plane and its coordinate reference. Everything else in MyCreationData
        /// stays as it is.
        /// </summary>
        public void setRefPlane(Plane3D refPlane, CoordinateType planeCoordinateTape = CoordinateType.Global)
        {
            MyCreationData.Plane = refPlane;
            MyCreationData.PointsReference = planeCoordinateTape;
        }


        /// <summary>
        /// Points are not a parameter, so they must already be in MyCreationData. CDeltaZ is set
        /// here because a plate only sends the dz offset.
        /// </summary>
        public int CreatePlate(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalEdge cEdge = CardinalEdge.Middle, double dz = 0.0, string undoMessage = "", bool useFFEIN = false)
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CEdge = cEdge;
            MyCreationData.CDeltaZ = dz;
            return CreatePlate(undoMessage, useFFEIN);
        }

        /// <summary>
        /// Always takes the script path and returns no id. Unlike CreatePlate, it does not set
        /// ActionType, so whatever action type MyJob.Commands already has is used.
        /// </summary>
        public void CreatePlates(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalEdge cEdge = CardinalEdge.Middle, double dz = 0.0, string undoMessage = "")
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CEdge = cEdge;
            MyCreationData.CDeltaZ = dz;
            CreateProfileOrPlate(true, MyCreationData.Plane, MyCreationData.PointsReference, undoMessage);
        }

        /// <summary>
        /// CDeltaY and CDeltaZ are not set here, so any offsets left from an earlier call still
        /// apply.
        /// </summary>
        public int CreateProfile(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalPoint cPoint = CardinalPoint.MiddleCenter, ProfileView view = ProfileView.Front,
            double rotationX = 0.0, bool reverseDirection = false, string undoMessage = "", bool useFFEIN = false)
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CPoint = cPoint;
            MyCreationData.View = view;
            MyCreationData.RotationX = rotationX;
            MyCreationData.ReverseDirection = reverseDirection;
            return CreateProfile(undoMessage, useFFEIN);
        }

        /// <summary>
        /// Same as the previous overload, but it also sets the dy and dz offsets.
        /// </summary>
        public int CreateProfile(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalPoint cPoint = CardinalPoint.MiddleCenter, ProfileView view = ProfileView.Front,
            double dy = 0.0, double dz = 0.0, double rotationX = 0.0, bool reverseDirection = false,
            string undoMessage = "", bool useFFEIN = false)
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CPoint = cPoint;
            MyCreationData.View = view;
            MyCreationData.CDeltaY = dy;
            MyCreationData.CDeltaZ = dz;
            MyCreationData.RotationX = rotationX;
            MyCreationData.ReverseDirection = reverseDirection;
            return CreateProfile(undoMessage, useFFEIN);
        }

        /// <summary>
        /// Script path only. No id is returned and ActionType is left unchanged.
        /// </summary>
        public void CreateProfiles(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalPoint cPoint = CardinalPoint.MiddleCenter, ProfileView view = ProfileView.Front,
            double rotationX = 0.0, bool reverseDirection = false, string undoMessage = "")
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CPoint = cPoint;
            MyCreationData.View = view;
            MyCreationData.RotationX = rotationX;
            MyCreationData.ReverseDirection = reverseDirection;
            CreateProfileOrPlate(false, MyCreationData.Plane, MyCreationData.PointsReference, undoMessage);
        }

        /// <summary>
        /// Same as the previous overload, with explicit dy and dz offsets.
        /// </summary>
        public void CreateProfiles(int markNumber, string designation, string profileName, string material,
            Plane3D plane, CoordinateType planeReference = CoordinateType.Global,
            CardinalPoint cPoint = CardinalPoint.MiddleCenter, ProfileView view = ProfileView.Front,
            double dy = 0.0, double dz = 0.0, double rotationX = 0.0, bool reverseDirection = false,
            string undoMessage = "")
        {
            MyCreationData.MarkNumber = markNumber;
            MyCreationData.Designation = designation;
            MyCreationData.ProfileName = profileName;
            MyCreationData.Material = material;
            MyCreationData.Plane = plane;
            MyCreationData.PointsReference = planeReference;
            MyCreationData.CPoint = cPoint;
            MyCreationData.View = view;
            MyCreationData.CDeltaY = dy;
            MyCreationData.CDeltaZ = dz;
            MyCreationData.RotationX = rotationX;
            MyCreationData.ReverseDirection = reverseDirection;
            CreateProfileOrPlate(false, MyCreationData.Plane, MyCreationData.PointsReference, undoMessage);
        }

        /// <summary>
        /// Returns the new element's id, or 0 if none was found. In the script path the action type
        /// is set to Single and the id is the first entry of IdBeams. In the other path the
        /// element-kind argument 1 is passed to both Q3AccessFunc and CreateElm3D.
        /// </summary>
        public int CreatePlate(string undoMessage = "", bool useFFEIN = false)
        {
            int createParentID = 0;
            if (useFFEIN)
            {
                MyJob.Commands.ActionType = CommandsActionType.Single;
                CreateProfileOrPlate(true, MyCreationData.Plane, MyCreationData.PointsReference, undoMessage);
                if (MyJob.Commands.IdBeams.Count > 0)
                    createParentID = MyJob.Commands.IdBeams[0];
            }
            else
            {
                int intCst = 0;
                int dblCst = 0;
                int txtCst = 0;
                int planeCst = 0;
                int pointsCst = 0;
                GetPlateCreationCstores(ref intCst, ref dblCst, ref txtCst, ref planeCst, ref pointsCst);

                // The five handles are registered as numbers 1 to 5 under one shared type value,
                // and the import result is negated. Example: an import result of 57 gives fakeBkz
                // -57, which is passed to Q3AccessFunc, and CstRemove(57, ...) runs afterwards.
                int fakeBkz = -(SetBkzOnElm3DCsts(txtCst, 2026_04_02, 1, intCst,
                    2026_04_02, 2, dblCst, 2026_04_02, 3, planeCst, 2026_04_02, 4, pointsCst, 2026_04_02, 5,
                    0, 0, 0));

                List<int> tmpInt = new List<int>();
                // A false return means Q3AccessFunc did not take the request, so CreateElm3D is
                // called directly with the raw handles. On true, the first returned int is the id,
                // and an empty list leaves it at 0.
                if (!MyJob.Q3AccessFunc(ref tmpInt, "2|CreateElm3D", 1, fakeBkz))
                    createParentID = (int)Syleza_API.Profile_FuncionalityLayer.CreateElm3D(1, intCst, dblCst, txtCst, planeCst, pointsCst, 0);
                else if (tmpInt.Count > 0) createParentID = tmpInt[0];

                // Only a positive import result, which is negative here, has registered entries to
                // remove. A result of 0 leaves fakeBkz at 0, and nothing is removed.
                if (fakeBkz < 0) MyJob.CstRemove(-fakeBkz, 20240419, 20240420);
            }

            return createParentID;
        }

        /// <summary>
        /// Mirrors CreatePlate but uses the profile packing and the element-kind argument 0.
        /// </summary>
        public int CreateProfile(string undoMessage, bool useFFEIN)
        {
            int createParentID = 0;
            if (useFFEIN)
            {
                MyJob.Commands.ActionType = CommandsActionType.Single;
                CreateProfileOrPlate(false, MyCreationData.Plane, MyCreationData.PointsReference, undoMessage);
                if (MyJob.Commands.IdBeams.Count > 0)
                    createParentID = MyJob.Commands.IdBeams[0];
            }
            else
            {
                int intCst = 0;
                int dblCst = 0;
                int txtCst = 0;
                int planeCst = 0;
                int pointsCst = 0;
                GetProfileCreationCstores(ref intCst, ref dblCst, ref txtCst, ref planeCst, ref pointsCst);

                int fakeBkz = -(SetBkzOnElm3DCsts(txtCst, 2026_04_02, 1, intCst,
                    2026_04_02, 2, dblCst, 2026_04_02, 3, planeCst, 2026_04_02, 4, pointsCst, 2026_04_02, 5,
                    0, 0, 0));

                List<int> tmpInt = new List<int>();
                if (!MyJob.Q3AccessFunc(ref tmpInt, "2|CreateElm3D", 0, fakeBkz))
                    createParentID = (int)Syleza_API.Profile_FuncionalityLayer.CreateElm3D(0, intCst, dblCst, txtCst, planeCst, pointsCst, 0);
                else if (tmpInt.Count > 0) createParentID = tmpInt[0];

                if (fakeBkz < 0) MyJob.CstRemove(-fakeBkz, 20240419, 20240420);
            }

            return createParentID;
        }

        /// <summary>
        /// Generates the command script that creates the elements and sets their attributes, then
        /// runs it.
        /// </summary>
        private void CreateProfileOrPlate(bool createPlate, Plane3D workingPlane = null,
            CoordinateType pointReference = CoordinateType.Global, string undoMessage = "")
        {
            // Initialize takes the working plane, the point reference, the debug mode and the undo
            // message, and it must run before NextIdnr is checked.
            MyJob.Commands.Initialize(workingPlane, pointReference, MyCreationData.DebugMode, undoMessage);
            // abort if not initialized
            if (MyJob.NextIdnr < 100000) return;
            // For the Continue and End action types the current plane is set again explicitly.
            if ((MyJob.Commands.ActionType == CommandsActionType.Continue) ||
                (MyJob.Commands.ActionType == CommandsActionType.End))
                MyJob.Commands.SetCurrentPlane(workingPlane, pointReference, true);

            // With no points the method returns after Initialize, without adding to or executing
            // the command list.
            int NumberOfPoints = MyCreationData.Points.Count();
            if (NumberOfPoints < 1) return;

            // Left-column cardinal points give "RE". Right-column points give "LI" and negate dy.
            // The center column keeps "MI". Example: MiddleRight with CDeltaY 20 produces
            // "LI(-20)".
            string CPointHor = "MI";
            double cDeltaY = MyCreationData.CDeltaY;
            if ((MyCreationData.CPoint == CardinalPoint.TopLeft) || (MyCreationData.CPoint == CardinalPoint.MiddleLeft)
                                                                 || (MyCreationData.CPoint == CardinalPoint.BottomLeft))
                CPointHor = "RE";
            if ((MyCreationData.CPoint == CardinalPoint.TopRight) || (MyCreationData.CPoint == CardinalPoint.MiddleRight)
                                                                  || (MyCreationData.CPoint == CardinalPoint.BottomRight))
            {
                CPointHor = "LI";
                cDeltaY = cDeltaY * (-1.0);
            }

            string CPointVert = "MI";
            double cDeltaZ = MyCreationData.CDeltaZ;
            // For plates the horizontal code is forced back to "MI". cDeltaY keeps any sign change
            // made above.
            if (createPlate)
            {
                // compute, based on the cardinal point and the cardinal edge, whether a shifting in z-direction is required
                CPointHor = "MI";

                // Top gives "HI" and negates dz, Bottom gives "VO", and any other edge keeps "MI".
                // Example: Top with CDeltaZ 5 produces "HI(-5)".
                if (MyCreationData.CEdge == CardinalEdge.Top)
                {
                    CPointVert = "HI";
                    cDeltaZ = cDeltaZ * (-1.0);
                }
                else if (MyCreationData.CEdge == CardinalEdge.Bottom)
                {
                    CPointVert = "VO";
                }
            }
            else
            {
                // compute, based on the cardinal point and the cardinal edge, whether a shifting in z-direction is required
                if ((MyCreationData.CPoint == CardinalPoint.TopLeft) || (MyCreationData.CPoint == CardinalPoint.TopCenter)
                    || (MyCreationData.CPoint == CardinalPoint.TopRight))
                {
                    // Top-row cardinal points give "HI" with dz negated, bottom-row points give
                    // "VO", and the middle row keeps "MI".
                    CPointVert = "HI";
                    cDeltaZ = cDeltaZ * (-1.0);
                }
                if ((MyCreationData.CPoint == CardinalPoint.BottomLeft) ||
                    (MyCreationData.CPoint == CardinalPoint.BottomCenter)
                    || (MyCreationData.CPoint == CardinalPoint.BottomRight))
                    CPointVert = "VO";
            }

            // Front, and every plate, keeps "VO". Top, Rear and Bottom map to "OB", "HI" and "UN".
            string ViewComponent = "VO";
            if (!createPlate)
            {
                if (MyCreationData.View == ProfileView.Top)
                    ViewComponent = "OB";
                if (MyCreationData.View == ProfileView.Rear)
                    ViewComponent = "HI";
                if (MyCreationData.View == ProfileView.Bottom)
                    ViewComponent = "UN";
            }

            // The script header stores the point count and declares an array of the same size,
            // which the point block below fills.
            MyJob.Commands.CommandList.Add("nPoints=" + NumberOfPoints.ToString() + ";");
            MyJob.Commands.CommandList.Add("WERTEFELD:P,<1," + NumberOfPoints.ToString() + ">;");
            MyJob.Commands.CommandList.Add("PUNKTE:VAR;");
            // Global profiles get "MITZ;EBENE:GLO1-GLO2-GLO3;", plates get "NULLZ;", and profiles
            // with a local reference get "MITZ;".
            if ((pointReference == CoordinateType.Global) && !createPlate)
                MyJob.Commands.CommandList.Add("MITZ;EBENE:GLO1-GLO2-GLO3;");
            else if (createPlate)
                MyJob.Commands.CommandList.Add("NULLZ;");
            else
                MyJob.Commands.CommandList.Add("MITZ;");

            // Points are numbered from 1 and written with the invariant culture, so the decimal
            // separator is always ".". Example: a second point (1.5, 0, 2) produces "2,1.5,0,2;".
            for (int i = 0; i < NumberOfPoints; i++)
            {
                MyJob.Commands.CommandList.Add((1 + i).ToString() + "," + MyCreationData.Points[i].X.ToString(CultureInfo.InvariantCulture) + ","
                                               + MyCreationData.Points[i].Y.ToString(CultureInfo.InvariantCulture) + "," +
                                               MyCreationData.Points[i].Z.ToString(CultureInfo.InvariantCulture) + ";");
            }

            // Closes the point block and sets the script variable NextIdnr, which the ident test
            // further down compares against.
            MyJob.Commands.CommandList.Add("ENDE;%zNextIdnr = %fSDBEL(1)+100001;");
            // Only profiles with exactly three pairwise-different points get a plane through P1,
            // P2 and P3. The test uses Point3D's != operator.
            if ((NumberOfPoints == 3) && !createPlate
                && ((MyCreationData.Points[0] != MyCreationData.Points[1]) &&
                    (MyCreationData.Points[0] != MyCreationData.Points[2]) &&
                    (MyCreationData.Points[1] != MyCreationData.Points[2])))
            {
                MyJob.Commands.CommandList.Add("EBENE:P1-P2-P3;");
            }

            // Mark, designation and profile name are placed between quotes exactly as they are,
            // with no escaping.
            MyJob.Commands.CommandList.Add("$" + MyCreationData.MarkNumber + ",'" + MyCreationData.Designation + "','" +
                                           MyCreationData.ProfileName + "',");
            MyJob.Commands.CommandList.Add("'" + MyCreationData.Material + "',");
            if (!createPlate)
            {
                // The path runs from P1 to P2, and each delta stays with its own point when
                // reversed. Example: DeltaStart 10 and DeltaEnd 0, reversed, produce
                // "P2(0)-P1(10),".
                if (!MyCreationData.ReverseDirection)
                    MyJob.Commands.CommandList.Add("P1(" + MyCreationData.DeltaStart.ToString(CultureInfo.InvariantCulture) +
                                                   ")-P2(" + MyCreationData.DeltaEnd.ToString(CultureInfo.InvariantCulture) + "),");
                else
                    MyJob.Commands.CommandList.Add("P2(" + MyCreationData.DeltaEnd.ToString(CultureInfo.InvariantCulture) + ")-P1(" +
                                                   MyCreationData.DeltaStart.ToString(CultureInfo.InvariantCulture) + "),");
            }
            else
            {
                // Plates use a range over all nPoints points, either forward or backward with step
                // -1.
                if (!MyCreationData.ReverseDirection)
                    MyJob.Commands.CommandList.Add("[<P1,P1-1+nPoints>],");
                else
                    MyJob.Commands.CommandList.Add("[<P1-1+nPoints,P1,-1>],");
            }

            // Example with all defaults: "MI(0),VO(0),MI(0);".
            MyJob.Commands.CommandList.Add(CPointHor + "(" + cDeltaY.ToString(CultureInfo.InvariantCulture) + ")," +
                                           ViewComponent + "(" + MyCreationData.RotationX.ToString(CultureInfo.InvariantCulture) + ")," +
                                           CPointVert + "(" + cDeltaZ.ToString(CultureInfo.InvariantCulture) + ");");
            // The new ident is appended to the script's IdBeam array, and IdBeam0 is its counter.
            MyJob.Commands.CommandList.Add("%zIdent=%fNTLI(0),IdBeam0=IdBeam0+1,IdBeam[IdBeam0]=Ident;");

            // An ident below the NextIdnr value set above is treated as not created and reset to
            // 0, which also skips the attribute block.
            MyJob.Commands.CommandList.Add("#WENN,Ident<NextIdnr,%zIdent=0;");
            MyJob.Commands.CommandList.Add("%mCSTSETKEY(MFNR,'CstM','cOut','default',,,1:(16,80),1:(TEXT(-Ident)));");

            // The attribute block runs only when Ident is above 100000 and is closed by the "##;"
            // line.
            MyJob.Commands.CommandList.Add("#WENN,Ident>100000;#DANN,");
            // write the three custom attributes
            // the colors
            MyJob.Commands.CommandList.Add("  outerCol='" + MyCreationData.OuterColor + "';");
            // A color is written only if its trimmed length is over 1, so empty or
            // single-character colors are skipped. Text number 1003 receives the outer color and
            // 1004 the inner color.
            MyJob.Commands.CommandList.Add("  #WENN,%fNCHAR(%fLCUT(%fRCUT(outerCol)))>1,");
            MyJob.Commands.CommandList.Add("    %mEDITELMIDNR(mfnr,1:(Ident),ElmTyp=1,textnr=1003,outerCol);");
            MyJob.Commands.CommandList.Add("  innerCol='" + MyCreationData.InnerColor + "';");
            MyJob.Commands.CommandList.Add("  #WENN,%fNCHAR(%fLCUT(%fRCUT(innerCol)))>1,");
            MyJob.Commands.CommandList.Add("    %mEDITELMIDNR(mfnr,1:(Ident),ElmTyp=1,textnr=1004,innerCol);");
            // the member comment
            MyJob.Commands.CommandList.Add("  comment=%fLCUT(%fRCUT('");
            MyJob.Commands.CommandList.Add(MyCreationData.StdComment);
            MyJob.Commands.CommandList.Add("'));");
            MyJob.Commands.CommandList.Add("  #WENN,%fNCHAR(comment)>1,");
            // StdCommentNumber picks the comment slot the text is stored in.
            MyJob.Commands.CommandList.Add("    %mSETKOMT(Ident," + MyCreationData.StdCommentNumber.ToString() + ",1:(comment));");
            // The family tests are built from literal numbers. For example, MemberFamily 0 gives
            // "#WENN,0>0,", so attribute 29 is never set, and the same holds for MarkFamily with
            // attribute 30.
            MyJob.Commands.CommandList.Add("  #WENN," + MyCreationData.MemberFamily.ToString() + ">0,");
            MyJob.Commands.CommandList.Add("    %mPTWREL(Ident,1:(29),1:(" + MyCreationData.MemberFamily.ToString() + "),mfnr);");
            MyJob.Commands.CommandList.Add("  #WENN," + MyCreationData.MarkFamily.ToString() + ">0,");
            MyJob.Commands.CommandList.Add("    %mPTWREL(Ident,1:(30),1:(" + MyCreationData.MarkFamily.ToString() + "),mfnr);");
            // A phase of -1 is skipped, while 0 and above are written to attribute 11.
            MyJob.Commands.CommandList.Add("  #WENN," + MyCreationData.PhaseNumber.ToString() + ">-1,");
            MyJob.Commands.CommandList.Add("    %mPTWREL(Ident,1:(11),1:(" + MyCreationData.PhaseNumber.ToString() + "),mfnr);");
            MyJob.Commands.CommandList.Add("##;");
            MyJob.Commands.Execute(2, true, true);
        }
    }
}
