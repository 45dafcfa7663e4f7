Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BelneRex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property A_Body_Slope() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("A_Body_Slope", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AboutIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AboutIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Angle_Backmarks() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Angle_Backmarks", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property SpliceConnection() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SpliceConnection", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Beam() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Beam", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Creating_DWG_Model() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Creating_DWG_Model", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Creating_GA_Drawing() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Creating_GA_Drawing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Creating_IFC_Model() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Creating_IFC_Model", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Generating_Output_Files() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Generating_Output_Files", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Opening_Input_File() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Opening_Input_File", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Reading_Output_file() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Reading_Output_file", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Saving_Input_File() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Saving_Input_File", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Updating_Syleza_Model() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Updating_Syleza_Model", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property BGW_Title_Updating_Tekla_Model() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Updating_Tekla_Model", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BrowseIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BrowseIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ChangeLogIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ChangeLogIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CheckUpdatesIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CheckUpdatesIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ClearanceIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ClearanceIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ColorIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ColorIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ConsoleIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ConsoleIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Default_Specs_I() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Default_Specs_I", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Default_Specs_M() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Default_Specs_M", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Double_Peak() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Double_Peak", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DSCA() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DSCA", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Empty_Excel_File() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Empty_Excel_File", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExamplesIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExamplesIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ExportLibraryIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExportLibraryIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Help_Image() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Help_Image", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property HighlightPanelIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HighlightPanelIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property HWB() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HWB", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ICIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ICIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property IEIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IEIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property Input_File() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("Input_File", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property IPIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IPIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ISIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ISIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Left_CA_IP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Left_CA_IP", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Left_Crossarm() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Left_Crossarm", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Left_IP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Left_IP", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Leg_Corners() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Leg_Corners", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NewFileIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NewFileIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property OpenFileIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenFileIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Output_File_I() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Output_File_I", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Output_File_M() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Output_File_M", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property PatGen() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("PatGen", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property RefreshIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RefreshIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property RibBtnRun_OutputsFolder() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_OutputsFolder", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Right_CA_IP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Right_CA_IP", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Right_Crossarm() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Right_Crossarm", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Right_IP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Right_IP", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property RunIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RunIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SaveAsIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SaveAsIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SaveIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SaveIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SettingsIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SettingsIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Suspension_Clearance() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Suspension_Clearance", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Tension_Clearance() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tension_Clearance", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property TowerIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TowerIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property BelneRex() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("BelneRex", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property TranLongIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TranLongIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property V_Body_Slope() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("V_Body_Slope", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ValidateIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ValidateIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property VString_Clearance() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VString_Clearance", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property YString_Clearance() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("YString_Clearance", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ZoomExtentsIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZoomExtentsIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        ' ---- Added with Resources.resx: the names the part reads. Hash-like names are hidden strings (String.Empty). ----
        Friend ReadOnly Property AppJson() As String
            Get
                Return ResourceManager.GetString("AppJson", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property AppName() As String
            Get
                Return ResourceManager.GetString("AppName", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property App_Vistaay() As String
            Get
                Return ResourceManager.GetString("App_Vistaay", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property BGW_Title_Refreshing_Syleza_Model() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Refreshing_Syleza_Model", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property BGW_Title_Updating_Angles_Library() As String
            Get
                Return ResourceManager.GetString("BGW_Title_Updating_Angles_Library", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_AtLeastOneMemberBirdIsRequired() As String
            Get
                Return ResourceManager.GetString("Bb_AtLeastOneMemberBirdIsRequired", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueColonSeparator() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueColonSeparator", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueLengthSeparator() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueLengthSeparator", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueNullSentinel() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueNullSentinel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueSegmentExceedsCanonicalValueLength() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueSegmentExceedsCanonicalValueLength", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueSegmentHandleMustHaveNameLengthAndColon() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueSegmentHandleMustHaveNameLengthAndColon", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueSegmentIsNotTerminatedCorrectly() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueSegmentIsNotTerminatedCorrectly", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_CanonicalValueSegmentTerminator() As String
            Get
                Return ResourceManager.GetString("Bb_CanonicalValueSegmentTerminator", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_False() As String
            Get
                Return ResourceManager.GetString("Bb_False", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_MaxDifferencesMustBeNonNegative() As String
            Get
                Return ResourceManager.GetString("Bb_MaxDifferencesMustBeNonNegative", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_MemberDisplayFormat() As String
            Get
                Return ResourceManager.GetString("Bb_MemberDisplayFormat", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_NaN() As String
            Get
                Return ResourceManager.GetString("Bb_NaN", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_NegativeInfinity() As String
            Get
                Return ResourceManager.GetString("Bb_NegativeInfinity", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PositiveInfinity() As String
            Get
                Return ResourceManager.GetString("Bb_PositiveInfinity", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAEX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAEX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAEY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAEY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAEZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAEZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyASX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyASX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyASY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyASY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyASZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyASZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAlreadyEndCommonPointOffsetIncluded() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAlreadyEndCommonPointOffsetIncluded", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAlreadyEndUsedIn2BraceConnection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAlreadyEndUsedIn2BraceConnection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAlreadyStartCommonPointOffsetIncluded() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAlreadyStartCommonPointOffsetIncluded", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAlreadyStartUsedIn2BraceConnection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAlreadyStartUsedIn2BraceConnection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAlreadyUsedInTipConnection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAlreadyUsedInTipConnection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAppliedEndThicknessOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAppliedEndThicknessOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAppliedEndVerticalOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAppliedEndVerticalOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAppliedStartThicknessOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAppliedStartThicknessOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAppliedStartVerticalOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAppliedStartVerticalOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyAppliedThicknessOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyAppliedThicknessOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyArmTopBackmarkAlignmentWarning() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyArmTopBackmarkAlignmentWarning", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersDiameter() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersDiameter", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersHoleDiameter() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersHoleDiameter", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersIsDefined() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersIsDefined", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersLabel() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersLabel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersOperationalDistance() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersOperationalDistance", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersPitch() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersPitch", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersRolledEdgeDistance() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersRolledEdgeDistance", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyBoltParametersShearEdgeDistance() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyBoltParametersShearEdgeDistance", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyCanReAssignSlopeAngle() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyCanReAssignSlopeAngle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyCollectionCountSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyCollectionCountSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyCommonArmBotMem() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyCommonArmBotMem", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyCoordinateTolerance() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyCoordinateTolerance", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDefaultFlangeDirection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDefaultFlangeDirection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupBoltCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupBoltCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupDataNull() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupDataNull", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupHoleCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupHoleCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupSteelType() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupSteelType", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileAngleSize() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileAngleSize", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileAngleType() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileAngleType", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM11() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM11", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM21() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM21", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM22() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM22", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM31() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM31", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM32() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM32", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileBM33() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileBM33", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileCleatClearance() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileCleatClearance", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileFirstBM() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileFirstBM", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileGrossArea() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileGrossArea", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileConcreteType() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileConcreteType", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileEdgeRadius() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileEdgeRadius", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileFilletRadius() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileFilletRadius", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileLegSlope() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileLegSlope", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileNull() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileNull", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileProfileName() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileProfileName", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileThickness() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileThickness", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileWidthA() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileWidthA", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileIFCProfileWidthB() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileIFCProfileWidthB", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileNull() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileNull", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfilePLSAngleType() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfilePLSAngleType", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileSpliceGap() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileSpliceGap", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileThickness() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileThickness", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileWidthA() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileWidthA", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyDesignGroupTGProfileWidthB() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyDesignGroupTGProfileWidthB", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndAddToLength() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndAddToLength", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndAddToLengthTransfer() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndAddToLengthTransfer", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndBraceCommonWorkingPoint() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndBraceCommonWorkingPoint", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndHasHorizontalThicknessContribution() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndHasHorizontalThicknessContribution", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndHorizontalThicknessContributionSource() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndHorizontalThicknessContributionSource", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndIFCMemConnect() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndIFCMemConnect", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEndZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEndZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyEqualLengthCorrectionWarning() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyEqualLengthCorrectionWarning", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyFlangeDirection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyFlangeDirection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyFlangeSymmetrySide() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyFlangeSymmetrySide", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyHasUserTopologyPath() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyHasUserTopologyPath", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCConnectionAnchorsCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCConnectionAnchorsCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCConnectionAnchorsIndexSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCConnectionAnchorsIndexSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCPathCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCPathCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCPathIndexSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCPathIndexSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCSegmentsCountSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCSegmentsCountSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIFCSegmentsIndexSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIFCSegmentsIndexSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIndexedMemberSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIndexedMemberSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsAutoAxisEndOffsetEnabled() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsAutoAxisEndOffsetEnabled", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsAutoAxisStartOffsetEnabled() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsAutoAxisStartOffsetEnabled", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsAutoEndThicknessOffsetEnabled() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsAutoEndThicknessOffsetEnabled", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsAutoStartThicknessOffsetEnabled() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsAutoStartThicknessOffsetEnabled", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsAuxilaryArm() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsAuxilaryArm", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsBackmarkEnabled() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsBackmarkEnabled", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsEndSideBend() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsEndSideBend", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsFlangeABSwapped() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsFlangeABSwapped", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsHiddenInViewer() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsHiddenInViewer", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsHorizontalFlangeDown() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsHorizontalFlangeDown", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsHorizontalFlangeDownUserDefined() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsHorizontalFlangeDownUserDefined", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsLegSlopeChange() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsLegSlopeChange", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsReverseFlange() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsReverseFlange", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyIsStartSideBend() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyIsStartSideBend", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyLOrthoVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyLOrthoVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyLPlaneVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyLPlaneVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyLeftCriticalOverreachOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyLeftCriticalOverreachOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMClass() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMClass", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMaterial() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMaterial", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMemDirection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMemDirection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMemberDirUnitVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMemberDirUnitVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMemberDirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMemberDirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMemberNum() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMemberNum", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyMergeContinuos() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyMergeContinuos", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyName() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyName", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedIndexedSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedIndexedSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixAnchorID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixAnchorID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixConnectionsCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixConnectionsCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixEndP() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixEndP", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixEndSpliceMemConn() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixEndSpliceMemConn", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlange3DPointsCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlange3DPointsCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlange3DPointsIndex() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlange3DPointsIndex", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlangeA_DirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlangeA_DirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlangeB_DirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlangeB_DirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlangeE_DirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlangeE_DirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlangeH_DirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlangeH_DirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixFlangeSymmetrySide() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixFlangeSymmetrySide", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixMClass() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixMClass", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixMemberDirUnitVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixMemberDirUnitVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixMemberDirVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixMemberDirVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixMemberNum() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixMemberNum", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixNID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixNID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixName() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixName", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixOrientationV() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixOrientationV", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixPanelID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixPanelID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixPoint() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixPoint", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixReversed() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixReversed", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixSegmentIndex() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixSegmentIndex", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixStartP() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixStartP", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixStartSpliceMemConn() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixStartSpliceMemConn", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixStationMillimeters() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixStationMillimeters", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixSurface() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixSurface", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixSylezaID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixSylezaID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixTargetAnchorID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixTargetAnchorID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixXYAngle2() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixXYAngle2", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixXZAngle2() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixXZAngle2", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyNestedSuffixZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyNestedSuffixZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyOffsetMem() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyOffsetMem", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyOrientationV() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyOrientationV", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyPGEndNode() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyPGEndNode", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyPGStartNode() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyPGStartNode", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyPanelID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyPanelID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyPrimEndConnBeamID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyPrimEndConnBeamID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyPrimStartConnBeamID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyPrimStartConnBeamID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyRightCriticalOverreachOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyRightCriticalOverreachOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySecEndConnBeamIDs() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySecEndConnBeamIDs", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySecStartConnBeamIDs() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySecStartConnBeamIDs", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySlopeChangeX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySlopeChangeX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySlopeChangeY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySlopeChangeY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySlopeChangeZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySlopeChangeZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySlopePlaneVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySlopePlaneVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySlopeRefPoint() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySlopeRefPoint", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartAddToLength() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartAddToLength", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartAddToLengthTransfer() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartAddToLengthTransfer", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartBraceCommonWorkingPoint() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartBraceCommonWorkingPoint", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartHasHorizontalThicknessContribution() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartHasHorizontalThicknessContribution", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartHorizontalThicknessContributionSource() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartHorizontalThicknessContributionSource", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartIFCMemConnect() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartIFCMemConnect", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartX() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartX", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartY() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartY", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyStartZ() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyStartZ", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySummary() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySummary", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySurface() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySurface", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySurfacePlaneNormal() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySurfacePlaneNormal", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertySylezaMarkNo() As String
            Get
                Return ResourceManager.GetString("Bb_PropertySylezaMarkNo", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTOrthoVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTOrthoVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTPlaneVector() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTPlaneVector", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionDepth() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionDepth", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionDepthOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionDepthOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionNull() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionNull", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionPlane() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionPlane", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionPlaneOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionPlaneOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionRotation() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionRotation", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTeklaFlangePositionRotationOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTeklaFlangePositionRotationOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTopologyNodeID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTopologyNodeID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTopologySourceMemberIDsCount() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTopologySourceMemberIDsCount", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTopologySourceMemberIDsIndexSuffix() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTopologySourceMemberIDsIndexSuffix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTopologySymmetryGroupID() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTopologySymmetryGroupID", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyTopologySymmetryLane() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyTopologySymmetryLane", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIAngleSection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIAngleSection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIAxisEndOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIAxisEndOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIAxisStartOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIAxisStartOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIEndThicknessOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIEndThicknessOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIFlangeDirection() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIFlangeDirection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_PropertyUIStartThicknessOffset() As String
            Get
                Return ResourceManager.GetString("Bb_PropertyUIStartThicknessOffset", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Bb_True() As String
            Get
                Return ResourceManager.GetString("Bb_True", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property CommonMessage_Seperator_Dash() As String
            Get
                Return ResourceManager.GetString("CommonMessage_Seperator_Dash", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Common_Error() As String
            Get
                Return ResourceManager.GetString("Common_Error", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Constant_EmptyString() As String
            Get
                Return ResourceManager.GetString("Constant_EmptyString", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property ErrorDetail_CloseDiscardRestore() As String
            Get
                Return ResourceManager.GetString("ErrorDetail_CloseDiscardRestore", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Error_CalculateDefaultMirilioArrangement() As String
            Get
                Return ResourceManager.GetString("Error_CalculateDefaultMirilioArrangement", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Error_CloseDiscardRestore() As String
            Get
                Return ResourceManager.GetString("Error_CloseDiscardRestore", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Error_UpdateMemberTopologyUI() As String
            Get
                Return ResourceManager.GetString("Error_UpdateMemberTopologyUI", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property IFCViewer_ErrorTitle() As String
            Get
                Return ResourceManager.GetString("IFCViewer_ErrorTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property IFCViewer_LoadErrorTitle() As String
            Get
                Return ResourceManager.GetString("IFCViewer_LoadErrorTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_DivideMemberReady() As String
            Get
                Return ResourceManager.GetString("Info_DivideMemberReady", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_DivideMemberTooltip() As String
            Get
                Return ResourceManager.GetString("Info_DivideMemberTooltip", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MergeMembersPlaceholder() As String
            Get
                Return ResourceManager.GetString("Info_MergeMembersPlaceholder", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MergeMembersTooltip() As String
            Get
                Return ResourceManager.GetString("Info_MergeMembersTooltip", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MergeSelectionScopeFallback() As String
            Get
                Return ResourceManager.GetString("Info_MergeSelectionScopeFallback", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MoveConnectionPlaceholder() As String
            Get
                Return ResourceManager.GetString("Info_MoveConnectionPlaceholder", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MoveConnectionReady() As String
            Get
                Return ResourceManager.GetString("Info_MoveConnectionReady", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MoveConnectionScopePlaceholder() As String
            Get
                Return ResourceManager.GetString("Info_MoveConnectionScopePlaceholder", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_MoveConnectionTooltip() As String
            Get
                Return ResourceManager.GetString("Info_MoveConnectionTooltip", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_PlanUnavailable() As String
            Get
                Return ResourceManager.GetString("Info_PlanUnavailable", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_SelectMergeTarget() As String
            Get
                Return ResourceManager.GetString("Info_SelectMergeTarget", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_TopologyBusy() As String
            Get
                Return ResourceManager.GetString("Info_TopologyBusy", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_TopologyRequiresTowerScope() As String
            Get
                Return ResourceManager.GetString("Info_TopologyRequiresTowerScope", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Info_UnsupportedTopologySelection() As String
            Get
                Return ResourceManager.GetString("Info_UnsupportedTopologySelection", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property InputFolder() As String
            Get
                Return ResourceManager.GetString("InputFolder", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_BH_MH_Shift() As String
            Get
                Return ResourceManager.GetString("L_BH_MH_Shift", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_BH_Shift() As String
            Get
                Return ResourceManager.GetString("L_BH_Shift", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CAIPBack() As String
            Get
                Return ResourceManager.GetString("L_CAIPBack", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CAIPFront() As String
            Get
                Return ResourceManager.GetString("L_CAIPFront", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CAIPLeft() As String
            Get
                Return ResourceManager.GetString("L_CAIPLeft", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CAIPRight() As String
            Get
                Return ResourceManager.GetString("L_CAIPRight", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CFS() As String
            Get
                Return ResourceManager.GetString("L_CFS", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_CWS() As String
            Get
                Return ResourceManager.GetString("L_CWS", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_Invalid() As String
            Get
                Return ResourceManager.GetString("L_Invalid", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_LogContext() As String
            Get
                Return ResourceManager.GetString("L_LogContext", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_MH_Shift() As String
            Get
                Return ResourceManager.GetString("L_MH_Shift", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_None() As String
            Get
                Return ResourceManager.GetString("L_None", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_PanelGrid() As String
            Get
                Return ResourceManager.GetString("L_PanelGrid", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_PanelGridDelimeter() As String
            Get
                Return ResourceManager.GetString("L_PanelGridDelimeter", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_PanelTypeC() As String
            Get
                Return ResourceManager.GetString("L_PanelTypeC", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_SlopeLabel() As String
            Get
                Return ResourceManager.GetString("L_SlopeLabel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdateCAIPBackMsg() As String
            Get
                Return ResourceManager.GetString("L_UpdateCAIPBackMsg", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdateCAIPFrontMsg() As String
            Get
                Return ResourceManager.GetString("L_UpdateCAIPFrontMsg", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdateCAIPLeftMsg() As String
            Get
                Return ResourceManager.GetString("L_UpdateCAIPLeftMsg", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdateCAIPRightMsg() As String
            Get
                Return ResourceManager.GetString("L_UpdateCAIPRightMsg", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdatePanelRows() As String
            Get
                Return ResourceManager.GetString("L_UpdatePanelRows", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_UpdateSlopeHeader() As String
            Get
                Return ResourceManager.GetString("L_UpdateSlopeHeader", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_WindLoadLevel_Bottom() As String
            Get
                Return ResourceManager.GetString("L_WindLoadLevel_Bottom", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_WindLoadLevel_Top() As String
            Get
                Return ResourceManager.GetString("L_WindLoadLevel_Top", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property L_mm() As String
            Get
                Return ResourceManager.GetString("L_mm", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Label_MergeStatus() As String
            Get
                Return ResourceManager.GetString("Label_MergeStatus", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Label_MoveConnectionStatus() As String
            Get
                Return ResourceManager.GetString("Label_MoveConnectionStatus", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Label_None() As String
            Get
                Return ResourceManager.GetString("Label_None", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Label_Status() As String
            Get
                Return ResourceManager.GetString("Label_Status", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Library() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Library", resourceCulture), Byte())
            End Get
        End Property
        Friend ReadOnly Property Logger_UI() As String
            Get
                Return ResourceManager.GetString("Logger_UI", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_BtnSplit_CmdExportIFC2x3_Caption() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_BtnSplit_CmdExportIFC2x3_Caption", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_BtnSplit_CmdExportIFC4_Caption() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_BtnSplit_CmdExportIFC4_Caption", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_BtnSplit_CmdExportIFC4x3_Caption() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_BtnSplit_CmdExportIFC4x3_Caption", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_BtnUpdateTekla_NoConnectionToTeklaModel() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_BtnUpdateTekla_NoConnectionToTeklaModel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_CmdCloseSyleza_NoOpenProjectFound() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_CmdCloseSyleza_NoOpenProjectFound", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_CmdCloseSyleza_OpenProjectClosed() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_CmdCloseSyleza_OpenProjectClosed", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_CmdIFCViewer_EmptyOrInvalidModel() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_CmdIFCViewer_EmptyOrInvalidModel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_CmdRefreshSylezaNoConnected() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_CmdRefreshSylezaNoConnected", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MainRibbon_TeklaModelName_Unknown() As String
            Get
                Return ResourceManager.GetString("MainWindow_MainRibbon_TeklaModelName_Unknown", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MsgBoxTitleError() As String
            Get
                Return ResourceManager.GetString("MainWindow_MsgBoxTitleError", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_MsgBoxTitleIFCViewer() As String
            Get
                Return ResourceManager.GetString("MainWindow_MsgBoxTitleIFCViewer", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_WindowTitle() As String
            Get
                Return ResourceManager.GetString("MainWindow_WindowTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MainWindow_WindowTitleBase() As String
            Get
                Return ResourceManager.GetString("MainWindow_WindowTitleBase", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Main_Window_Title_Exception_Occurred() As String
            Get
                Return ResourceManager.GetString("Main_Window_Title_Exception_Occurred", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_IFCViewerCloseContext() As String
            Get
                Return ResourceManager.GetString("Message_IFCViewerCloseContext", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_LogCalculateDefaultMirilioArrangement() As String
            Get
                Return ResourceManager.GetString("Message_LogCalculateDefaultMirilioArrangement", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_LogCloseDiscardRestore() As String
            Get
                Return ResourceManager.GetString("Message_LogCloseDiscardRestore", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_MirilioInputsUnavailable() As String
            Get
                Return ResourceManager.GetString("Message_MirilioInputsUnavailable", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_OwnerWindowUnavailable() As String
            Get
                Return ResourceManager.GetString("Message_OwnerWindowUnavailable", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_ProgressTitleApplying() As String
            Get
                Return ResourceManager.GetString("Message_ProgressTitleApplying", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_ProgressTitleRecalculatingVistayArrangement() As String
            Get
                Return ResourceManager.GetString("Message_ProgressTitleRecalculatingVistayArrangement", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_ProgressTitleRestoringInputs() As String
            Get
                Return ResourceManager.GetString("Message_ProgressTitleRestoringInputs", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Message_SelectedMembersScopePlural() As String
            Get
                Return ResourceManager.GetString("Message_SelectedMembersScopePlural", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MsgBoxText010() As String
            Get
                Return ResourceManager.GetString("MsgBoxText010", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MsgBoxText052() As String
            Get
                Return ResourceManager.GetString("MsgBoxText052", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property MsgBoxText172() As String
            Get
                Return ResourceManager.GetString("MsgBoxText172", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property NoInputFilePath() As String
            Get
                Return ResourceManager.GetString("NoInputFilePath", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property PromptDetail_RecalculateVistaayArrangement() As String
            Get
                Return ResourceManager.GetString("PromptDetail_RecalculateVistaayArrangement", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property ReadDesignOutput_FileNameSuffix_BelneRexDesignOutputXLSM() As String
            Get
                Return ResourceManager.GetString("ReadDesignOutput_FileNameSuffix_BelneRexDesignOutputXLSM", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property ReadDesignOutput_InvalidOutputFile() As String
            Get
                Return ResourceManager.GetString("ReadDesignOutput_InvalidOutputFile", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property ReadDesignOutput_UpdatedDesignOutputFileDoesNotExist() As String
            Get
                Return ResourceManager.GetString("ReadDesignOutput_UpdatedDesignOutputFileDoesNotExist", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property ReadOutput_ProgressTitle() As String
            Get
                Return ResourceManager.GetString("ReadOutput_ProgressTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_ContinueWithWarnings() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_ContinueWithWarnings", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileIsEmpty() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileIsEmpty", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileIsOpen() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileIsOpen", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileIsOpenPostFix() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileIsOpenPostFix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileNoTExistsPostfix() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileNoTExistsPostfix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileNotExists() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileNotExists", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_InputFileNotExistsTitle() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_InputFileNotExistsTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_OutputFileIsOpen() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_OutputFileIsOpen", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_SaveChanges() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_SaveChanges", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_Start() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_Start", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_WarningsTitle() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_WarningsTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnRun_XLSFormatNotSupported() As String
            Get
                Return ResourceManager.GetString("RibBtnRun_XLSFormatNotSupported", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave32() As String
            Get
                Return ResourceManager.GetString("RibBtnSave32", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_AllFiles_Filter() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_AllFiles_Filter", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveIllegal() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveIllegal", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveImport() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveImport", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveLockedFile() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveLockedFile", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveLockedFilePostfix() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveLockedFilePostfix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveNoImport() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveNoImport", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_CantSaveSaveAnotherRunning() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_CantSaveSaveAnotherRunning", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_ExcelCantSave() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_ExcelCantSave", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_OptiTower_Input() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_OptiTower_Input", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_SavingDataFromD() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_SavingDataFromD", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_SavingDataFromParam() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_SavingDataFromParam", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_SelectSourceDB() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_SelectSourceDB", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_SelectopData() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_SelectopData", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property RibBtnSave_Started() As String
            Get
                Return ResourceManager.GetString("RibBtnSave_Started", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_Log_Msg13() As String
            Get
                Return ResourceManager.GetString("STR_AI_Log_Msg13", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_Log_Msg14() As String
            Get
                Return ResourceManager.GetString("STR_AI_Log_Msg14", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_Panel_Error() As String
            Get
                Return ResourceManager.GetString("STR_AI_Panel_Error", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_SylezaAPI_File() As String
            Get
                Return ResourceManager.GetString("STR_AI_SylezaAPI_File", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_SylezaAPI_Path() As String
            Get
                Return ResourceManager.GetString("STR_AI_SylezaAPI_Path", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AI_Syleza_RunPathInvalid() As String
            Get
                Return ResourceManager.GetString("STR_AI_Syleza_RunPathInvalid", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_AutoConnectSyleza() As String
            Get
                Return ResourceManager.GetString("STR_AutoConnectSyleza", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_ConsoleLogs_BetweenSeparator3() As String
            Get
                Return ResourceManager.GetString("STR_ConsoleLogs_BetweenSeparator3", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_Console_DISTOptions1() As String
            Get
                Return ResourceManager.GetString("STR_Console_DISTOptions1", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_Ribbon_CaliConduct() As String
            Get
                Return ResourceManager.GetString("STR_Ribbon_CaliConduct", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_Ribbon_ConductorCli() As String
            Get
                Return ResourceManager.GetString("STR_Ribbon_ConductorCli", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_Ribbon_SylezaGeom() As String
            Get
                Return ResourceManager.GetString("STR_Ribbon_SylezaGeom", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_ScreenNotes_Note1() As String
            Get
                Return ResourceManager.GetString("STR_ScreenNotes_Note1", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_SylezaLiveSync_StaleTower_MsgBox_Param() As String
            Get
                Return ResourceManager.GetString("STR_SylezaLiveSync_StaleTower_MsgBox_Param", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_SylezaLiveSync_TowerActivation_MsgBox2_Param() As String
            Get
                Return ResourceManager.GetString("STR_SylezaLiveSync_TowerActivation_MsgBox2_Param", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_Validator_MakeChoice_3() As String
            Get
                Return ResourceManager.GetString("STR_Validator_MakeChoice_3", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox1() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox1", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox2() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox2", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox3() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox3", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox4() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox4", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox5() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox5", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property STR_VersionUpdate_MsgBox_Caption() As String
            Get
                Return ResourceManager.GetString("STR_VersionUpdate_MsgBox_Caption", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str004() As String
            Get
                Return ResourceManager.GetString("Str004", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str006() As String
            Get
                Return ResourceManager.GetString("Str006", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str008() As String
            Get
                Return ResourceManager.GetString("Str008", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str29() As String
            Get
                Return ResourceManager.GetString("Str29", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str36() As String
            Get
                Return ResourceManager.GetString("Str36", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str37() As String
            Get
                Return ResourceManager.GetString("Str37", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str38() As String
            Get
                Return ResourceManager.GetString("Str38", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str39() As String
            Get
                Return ResourceManager.GetString("Str39", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str4() As String
            Get
                Return ResourceManager.GetString("Str4", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str40() As String
            Get
                Return ResourceManager.GetString("Str40", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str73() As String
            Get
                Return ResourceManager.GetString("Str73", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Str74() As String
            Get
                Return ResourceManager.GetString("Str74", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property StrCopyCrossArms() As String
            Get
                Return ResourceManager.GetString("StrCopyCrossArms", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property StrCopyError() As String
            Get
                Return ResourceManager.GetString("StrCopyError", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property StrErrorTitle() As String
            Get
                Return ResourceManager.GetString("StrErrorTitle", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property StrLogSource() As String
            Get
                Return ResourceManager.GetString("StrLogSource", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property SymbolComma() As String
            Get
                Return ResourceManager.GetString("SymbolComma", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property TCBWhite() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("TCBWhite", resourceCulture), System.Drawing.Icon)
            End Get
        End Property
        Friend ReadOnly Property TS_CName_1() As String
            Get
                Return ResourceManager.GetString("TS_CName_1", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property TS_CName_2() As String
            Get
                Return ResourceManager.GetString("TS_CName_2", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property TS_CName_3() As String
            Get
                Return ResourceManager.GetString("TS_CName_3", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property TS_CName_4() As String
            Get
                Return ResourceManager.GetString("TS_CName_4", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property TaskUnsuccessfulManualFix() As String
            Get
                Return ResourceManager.GetString("TaskUnsuccessfulManualFix", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property Tekla_Beam() As String
            Get
                Return ResourceManager.GetString("Tekla_Beam", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Logger_ErrorLog() As String
            Get
                Return ResourceManager.GetString("UI_Logger_ErrorLog", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_MsgTitle_Fatal_Error() As String
            Get
                Return ResourceManager.GetString("UI_MsgTitle_Fatal_Error", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Msg_CreatingTeklaModel() As String
            Get
                Return ResourceManager.GetString("UI_Msg_CreatingTeklaModel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Msg_CreatingTeklaModel2() As String
            Get
                Return ResourceManager.GetString("UI_Msg_CreatingTeklaModel2", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Msg_RebuildingTeklaModel() As String
            Get
                Return ResourceManager.GetString("UI_Msg_RebuildingTeklaModel", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Msg_UpdateModelResult() As String
            Get
                Return ResourceManager.GetString("UI_Msg_UpdateModelResult", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Msg_not_update_Model() As String
            Get
                Return ResourceManager.GetString("UI_Msg_not_update_Model", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property UI_Str_Arm_Tip_Length_Automatically_Calculate() As String
            Get
                Return ResourceManager.GetString("UI_Str_Arm_Tip_Length_Automatically_Calculate", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property WinFileExplorer() As String
            Get
                Return ResourceManager.GetString("WinFileExplorer", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property XmlFile() As String
            Get
                Return ResourceManager.GetString("XmlFile", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property lBV4189A3B() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lCV23F9750() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lCV58116E7() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lDV4FF2B08() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lMV14773A6() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lMV484873E() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lNV618FE0B() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lOV19DF7ED() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lOV3CA838F() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lPV79ECDF8() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lRV5CCC30C() As String
            Get
                Return String.Empty
            End Get
        End Property
        Friend ReadOnly Property lVV25A2197() As String
            Get
                Return String.Empty
            End Get
        End Property
    End Module
    ''' <summary>The Directories strings of Resources.resx (keys Directories_*).</summary>
    Friend Module Directories
        Friend ReadOnly Property GADrawings() As String
            Get
                Return Resources.ResourceManager.GetString("Directories_GADrawings", Resources.Culture)
            End Get
        End Property
    End Module
    ''' <summary>The SylezaMessages strings of Resources.resx (keys SylezaMessages_*).</summary>
    Friend Module SylezaMessages
        Friend ReadOnly Property SylezaRefreshConnection_ClosePreviousProject() As String
            Get
                Return Resources.ResourceManager.GetString("SylezaMessages_SylezaRefreshConnection_ClosePreviousProject", Resources.Culture)
            End Get
        End Property
        Friend ReadOnly Property SylezaUpdateConnection_ClosePreviousProjectManualClose() As String
            Get
                Return Resources.ResourceManager.GetString("SylezaMessages_SylezaUpdateConnection_ClosePreviousProjectManualClose", Resources.Culture)
            End Get
        End Property
        Friend ReadOnly Property SylezaUpdateConnection_OpenFailure() As String
            Get
                Return Resources.ResourceManager.GetString("SylezaMessages_SylezaUpdateConnection_OpenFailure", Resources.Culture)
            End Get
        End Property
        Friend ReadOnly Property SylezaUpdateConnection_Reconnect() As String
            Get
                Return Resources.ResourceManager.GetString("SylezaMessages_SylezaUpdateConnection_Reconnect", Resources.Culture)
            End Get
        End Property
        Friend ReadOnly Property ErrorLabel() As String
            Get
                Return Resources.ResourceManager.GetString("SylezaMessages_ErrorLabel", Resources.Culture)
            End Get
        End Property
    End Module
    ''' <summary>The additionalString strings of Resources.resx (keys additionalString_*).</summary>
    Friend Module additionalString
        Friend ReadOnly Property BodyNodePromptFormat() As String
            Get
                Return Resources.ResourceManager.GetString("additionalString_BodyNodePromptFormat", Resources.Culture)
            End Get
        End Property
        Friend ReadOnly Property directionStr() As String
            Get
                Return Resources.ResourceManager.GetString("additionalString_directionStr", Resources.Culture)
            End Get
        End Property
    End Module
End Namespace

Namespace ProgramFunctions.My.Resources
    ''' <summary>Hidden strings read under this older resource name: no text (see the README).</summary>
    Friend Module HiddenResources
        Friend ReadOnly Property awAnima() As String
            Get
                Return String.Empty
            End Get
        End Property
    End Module
End Namespace
