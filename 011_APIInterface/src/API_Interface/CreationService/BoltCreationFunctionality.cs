using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

using API_Interface.Geometry;
using API_Interface.FunctionalityLayer;

namespace API_Interface.CreationService
{
    /// <summary>
    /// This class stores all the variables related to bolt creations.
    /// Create one object of this class for one bolt creation process.
    /// </summary>
    public class BoltCreationData
    {
        /// <summary>
        /// 0 : False; 1 : True. Show all internal messages.
        /// </summary>
        public int DebugMode;
        /// <summary>
        /// Headside washer count of the screw.
        /// </summary>
        public int Headside_Washer_Count;
        /// <summary>
        /// Nutside washer count of the screw.
        /// </summary>
        public int Nutside_Washer_Count;
        /// <summary>
        /// Count of grover washer
        /// </summary>
        public int Grower_Count;
        /// <summary>
        /// Count of nut
        /// </summary>
        public int Nut_Count;
        /// <summary>
        /// Count of locknut
        /// </summary>
        public int Locknut_Count;
        /// <summary>
        /// Headside bevel washer count
        /// </summary>
        public int Headside_Bevelwasher_Count;
        /// <summary>
        /// Nutside bevel washer count
        /// </summary>
        public int Nutside_Bevelwasher_Count;
        /// <summary>
        /// Headside additive washer count
        /// </summary>
        public int Headside_Additiv_Count;
        /// <summary>
        /// Nutside additive washer count
        /// </summary>
        public int Nutside_Additiv_Count;
        /// <summary>
        /// Designation of the Bolt
        /// </summary>
        public string Designation;
        /// <summary>
        /// Bolt standard number, written to the command as Din; -1 by default.
        /// </summary>
        public int Standard;
        /// <summary>
        /// Bolt key from Syleza. Find in the Bolt's database.
        /// </summary>
        public string Key;
        /// <summary>
        /// Material of the Bolt
        /// </summary>
        public string Material;
        /// <summary>
        /// M : Manufacturing, W : Workshop
        /// </summary>
        public string WorkArea;
        /// <summary>
        /// Catagory of the Bolt. 
        /// -1 : Normal; 0 : Headside counter nut; 1 : Nutside counter nut; (Drilling plane of connected fabricator)
        /// </summary>
        public int Type;
        /// <summary>
        /// Structure grade of the Bolt
        /// </summary>
        public int Structure;
        /// <summary>
        /// Grip length of the Bolt
        /// </summary>
        public int GripLength;
        /// <summary>
        /// 0 : False; 1 : True. Search for bolt type only if it is known in Syleza.
        /// </summary>
        public bool OnlyIfKnownInDB;
        /// <summary>
        /// Clearance of the Bolt. If greater than 0, bolt creation will use only Clearance and Diameter value.
        /// </summary>
        public double Clearance;
        /// <summary>
        /// List of connected Fabricators Id.
        /// </summary>
        public List<int> ConnectedParts;
        /// <summary>
        /// List of excluded Fabricators Id.
        /// </summary>
        public List<int> IgnoredParts;
        /// <summary>
        /// Plane for creation of Bolt.
        /// In Syleza's environment, we can create multiple bolts at one time. To create bolts at multiple locations, provide 
        ///  multiple points.
        /// </summary>
        public Plane3D Plane;
        /// <summary>
        /// Provide type of coordinates for plane.
        /// </summary>
        public CoordinateType PlaneCoordinateType;
        /// <summary>
        /// Gets or sets the points. 
        /// </summary>
        /// <value>
        /// The points to place Bolts.
        /// </value>
        public List<Point3D> Points;
        /// <summary>
        /// The direction for creating the bolt.
        /// </summary>
        public Vector3D Direction;
        /// <summary>
        /// Initializes a new instance of the BoltCreationData class and assign default values
        /// </summary>
        public BoltCreationData()
        {
            Headside_Washer_Count = 0;
            Nutside_Washer_Count = 0;
            Grower_Count = 0;
            Nut_Count = 0;
            Locknut_Count = 0;
            Headside_Bevelwasher_Count = 0;
            Nutside_Bevelwasher_Count = 0;
            Headside_Additiv_Count = 0;
            Nutside_Additiv_Count = 0;
            // Defaults used when a creation reads this object without setting the fields. -1 is
            // the marker for an unset numeric or key value.
            Designation = "M16";
            Standard = -1;
            Type = -1;
            Structure = -1;
            Key = "-1";
            Material = "-1";
            GripLength = -1;
            Clearance = -1;
            WorkArea = "M";
            ConnectedParts = new List<int>();
            Points = new List<Point3D>();
            Direction = new Vector3D();
            // The default plane is the global XY plane through the origin, with axis points 1000
            // units out along X and Y.
            Plane = new Plane3D(new Point3D(0.0, 0.0, 0.0), new Point3D(1000.0, 0.0, 0.0), new Point3D(0.0, 1000.0, 0.0), Plane3DType.GlobalXY);
            PlaneCoordinateType = CoordinateType.Global;
            OnlyIfKnownInDB = true;
        }
    }
    /// <summary>
    /// This class controls CreationServices, this class is responsible for creation of service objects
    /// </summary>
    public class BoltCreationFunctionality
    {
        /// <summary>
        /// Shared with the caller; the CreateBolt and CreateBolts overloads overwrite its fields in
        /// place.
        /// </summary>
        public BoltCreationData MyCreationData;
        public JobFunctionality MyJob;
        /// <summary>
        /// valid for V16a planned Version for Jumper model check
        /// </summary>
        public int NextIdnr;

