// Stand-in for the CAD host's drawing API (Tekla.Structures.Drawing): drawings and views kept in memory; there is no
// printer here, so printing writes nothing and reports failure.
using System.Collections;
using System.Collections.Generic;
using Tekla.Structures.Geometry3d;

namespace Tekla.Structures.Drawing
{
    public enum DotPrintColor { BlackAndWhite = 0, GrayScale = 1, Color = 2 }
    public enum DotPrintOrientationType { Auto = 0, Portrait = 1, Landscape = 2 }
    public enum DotPrintOutputType { Printer = 0, PlotFile = 1, PDF = 2 }
    public enum DotPrintPaperSize { Auto = 0, A4 = 1, A3 = 2, A2 = 3, A1 = 4, A0 = 5 }
    public enum DotPrintToMultipleSheet { Off = 0, On = 1 }
    public enum DotPrintScalingType { Auto = 0, Scale = 1 }

    public partial class DPMPrinterAttributes
    {
        public DotPrintColor ColorMode { get; set; }
        public int NumberOfCopies { get; set; } = 1;
        public bool OpenFileWhenFinished { get; set; }
        public DotPrintOrientationType Orientation { get; set; }
        public string OutputFileName { get; set; } = string.Empty;
        public DotPrintOutputType OutputType { get; set; }
        public DotPrintPaperSize PaperSize { get; set; }
        public DotPrintToMultipleSheet PrintToMultipleSheet { get; set; }
        public DotPrintScalingType ScalingMethod { get; set; }
    }

    public abstract partial class DrawingObject
    {
        public virtual bool Insert() { return true; }
        public virtual bool Modify() { return true; }
        public virtual bool Delete() { return true; }
    }

    public partial class ContainerView : DrawingObject
    {
        internal readonly List<View> Views = new List<View>();
    }

    public partial class View : ContainerView
    {
        public string Name { get; set; } = string.Empty;
        public ContainerView Sheet { get; }
        public CoordinateSystem ViewCoordinateSystem { get; set; }
        public CoordinateSystem DisplayCoordinateSystem { get; set; }
        public ArrayList Parts { get; }
        public AABB RestrictionBox { get; set; } = new AABB();

        public View(ContainerView sheet, CoordinateSystem viewCoordinateSystem, CoordinateSystem displayCoordinateSystem, ArrayList parts)
        {
            Sheet = sheet; ViewCoordinateSystem = viewCoordinateSystem; DisplayCoordinateSystem = displayCoordinateSystem; Parts = parts ?? new ArrayList();
        }

        public override bool Insert()
        {
            if (Sheet == null) return false;
            if (!Sheet.Views.Contains(this)) Sheet.Views.Add(this);
            return true;
        }
    }

    public abstract partial class Drawing : DrawingObject
    {
        public static readonly List<Drawing> Inserted = new List<Drawing>();
        private readonly ContainerView _sheet = new ContainerView();
        public string Name { get; set; } = string.Empty;
        public ContainerView GetSheet() { return _sheet; }
        public bool PlaceViews() { return true; }
        public override bool Insert() { if (!Inserted.Contains(this)) Inserted.Add(this); return true; }
        public override bool Delete() { return Inserted.Remove(this); }
    }

    public partial class GADrawing : Drawing
    {
        public string Attributes { get; set; }
        public GADrawing(string name, string attributes) { Name = name; Attributes = attributes; }
        public GADrawing(string name) : this(name, "standard") { }
    }

    public partial class DrawingHandler
    {
        private static Drawing _active;
        public bool GetConnectionStatus() { return true; }
        public Drawing GetActiveDrawing() { return _active; }
        public bool SetActiveDrawing(Drawing drawing, bool visible) { _active = drawing; return drawing != null; }
        public bool SaveActiveDrawing() { return _active != null; }
        public bool CloseActiveDrawing(bool save) { bool had = _active != null; _active = null; return had; }
        public bool PrintDrawing(Drawing drawing, DPMPrinterAttributes attributes) { return false; }
    }
}
