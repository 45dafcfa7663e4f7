Namespace WelraZo
''' <summary>
''' Panel types, default pattern names and the input checks of the New Pattern dialog.
''' The default names hold none of the characters the dialog refuses. The types are the panel
''' type codes that the Dimensions dialog tests ("*AH": the end width is tested inside "*A"; "C":
''' the type without drawing, so without nodes and members); the other seven codes stand only in
''' hidden text (LayoutFieldResolver's keys) and keep their names.
''' </summary>
Public NotInheritable Class Helper
    Public Const NodePanelType As String = "CR"
    Public Const MemberPanelType As String = "RR"
    Public Const WallPanelType As String = "LR"
    Public Const WallPanelOpeningType As String = "LA"
    Public Const BasementPanelType As String = "GA"
    Public Const BasementPanelOpeningType As String = "IN"
    Public Const FloorPanelType As String = "HP"
    Public Const BasementCladdingPanelType As String = "C"
    Public Const FloorPanelOpeningType As String = "F"
    Public Const BasementFloorPanelOpeningType As String = "LE"
    Public Const BoardOnWallType As String = "RE"
    Public Const BoardOnWallOpeningType As String = "*A"
    Public Const BoardOnFloorType As String = "*AH"
    Public Const BoardOnFloorOpeningType As String = "Board on floor opening"
    Public Const FramePurlinType As String = "Frame purlin"
    Public Const FramePurlinOpeningType As String = "Frame purlin opening"
    Public Const FrameRafterType As String = "Frame rafter"
    Public Const FrameRafterOpeningType As String = "Frame rafter opening"
    Public Const FrameColumnType As String = "Frame column"
    Public Const FrameColumnOpeningType As String = "Frame column opening"

    Public Const AreaName As String = "Area"
    Public Const SlabName As String = "Slab"
    Public Const WallName As String = "Wall"
    Public Const BoardOnFoundation As String = "BoardOnFoundation"
    Public Const BoardUnderOpeningName As String = "BoardUnderOpening"
    Public Const BoardOnFoundationUnder As String = "BoardOnFoundationUnder"
    Public Const BoardUnderFoundationOpeningName As String = "BoardUnderFoundationOpening"
    Public Const FloorName As String = "Floor"
    Public Const BoardUnderSlabOpeningName As String = "BoardUnderSlabOpening"
    Public Const BoardUnderSlabFoundationOpeningName As String = "BoardUnderSlabFoundationOpening"
    Public Const BoardOnWallName As String = "BoardOnWall"
    Public Const BoardOnWallOpeningName As String = "BoardOnWallOpening"
    Public Const BoardOnSlabName As String = "BoardOnSlab"
    Public Const BoardOnSlabOpeningName As String = "BoardOnSlabOpening"
    Public Const FramePurlinName As String = "FramePurlin"
    Public Const FramePurlinOpeningName As String = "FramePurlinOpening"
    Public Const FrameRafterName As String = "FrameRafter"
    Public Const FrameRafterOpeningName As String = "FrameRafterOpening"
    Public Const FrameColumnName As String = "FrameColumn"
    Public Const FrameColumnOpeningName As String = "FrameColumnOpening"

    Public Const EmptyPanelName As String = ""
    Public Const EmSpaceChar As String = ChrW(&H2003)
    Public Const DelimitChar As String = ";"
    Public Const HyphenChar As String = "-"
    Public Const Caption As String = "New Pattern"
    Public Const ErrMsgPanelInput As String = "Please enter a pattern name."
    Public Const ErrMsgTools As String = "The pattern name must not contain spaces, semicolons or hyphens."
End Class
End Namespace