        /// <summary>
        /// Initializes a new instance of the BoltCreationFunctionality class.
        /// </summary>
        /// <param name="_boltCreationData">Data for bolt  creation.</param>
        /// <param name="_myJob">Job Functionality Access</param>
        public BoltCreationFunctionality(BoltCreationData _boltCreationData, JobFunctionality _myJob)
        {
            setCreationData(_boltCreationData, _myJob);
            NextIdnr = 0;
        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~BoltCreationFunctionality()
        {

        }

        private void setCreationData(BoltCreationData _boltCreationData, JobFunctionality _myJob)
        {
            MyCreationData = _boltCreationData;
            MyJob = _myJob;

        }


        /// <summary>
        /// set the plane over which the bolt will be created.
        /// </summary>
        /// <param name="boltPlane">bolt direction</param>
        /// <param name="planeCoordinateTape">indicates the type of coordinates used</param>
        public void setBoltPlane(Plane3D boltPlane, CoordinateType planeCoordinateTape = CoordinateType.Global)
        {
            MyCreationData.Plane = boltPlane;
            MyCreationData.PlaneCoordinateType = planeCoordinateTape;
        }

        /// <summary>
        /// Creates the bolt. Wait for a response from Syleza.
        /// </summary>
        /// <param name="designation">Bolt designation eg: "M16", "M20", etc.</param>
        /// <param name="type">Type of Bolt: -1:Normal; 0:Headside CounterNut; 1:Nutside CounterNut </param>
        /// <param name="standard">Bolt standard eg: 931, 4510016, etc.</param>
        /// <param name="material">Bolt material eg: HSFG, 4.6, 5.6, 8.8, 10.9</param>
        /// <param name="structure">Bolt structure eg:-1xx2x3-4, -1xx23-4, etc.</param>
        /// <param name="clearence">Clearence of the bolt in millimeter</param>
        /// <param name="workarea">Workarea of bolt M:Manufacturing, W:Workshop</param>
        /// <param name="connectedParts">List of connected fabricator Id</param>
        /// <param name="points">Points for bolt creation</param>
        /// <param name="ignoredParts">List of excluded fabricator id</param>
        /// <param name="undoMessage">Message for undo operation</param>
        public void CreateBolt(string designation, int type, int standard, string material, int structure, double clearence, string workarea, List<int> connectedParts, List<Point3D> points, List<int> ignoredParts, string undoMessage = "")
        {
            // Only the single-bolt overload sets the action type explicitly before building
            // commands.
            MyJob.Commands.ActionType = CommandsActionType.Single;

            MyCreationData.Designation = designation;
            MyCreationData.Type = type;
            MyCreationData.Standard = standard;
            MyCreationData.Structure = structure;
            MyCreationData.Clearance = clearence;
            MyCreationData.WorkArea = workarea;
            // The caller's lists are stored by reference, not copied, so later changes to them
            // affect this data.
            MyCreationData.ConnectedParts = connectedParts;
            MyCreationData.Points = points;
            MyCreationData.IgnoredParts = ignoredParts;
            MyCreationData.Material = material;
            CreateBolt(undoMessage);
        }

        /// <summary>
        /// Creates the collection of Bolt.
        /// </summary>
        /// <param name="designation">Bolt designation eg: "M16", "M20", etc.</param>
        /// <param name="type">Type of Bolt: -1:Normal; 0:Headside CounterNut; 1:Nutside CounterNut </param>
        /// <param name="standard">Bolt standard eg: 931, 4510016, etc.</param>
        /// <param name="material">Bolt material eg: HSFG, 4.6, 5.6, 8.8, 10.9</param>
        /// <param name="structure">Bolt structure eg:-1xx2x3-4, -1xx23-4, etc.</param>
        /// <param name="clearence">Clearence of the bolt in millimeter</param>
        /// <param name="workarea">Workarea of bolt M:Manufacturing, W:Workshop</param>
        /// <param name="connectedParts">List of connected fabricator Id</param>
        /// <param name="points">Points for bolt creation</param>
        /// <param name="ignoredParts">List of excluded fabricator id</param>
        /// <param name="undoMessage">Message for undo operation</param>
        public void CreateBolts(string designation, int type, int standard, string material, int structure, double clearence, string workarea, List<int> connectedParts, List<Point3D> points, List<int> ignoredParts, string undoMessage = "")
        {
            MyCreationData.Designation = designation;
            MyCreationData.Type = type;
            MyCreationData.Standard = standard;
            MyCreationData.Structure = structure;
            MyCreationData.Clearance = clearence;
            MyCreationData.WorkArea = workarea;
            MyCreationData.ConnectedParts = connectedParts;
            MyCreationData.Points = points;
            MyCreationData.IgnoredParts = ignoredParts;
            MyCreationData.Material = material;
            // Passing null makes CreateBolts fall back to the stored plane, together with the
            // stored PlaneCoordinateType.
            CreateBolts(null, MyCreationData.PlaneCoordinateType, undoMessage);
        }

        /// <summary>
        /// Creates the Bolt. Wait for a response from Syleza.
        /// </summary>
        /// <param name="undoMessage">Message for undo operation</param>
        /// <returns>The Identification number of the Bolt that was created.
        /// If this fails then 0 is returned.</returns>
        public int CreateBolt(string undoMessage = "")
        {
            // Returns the first id in Commands.IdBolts after execution, or 0 when that list is
            // empty or there are no connected parts.
            CreateBolts(MyCreationData.Plane, MyCreationData.PlaneCoordinateType, undoMessage);
            int result = 0;
            if (MyCreationData.ConnectedParts.Count > 0 && MyJob.Commands.IdBolts.Count > 0)
                result = MyJob.Commands.IdBolts[0];
            return result;
        }

        /// <summary>
        /// Prepares the creation command list with the bolt creation data and,
        /// if everything went fine, calls the command handling to execute the prepared commands.
        /// </summary>
        /// <param name="workingPlane">Plane defining the creation area</param>
        /// <param name="planeCoordinateType">Coordinate type representing the creation area position</param>
        /// <param name="undoMessage">Message for undoing the creation</param>
        private void CreateBolts(Plane3D workingPlane = null, CoordinateType planeCoordinateType = CoordinateType.Global, string undoMessage = "")
        {
            // With no connected parts, nothing is built or executed. The first element is also
            // read unconditionally further down.
            if (MyCreationData.ConnectedParts.Count < 1) return;

            if (workingPlane == null) workingPlane = MyCreationData.Plane;
            // Initialize runs before the NextIdnr check, so an early return below still leaves the
            // command list initialized.
            MyJob.Commands.Initialize(workingPlane, planeCoordinateType, MyCreationData.DebugMode, undoMessage);
            // valid for V16a planned Version for Jumper model check
            if (MyJob.NextIdnr < 100000) return;
            MyJob.Commands.CommandList.Add("PUNKTE:NULLZ;VAR;");

            int NrStdPoints = MyCreationData.Points.Count();
            // Header for the point table: nP is the point count, and it is referenced later as the
            // range <1,nP>.
            MyJob.Commands.CommandList.Add("nP=" + NrStdPoints.ToString() + ";");
            for (int cnt = 0; cnt < NrStdPoints; cnt++)
            {
                // Points are numbered from 1 and only X and Y are written; Z is not used here. The
                // invariant culture keeps "." as the decimal separator, so values such as 12.5 are
                // not written as 12,5.
                MyJob.Commands.CommandList.Add((1 + cnt).ToString() + "," +
                                     MyCreationData.Points[cnt].X.ToString(CultureInfo.InvariantCulture) + "," +
                                     MyCreationData.Points[cnt].Y.ToString(CultureInfo.InvariantCulture) + ";");
            }
            MyJob.Commands.CommandList.Add("ENDE;");

            // Builds the array Ids from ConnectedParts, written as "WERTEFELD:Ids,a" then ",b" and
            // so on, ended by ";".
            MyJob.Commands.CommandList.Add("WERTEFELD:Ids," + MyCreationData.ConnectedParts[0].ToString(CultureInfo.InvariantCulture));
            for (int i = 1; i < MyCreationData.ConnectedParts.Count; i++)
            {
                MyJob.Commands.CommandList.Add("," + MyCreationData.ConnectedParts[i].ToString(CultureInfo.InvariantCulture));
            }
            MyJob.Commands.CommandList.Add(";");

            // Inside the script, an id below 0 is taken relative to the IdBeam list (n = IdBeam0 +
            // 1 + id, so -1 gives the last entry). An id below 100000 is used as an IdBeam
            // position, and a valid n is replaced with IdBeam[n]. Ids of 100000 or more pass
            // through unchanged.
            MyJob.Commands.CommandList.Add("#WENN,IdBeam0>0;#DANN,#SCHLEIFE,I=1,Ids0;");
            MyJob.Commands.CommandList.Add("n=IdBeam0+1;");
            MyJob.Commands.CommandList.Add("#WENN,Ids[I]<0;#DANN,n=IdBeam0+1+Ids[I];##;");
            MyJob.Commands.CommandList.Add("#ODER,#WENN,Ids[I]<100000;n=Ids[I];##;");
            MyJob.Commands.CommandList.Add("#WENN,n<=IdBeam0,Ids[I]=IdBeam[n];");
            MyJob.Commands.CommandList.Add("##;##;");

            // Single quotes are stripped because the value sits inside '...' in the script; null
            // becomes an empty string.
            MyJob.Commands.CommandList.Add("Des='" + (MyCreationData.Designation ?? "").Replace("'", "") + "';");
            MyJob.Commands.CommandList.Add("Typ=" + MyCreationData.Type.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("Din=" + MyCreationData.Standard.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("Struk=" + MyCreationData.Structure.ToString(CultureInfo.InvariantCulture) + ";");
            MyJob.Commands.CommandList.Add("Spiel=" + MyCreationData.Clearance.ToString(CultureInfo.InvariantCulture) + ";");
            // "M…" in any case, or "Site", maps to M; every other value, including "W", maps to W.
            // WorkArea must not be null here.
            if (MyCreationData.WorkArea.StartsWith("M", true, CultureInfo.InvariantCulture) || string.Compare(MyCreationData.WorkArea, "Site", true) == 0)
                MyJob.Commands.CommandList.Add("Vort='M';");
            else
                MyJob.Commands.CommandList.Add("Vort='W';");

            // With no ignored parts, Dko0=0 marks an empty array; otherwise the Dko array is built
            // the same way as Ids.
            if (MyCreationData.IgnoredParts == null || MyCreationData.IgnoredParts.Count == 0)
                MyJob.Commands.CommandList.Add("Dko0=0;");
            else
            {
                MyJob.Commands.CommandList.Add("WERTEFELD:Dko," + MyCreationData.IgnoredParts[0].ToString(CultureInfo.InvariantCulture));
                for (int i = 1; i < MyCreationData.IgnoredParts.Count; i++)
                {
                    MyJob.Commands.CommandList.Add("," + MyCreationData.IgnoredParts[i].ToString(CultureInfo.InvariantCulture));
                }
                MyJob.Commands.CommandList.Add(";");
            }

            MyJob.Commands.CommandList.Add("kukl=" + MyCreationData.GripLength.ToString(CultureInfo.InvariantCulture) + ";");
            // Quotes are stripped here for the same reason as Des.
            MyJob.Commands.CommandList.Add("mat='" + (MyCreationData.Material ?? "").Replace("'", "") + "';");

            MyJob.Commands.CommandList.Add("BEF_LADLI(,1:('Ids'<>));");
            MyJob.Commands.CommandList.Add("DRAUSCR(' ',Des,Typ,Din,Struk,Spiel,Vort,1:('Ids'<>),1:(<1,nP>),");
            MyJob.Commands.CommandList.Add("1:('Dko'<>),,kukl,MAT=mat);");
            // Records the new bolt's identifier in the IdBolt list. CreateBolt reads the first
            // entry of the matching IdBolts collection after execution.
            MyJob.Commands.CommandList.Add("%zIdent=%fNVBI(0),IdBolt0=IdBolt0+1,IdBolt[IdBolt0]=Ident;");
            MyJob.Commands.Execute(2, true, true);
        }
    }
}
