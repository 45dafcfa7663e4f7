/*
 * Builds a text command script that creates a weld between connected parts, then has the job's
 * command object execute it. The parameter overloads copy weld settings into the shared
 * WeldCreationData and then call CreateWelds(Plane3D, ...). That method initializes MyJob.Commands
 * with a working plane, appends the points, part ids, attributes and creation calls to
 * CommandList, and executes them. CreateWeld(string) also reads back the first id in IdWelds.
 * Parameters live in MyCreationData rather than being passed along, so a plane set through
 * setWeldPlane, or data from an earlier call, stays in effect until it is overwritten.
 */
using API_Interface.CreationService;
using Syleza.Api.CreationService;
using Syleza.Api.DOM;
using System.Collections.Generic;
using System;
using System.Linq;
using API_Interface.Geometry;
using API_Interface.FunctionalityLayer;
using System.Globalization;

namespace API_Interface.CreationService
{
    public class WeldCreationFunctionality
    {
        public int NextIdnr;

        /// <summary>
        /// Shared state that CreateWelds reads. Each parameter overload overwrites the weld fields,
        /// while Plane and PlaneCoordinateType change only through setWeldPlane or by the caller.
        /// </summary>
        public WeldCreationData MyCreationData;
        /// <summary>
        /// Supplies the Commands object whose CommandList is filled and executed, and whose IdWelds
        /// list is read back by CreateWeld.
        /// </summary>
        public JobFunctionality MyJob;

        public WeldCreationFunctionality(WeldCreationData _weldCreationData, JobFunctionality _myJob)
        {
            setCreationData(_weldCreationData, _myJob);
            NextIdnr = 0;
        }

        private void setCreationData(WeldCreationData _weldCreationData, JobFunctionality _myJob)
        {
            MyCreationData = _weldCreationData;
            MyJob = _myJob;
        }

        /// <summary>
        /// The stored plane is the one CreateWeld(string) passes on, and the one CreateWelds uses
        /// when it is given a null plane.
        /// </summary>
        public void setWeldPlane(Plane3D weldPlane, CoordinateType planeCoordinateType = CoordinateType.Global)
        {
            MyCreationData.Plane = weldPlane;
            MyCreationData.PlaneCoordinateType = planeCoordinateType;
        }

        public void CreateWeld(int standard, string designation, string workarea, string addText, List<Point3D> points, string positionY, string positionZ, double thicknessY, double thicknessZ, int doubleWeldY, List<int> connectedparts, int moveInYorZ = -1, double deltaYZ = 0, string undoMessage = "")
        {
            // Only this overload marks the sequence as a single action; the CreateWelds parameter
            // overload leaves ActionType as it was.
            MyJob.Commands.ActionType = CommandsActionType.Single;

            MyCreationData.Standard = standard;
            MyCreationData.Designation = designation;
            MyCreationData.WorkArea = workarea;
            MyCreationData.AdditionalText = addText;
            MyCreationData.Points = points;
            MyCreationData.PositionY = positionY;
            MyCreationData.PositionZ = positionZ;
            MyCreationData.ThicknessY = thicknessY;
            MyCreationData.ThicknessZ = thicknessZ;
            MyCreationData.DoubleWeldInY = doubleWeldY;
            MyCreationData.ConnectedParts = connectedparts;
            MyCreationData.MoveInYorZ = moveInYorZ;
            MyCreationData.DeltaYZ = deltaYZ;

            // The id returned by the inner call is discarded here.
            CreateWeld(undoMessage);
        }

