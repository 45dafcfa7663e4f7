using System;
using System.Collections.Generic;
using System.Linq;
using API_Interface.Geometry;

namespace API_Interface.CreationService
{
    /// <summary>
    /// Stores the data relevent for the creation of a profile for Syleza's environment.
    /// </summary>
    public class ProfileCreationData
    {
        /// <summary>
        /// 0 by default; meant to work like the 0/1 debug switch in BoltCreationData.
        /// </summary>
        public int DebugMode;
        /// <summary>
        /// Mark number for new profile
        /// </summary>
        public int MarkNumber;
        /// <summary>
        /// Comment type
        /// </summary>
        public int StdCommentNumber;
        /// <summary>
        /// Member family for new profile
        /// </summary>
        public int MemberFamily;
        /// <summary>
        /// Mark family for the profile
        /// </summary>
        public int MarkFamily;
        /// <summary>
        /// Resolution of the radius
        /// </summary>
        public int ResolutionR1R2;
        /// <summary>
        /// Resolution of the material bar (see Fabricator)
        /// </summary>
        public int ResolutionBar;
        /// <summary>
        /// True to reverse the points' direction.
        /// </summary>
        public bool ReverseDirection;
        /// <summary>
        /// Angle of material top rotation from the profiles long direction
        /// </summary>
        public double RotationX;
        /// <summary>
        /// Not required when CodAxis is set to Corner or Weight
        /// </summary>
        public double CDeltaY;
        /// <summary>
        /// Not required when CodAxis is set to Corner or Weight
        /// </summary>
        public double CDeltaZ;
        /// <summary>
        /// Ribs at the start of the profile if positive and a chamfer if negative
        /// </summary>
        public double DeltaStart;
        /// <summary>
        /// Ribs at the end of the profile if positive and a chamfer if negative
        /// </summary>
        public double DeltaEnd;
        /// <summary>
        /// Default is "Beam".
        /// </summary>
        public string Designation;
        /// <summary>
        /// Bar color inside the profile
        /// </summary>
        public string InnerColor;
        /// <summary>
        /// Color of the profile's outside
        /// </summary>
        public string OuterColor;
        /// <summary>
        /// Section name for the profile; the default is HEA200.
        /// </summary>
        public string ProfileName;
        public string Material; 
        public string StdComment;
        /// <summary>
        /// Relevant when a polygon or close cut is used
        /// </summary>
        public CardinalPoint CPoint;
        /// <summary>
        /// Relevant when a polygon or close cut is used
        /// </summary>
        public CardinalEdge CEdge;
        /// <summary>
        /// Defines alignment of the profile.
        /// </summary>
        public Plane3D Plane;
        /// <summary>
        /// Global or Local Coordinate Type used for positioning the profile.
        /// </summary>
        public CoordinateType PointsReference;
        /// <summary>
        /// Profile's orientation.
        /// </summary>
        public ProfileView View;
        /// <summary>
        /// Construction points of the profile
        /// </summary>
        public List<Point3D> Points;
        /// <summary>
        /// The global phase number for the profile.
        /// Set to -1 if can't be determined.
        /// </summary>
        public int PhaseNumber;
        /// <summary>
        /// Initializes a new instance of the ProfileCreationData class and assigns default values.
        /// </summary>
        public ProfileCreationData()
        {
            // Defaults for a new profile: a middle-centre cardinal point, a front view, global
            // coordinates, and the global XY plane.
            this.DebugMode = 0;
            this.MarkNumber = 1;
            // Preset standard comment number, used together with StdComment "-".
            this.StdCommentNumber = 171187;
            this.MemberFamily = 0;
            this.MarkFamily = 0;
            this.ResolutionR1R2 = 0;
            this.ResolutionBar = 24;
            this.ReverseDirection = false;
            this.RotationX = 0.0;
            this.CDeltaY = 0.0;
            this.CDeltaZ = 0.0;
            this.DeltaStart = 0.0;
            this.DeltaEnd = 0.0;
            this.Designation = "Beam";
            this.InnerColor = "";
            this.OuterColor = "";
            this.ProfileName = "HEA200";
            this.Material = "RST37-2";
            this.StdComment = "-";
            this.CPoint = CardinalPoint.MiddleCenter;
            this.CEdge = CardinalEdge.Middle;
            this.Plane = new Plane3D(new Point3D(0.0, 0.0, 0.0), new Point3D(1000.0, 0.0, 0.0), new Point3D(0.0, 1000.0, 0.0), Plane3DType.GlobalXY);
            this.PointsReference = CoordinateType.Global;
            this.View = ProfileView.Front;
            // -1 here means the phase is not determined.
            this.PhaseNumber = -1;
            this.Points = new List<Point3D>();
        }
    }
}