        public void CreateWelds(int standard, string designation, string workarea, string addText, List<Point3D> points, string positionY, string positionZ, double thicknessY, double thicknessZ, int doubleWeldY, List<int> connectedparts, int moveInYorZ = -1, double deltaYZ = 0, string undoMessage = "")
        {
            MyCreationData.Standard = standard;
            MyCreationData.Designation = designation;
            MyCreationData.WorkArea = workarea;
            MyCreationData.AdditionalText = addText;
            MyCreationData.Points = points;
            MyCreationData.PositionY = positionY;
            MyCreationData.PositionZ = positionZ;
            MyCreationData.ThicknessY = thicknessY;
            MyCreationData.ThicknessZ = thicknessZ;
            MyCreationData.DoubleWeldInY = doubleWeldY;
            MyCreationData.ConnectedParts = connectedparts;
            MyCreationData.MoveInYorZ = moveInYorZ;
            MyCreationData.DeltaYZ = deltaYZ;

            // Passing null makes CreateWelds fall back to the stored plane, together with the
            // stored PlaneCoordinateType.
            CreateWelds(null, MyCreationData.PlaneCoordinateType, undoMessage);
        }

        /// <summary>
        /// Returns the first id in IdWelds, or 0 when that list is empty or there are no connected
        /// parts.
        /// </summary>
        public int CreateWeld(string undoMessage = "")
        {
            // This is the same empty-parts guard as in CreateWelds, so 0 comes back without
            // MyJob.Commands being initialized.
            if (MyCreationData.ConnectedParts.Count < 1)
                return 0;

            CreateWelds(MyCreationData.Plane, MyCreationData.PlaneCoordinateType, undoMessage);

            int i = 0;
            if (MyJob.Commands.IdWelds.Count > 0)
                i = MyJob.Commands.IdWelds[0];
            return i;
        }

        public void CreateWelds(Plane3D workingPlane = null, CoordinateType planeCoordinateType = CoordinateType.Global, string undoMessage = "")
        {
            // Without this guard, reading ConnectedParts[0] below would throw on an empty list;
            // returning here also skips Initialize.
            if (MyCreationData.ConnectedParts.Count < 1) return;

            if (workingPlane == null)
                workingPlane = MyCreationData.Plane;

            MyJob.Commands.Initialize(workingPlane, planeCoordinateType, MyCreationData.DebugMode, undoMessage);

            if (MyJob.NextIdnr < 100000)
                return;

            // The point count line is followed by one line per point as "index,X,Y;", numbered
            // from 1, with Z not written. For example, a second point (2.5, 40) gives "2,2.5,40;".
            MyJob.Commands.CommandList.Add("PUNKTE:NULLZ;VAR;");
            int n = MyCreationData.Points.Count();
            MyJob.Commands.CommandList.Add("nP=" + n.ToString() + ";");
            for (int i = 0; i < n; i++)
            {
                MyJob.Commands.CommandList.Add((1 + i).ToString() + "," +
                            MyCreationData.Points[i].X.ToString(CultureInfo.InvariantCulture) + "," +
                            MyCreationData.Points[i].Y.ToString(CultureInfo.InvariantCulture) + ";");
            }
            MyJob.Commands.CommandList.Add("ENDE;");

            // Ids are emitted as one comma-separated field spread over several list entries. For
            // example, parts 12 and -1 give "WERTEFELD:Ids,12", then ",-1", then ";".
            MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + MyCreationData.ConnectedParts[0].ToString(CultureInfo.InvariantCulture));
            for (int j = 1; j < MyCreationData.ConnectedParts.Count; j++)
                MyJob.Commands.CommandList.Add("," + MyCreationData.ConnectedParts[j].ToString(CultureInfo.InvariantCulture));
            MyJob.Commands.CommandList.Add(";");

            // When IdBeam0 is positive, the emitted loop maps each id through IdBeam. A negative
            // id counts back from the end, and an id below 100000 is used as a position if it is
            // not above IdBeam0; other ids stay unchanged because n exceeds IdBeam0. With IdBeam0
            // = 5, -1 gives n = 5 and IdBeam[5], 2 gives IdBeam[2], and 123456 gives n = 6 and is
            // kept.
            MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
            MyJob.Commands.CommandList.Add("n=IdBeam0+1;");
            MyJob.Commands.CommandList.Add("#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
            MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]<100000;n=Ids[I];##;");
            MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
            MyJob.Commands.CommandList.Add("##;##;");

            MyJob.Commands.CommandList.Add("Din=" + MyCreationData.Standard.ToString(CultureInfo.InvariantCulture) + ";");
            // A null designation becomes an empty string, and quotes and semicolons are stripped
            // so the value cannot close the quoted literal or end the command early.
            MyJob.Commands.CommandList.Add("Des='" + (MyCreationData.Designation ?? "").Replace("'", "").Replace(";", "") + "';");
            // A work area starting with M in either case, or equal to Site ignoring case, maps to
            // 'M'; anything else, including an empty string, maps to 'W'. A null WorkArea throws
            // here.
            if (MyCreationData.WorkArea.StartsWith("M", true, CultureInfo.InvariantCulture) ||
                            string.Compare(MyCreationData.WorkArea, "Site", true) == 0)
                MyJob.Commands.CommandList.Add("Vort='M';");
            else
                MyJob.Commands.CommandList.Add("Vort='W';");
            // Like the designation, non-empty additional text is written as a quoted string with
            // quotes and semicolons removed.
            if (MyCreationData.AdditionalText == null || MyCreationData.AdditionalText.Length < 1)
                MyJob.Commands.CommandList.Add("AddTxt='NEIN';");
            else
                MyJob.Commands.CommandList.Add("AddTxt='" + MyCreationData.AdditionalText.Replace("'", "").Replace(";", "") + "';");

            // Any Y position starting with R or r gives RECHTS, so "right" and "R" both match;
            // "Left" or any other value gives LINKS. A null value throws.
            if (MyCreationData.PositionY.StartsWith("R", true, CultureInfo.InvariantCulture) ||
                            string.Compare(MyCreationData.PositionY, "Right", true) == 0)
                MyJob.Commands.CommandList.Add("Yans='RECHTS';");
            else
                MyJob.Commands.CommandList.Add("Yans='LINKS';");
            // Any Z position starting with V or F in either case gives VORN, so "front", "Vorn"
            // and "F" all match; anything else gives HINTEN.
            if (MyCreationData.PositionZ.StartsWith("V", true, CultureInfo.InvariantCulture) ||
                            MyCreationData.PositionZ.StartsWith("F", true, CultureInfo.InvariantCulture) ||
                            string.Compare(MyCreationData.PositionZ, "Front", true) == 0)
                MyJob.Commands.CommandList.Add("Zans='VORN';");
            else
                MyJob.Commands.CommandList.Add("Zans='HINTEN';");

            // Invariant culture keeps a period as the decimal separator, so 2.5 is written as
            // "2.5" rather than "2,5", which would clash with the comma-separated arguments.
            MyJob.Commands.CommandList.Add("DickY=" + MyCreationData.ThicknessY.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("DickZ=" + MyCreationData.ThicknessZ.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("Tau=" + MyCreationData.DoubleWeldInY.ToString(CultureInfo.InvariantCulture) + ";");

            MyJob.Commands.CommandList.Add("Nvp=" + MyCreationData.MoveInYorZ.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("Dv=" + MyCreationData.DeltaYZ.ToString(CultureInfo.InvariantCulture) + ";");

            // These lines form the creation call. Ids passes through BEF_LADLI, and the SCHWNA_NPV
            // call spans two entries, taking the variables set above with points 1 to nP. The last
            // line appends Ident to the script's IdWeld array and raises IdWeld0.
            MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");
            MyJob.Commands.CommandList.Add("SCHWNA_NPV(' ',,Din,Des,Vort,AddTxt,1:(<1,nP>),");
            MyJob.Commands.CommandList.Add("Yans,Zans,DickY,DickZ,Tau,1:('Ids'<>),Nvp,Dv);");
            MyJob.Commands.CommandList.Add("%zIdent=%fNVBI(0),IdWeld0=IdWeld0+1,IdWeld[IdWeld0]=Ident;");

            MyJob.Commands.Execute(2, true, true);
        }
    }
}
