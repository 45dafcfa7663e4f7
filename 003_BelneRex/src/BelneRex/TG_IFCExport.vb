' Builds an IFC file from a list of tower members, writing each member as a column whose geometry
' is one extruded L-profile solid per segment. ExportMembers drives the process: it creates the
' model, adds a project, site, building and storey hierarchy, clears existing columns, then builds
' each member's profile, geometry, material and property sets, places it in the storey and saves.
' Entity classes are looked up at run time for the schema chosen in IFCSchema, so a single code
' path serves IFC2x3, IFC4 and IFC4x3. Dictionaries held by the instance reuse points, directions,
' profiles, styles and material links that have equal keys.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports MemberTopology
Imports AlreTor
Imports Serilog
Imports Xbim.Common
Imports Xbim.Common.Exceptions
Imports Xbim.Common.Step21
Imports Xbim.Ifc
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.PropertyResource
Imports Xbim.Ifc4.Interfaces
Imports Xbim.IO

Namespace BelneRex
Public Class TG_IFCExport
    ''' <summary>
    ''' Backing store for the model being written; ExportMembers sets it, every builder method reads
    ''' it, and it is set to Nothing after a successful save.
    ''' </summary>
    Dim _IFCModel As IfcStore
    Private Property IFCModel As IfcStore
        Get
            Return _IFCModel
        End Get
        Set(ByVal value As IfcStore)
            _IFCModel = value
        End Set
    End Property

    ''' <summary>
    ''' Points keyed by their coordinates joined with ";", so equal coordinates share one
    ''' IfcCartesianPoint entity.
    ''' </summary>
    Private ReadOnly _CommonPoints As New Dictionary(Of String, IIfcCartesianPoint)
    ''' <summary>
    ''' Styled items keyed by material name, filled by CreateIfcStyledItem so that each material
    ''' gets its colour entities only once.
    ''' </summary>
    Private _ToNVPSAPI As Dictionary(Of String, IIfcStyledItem) = New Dictionary(Of String, IIfcStyledItem)
    ''' <summary>
    ''' Directions keyed like the points ("x;y;z" from the raw, unnormalised components), so
    ''' (0,0,3000) and (0,0,1) are stored as different entries.
    ''' </summary>
    Private _CommonDirection As Dictionary(Of String, IIfcDirection) = New Dictionary(Of String, IIfcDirection)
    ''' <summary>
    ''' L profile definitions keyed by their six dimensions (see CreateLProfile), so members with
    ''' the same section share one profile entity.
    ''' </summary>
    Private _CommonLProfile As Dictionary(Of String, IIfcLShapeProfileDef) = New Dictionary(Of String, IIfcLShapeProfileDef)
    ''' <summary>
    ''' One material relationship per material name; each column that uses the material is added to
    ''' that relationship's RelatedObjects.
    ''' </summary>
    Private _CommonAssosMaterial As Dictionary(Of String, IIfcRelAssociatesMaterial) = New Dictionary(Of String, IIfcRelAssociatesMaterial)

    Private _Author As String
    ''' <summary>
    ''' Property accessor for Author
    ''' </summary>
    Public Property Author As String
        Get
            ' An empty or Nothing value falls back to the Windows user name, so the file header
            ' always gets an author.
            If String.IsNullOrEmpty(_Author) Then
                Return Environment.UserName
            Else
                Return _Author
            End If
        End Get
        Set(ByVal value As String)
            _Author = value
        End Set
    End Property

    Private _Organization As String
    ''' <summary>
    ''' Property accessor for Organization
    ''' </summary>
    Public Property Organization As String
        Get
            ' Falls back to the company name in the assembly info when no organization has been
            ' set.
            If String.IsNullOrEmpty(_Organization) Then
                Return My.Application.Info.CompanyName
            Else
                Return _Organization
            End If
        End Get
        Set(ByVal value As String)
            _Organization = value
        End Set
    End Property

    Private _AppVersion As String
    ''' <summary>
    ''' Property accessor for AppVersion
    ''' </summary>
    Public Property AppVersion As String
        Get
            Return _AppVersion
        End Get
        Set(ByVal value As String)
            _AppVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Must be Ifc2X3, Ifc4 or Ifc4x3 before an export. For any other value ResolveEntityType and
    ''' the point, direction and property factories return Nothing.
    ''' </summary>
    Private _IFCSchema As XbimSchemaVersion
    ''' <summary>
    ''' Property accessor for IFCSchema
    ''' </summary>
    Public Property IFCSchema As XbimSchemaVersion
        Get
            Return _IFCSchema
        End Get
        Set(ByVal value As XbimSchemaVersion)
            _IFCSchema = value
        End Set
    End Property

    ''' <summary>
    ''' A key=material, value=argb properties to be extracted from the MemColorList  file. Dictionary.
    ''' </summary>
    Private _MemColorList As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a material name to a "R,G,B" text with 0–255 parts. CreateIfcStyledItem reads it by
    ''' indexer, so any material it is asked for must be present as a key.
    ''' </summary>
    Public Property MemColorList As Dictionary(Of String, String)
        Get
            Return _MemColorList
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _MemColorList = value
        End Set
    End Property

#Region "IFCSTypes"
    ''' <summary>
    ''' Turns a short IFC class name into the runtime Type from the xbim assembly for the current
    ''' schema. It first tries "&lt;base&gt;.&lt;version&gt;.&lt;name&gt;" for each listed version,
    ''' then the exact "&lt;base&gt;.&lt;name&gt;", and then scans every non-interface type whose
    ''' namespace begins with "&lt;base&gt;." and whose name equals the given name or "Ifc" plus it.
    ''' Example: "Column" under Ifc4 is matched by the class IfcColumn, while
    ''' "IfcRelContainedInSpatialStructure" is matched on its own name. If several types match, the
    ''' first in the assembly's type order wins.
    ''' </summary>
    Function ResolveEntityType(_TypeName As String) As Type

        ' List of IFC versions to search (all releases starting with IFC4Add2)
        Dim versionsToSearch As New List(Of String) From {
            "Ifc4Add2",
            "Ifc4Add2Tc1",
            "Ifc4",
            "Ifc4Rc1",
            "Ifc4Rc2",
            "Ifc4Rc4",
            "Ifc4Rc5",
            "Ifc4Rc6",
            "Ifc4Rc7",
            "Ifc4Rc8",
            "Ifc4Rc9",
            "Ifc4Rc11",
            "Ifc4Final"
        }

        ' Determine IFC assembly and base namespace
        Dim ifcAssembly As Assembly
        Dim ifcNamespaceBase As String

        ' The assembly is found through a known class of each schema, so the search runs only
        ' inside the assembly for that schema.
        If IFCSchema = XbimSchemaVersion.Ifc2X3 Then
            ifcAssembly = GetType(Xbim.Ifc2x3.Kernel.IfcProject).Assembly
            ifcNamespaceBase = "Xbim.Ifc2x3"
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4 Then
            ifcAssembly = GetType(Xbim.Ifc4.Kernel.IfcProject).Assembly
            ifcNamespaceBase = "Xbim.Ifc4"
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4x3 Then
            ifcAssembly = GetType(Xbim.Ifc4x3.Kernel.IfcProject).Assembly
            ifcNamespaceBase = "Xbim.Ifc4x3"
        Else
            Return Nothing ' Unsupported schema version
        End If

        ' Loop through the list of versions to find the type
        For Each version As String In versionsToSearch
            ' Builds candidate names such as "Xbim.Ifc4.Ifc4Add2.Column". Assembly.GetType returns
            ' Nothing rather than throwing when no such type exists, so the loop moves on to the
            ' next version.
            Dim namespaceForVersion As String = $"{ifcNamespaceBase}.{version}.{_TypeName}" ' Construct fully qualified type name
            Dim ifcType As Type = ifcAssembly.GetType(namespaceForVersion) ' Try to find the type with the specific version namespace
            If ifcType IsNot Nothing Then
                Return ifcType ' Return the type if found
            End If
        Next

        ' Fallback to default behavior if no specific version matches
        ' The classes stand in the schema's sub-namespaces as Ifc<Name> (Xbim.Ifc4.ProductExtension.IfcColumn).
        Return If(ifcAssembly.GetType($"{ifcNamespaceBase}.{_TypeName}"), ifcAssembly.GetTypes().FirstOrDefault(Function(t) Not t.IsInterface AndAlso t.Namespace IsNot Nothing AndAlso t.Namespace.StartsWith(ifcNamespaceBase & ".", StringComparison.Ordinal) AndAlso (t.Name = _TypeName OrElse t.Name = "Ifc" & _TypeName)))

    End Function
#End Region

    ''' <summary>
    ''' Writes the given members to ifcPath, replacing any file there. Members with MergeContinuos
    ''' set are left out. Any failure is logged, shown to the user in a message box and then
    ''' rethrown to the caller.
    ''' </summary>
    Public Sub ExportMembers(ifcPath As String, _TowerIFCMembers As List(Of Pat_IFC_Member))
        Try
            ' A deferred LINQ query. Count() and each indexed access below walk the filtered
            ' sequence again, so the source list must not change while the export runs.
            Dim _MembersToExport = _TowerIFCMembers.Where(Function(x) x.MergeContinuos = False)

            AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Debug("_MembersToExport.Count  {0}")

            ' The model is built in an Esent database store and is written to ifcPath only at the
            ' end, by SaveAs.
            IFCModel = CreateModel(ifcPath)

            AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Debug("ExportMembers - CreateModel OK")

            ' Some schema version must be set first, because the hierarchy below is created
            ' through ResolveEntityType and needs it.
            If IFCModel Is Nothing Then Exit Sub
            'Get/create default project \ site \ building \ storey
            Dim _BuildingStorey = GetDefaultStoreyAndSite("Default Project")

            AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Debug("_BuildingStorey {0}", _MembersToExport.Count)

            'Clear existing members
            RemoveExistingMembers()

            ' For each member the order is: profile, geometry and material, property sets, then
            ' containment in the storey. The containment step needs the column that
            ' CreateMemSegment returns.
            For index As Integer = 0 To _MembersToExport.Count() - 1
                'Create segment
                Dim _LProfIFC As IIfcParameterizedProfileDef = Nothing
                ' Only an LShapedProfile gets a profile definition. For the DL, STL and QL profile
                ' classes _LProfIFC stays Nothing and is passed on as it is; any other profile
                ' type stops the whole export with an exception.
                If TypeOf (_MembersToExport(index).DesignGroupData.TGProfile.IFCProfile) Is AlreTor.LShapedProfile Then
                    _LProfIFC = CreateLProfile(CType(_MembersToExport(index).DesignGroupData.TGProfile.IFCProfile, LShapedProfile))
                ElseIf TypeOf (_MembersToExport(index).DesignGroupData.TGProfile.IFCProfile) Is AlreTor.DLShapedProfile Then

                ElseIf TypeOf (_MembersToExport(index).DesignGroupData.TGProfile.IFCProfile) Is AlreTor.STLShapedProfile Then

                ElseIf TypeOf (_MembersToExport(index).DesignGroupData.TGProfile.IFCProfile) Is AlreTor.QLShapedProfile Then

                Else
                    'The program only exports L profiles
                    AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Error("The program only exports L profiles")
                    Throw New Exception("The program only exports L profiles")
                End If

                ' CreateMemSegment commits its own transaction, so the column exists in the model
                ' before its properties are attached in a separate transaction.
                Dim _Column As IIfcColumn = CreateMemSegment(_MembersToExport(index), _LProfIFC)

                If _Column IsNot Nothing Then
                    'Add properties to segment
                    CreateMemCustomProperties(_MembersToExport(index), _Column)

                    Using txn = IFCModel.BeginTransaction($"Add to BuildingStorey")
                        ' The single storey containment relationship is found by its name, so the
                        ' first member creates it and every later member is added to the same
                        ' entity.
                        Dim _relAgg = (IFCModel.Instances.OfType(Of IIfcRelContainedInSpatialStructure)().Where(Function(x) x.Name = CType("Storey Container", Xbim.Ifc4.MeasureResource.IfcLabel))).FirstOrDefault()
                        ' Created with the storey returned by GetDefaultStoreyAndSite, which links
                        ' every exported column to level "L00".
                        If _relAgg Is Nothing Then
                            _relAgg = IFCModel.Instances.New(ResolveEntityType("IfcRelContainedInSpatialStructure"))
                            _relAgg.Name = "Storey Container"
                            _relAgg.RelatingStructure = _BuildingStorey
                            _relAgg.Description = "Aruplibrary"
                        End If
                        _relAgg.RelatedElements.Add(_Column)
                        txn.Commit()
                    End Using
                End If
            Next


            'Save as a file
            Try
                ' StorageType.Ifc writes the STEP text format to the same path that was recorded
                ' as the header file name.
                IFCModel.SaveAs(ifcPath, StorageType.Ifc)
                AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Debug("IFCModel.SaveAs {0}", ifcPath)

                ' Runs only when the save succeeds. After a failure the model reference stays set.
                IFCModel = Nothing
            Catch ex As Exception
                AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Error(ex, ex.Message)

                ' Only the message is carried into the new exception, which the outer handler then
                ' logs a second time.
                Throw New Exception(ex.Message)
            End Try


        Catch ex As Exception
            ' Catches failures from every step, including the rethrown save error, before the
            ' message box is shown and the exception is rethrown.
            AppGlobals.LoggerFor(NameOf(TG_IFCExport)).Error(ex, ex.Message)

            MessageBox.Show("TG_IFCExport.ExportMembers" & vbNewLine & ex.Message, My.Application.Info.AssemblyName, MessageBoxButton.OK, MessageBoxImage.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty store for the configured schema, with the application name and AppVersion
    ''' as editing credentials. It also fills the STEP header with the target path, Author and
    ''' Organization, whose getters supply fallbacks when these are empty.
    ''' </summary>
    Private Function CreateModel(fileName As String) As IfcStore

        Dim xbimEditor As IfcStore = IfcStore.Create(New XbimEditorCredentials _
      With {.ApplicationDevelopersName = "ark",
        .ApplicationFullName = My.Application.Info.AssemblyName,
        .ApplicationVersion = AppVersion},
         IFCSchema, XbimStoreType.EsentDatabase)

        xbimEditor.Header.FileName.Name = fileName
        xbimEditor.Header.FileName.AuthorName.Add(Author)
        xbimEditor.Header.FileName.Organization.Add(Organization)
        xbimEditor.Header.FileDescription.Description.Add("Created by BelneRex")
        xbimEditor.Header.FileDescription.Description.Add(Organization)
        Return xbimEditor
    End Function



    ''' <summary>
    ''' Builds the spatial tree project → site → building → storey in one transaction, linking each
    ''' level to the next with its own IfcRelAggregates, and returns the storey. The parameter is
    ''' used as the project name.
    ''' </summary>
    Private Function GetDefaultStoreyAndSite(fileName As String) As IIfcBuildingStorey
        Dim _IfcBuildingStorey As IIfcBuildingStorey
        Using txn = IFCModel.BeginTransaction($"Initialise transaction")
            ' Initialize with ProjectUnits.SIUnitsUK sets up the project's units.
            ' CreateIfcPropertyDoubleValue later reuses the first SI unit it finds in the model.
            Dim project As IIfcProject = IFCModel.Instances.New(ResolveEntityType("Project"))
            project.Initialize(ProjectUnits.SIUnitsUK)
            project.Name = fileName

            ' Only the site gets a placement, at the world origin with the Z axis up and X as
            ' reference. The building and storey get none here.
            Dim origin As IIfcAxis2Placement3D = IFCModel.Instances.New(ResolveEntityType("Axis2Placement3D"))
            origin.Location = CreateIfcCartesianPoint(0, 0, 0)
            origin.Axis = CreateIfcDirection(0, 0, 1)
            origin.RefDirection = CreateIfcDirection(1, 0, 0)

            Dim orphPlacement As IIfcLocalPlacement = IFCModel.Instances.New(ResolveEntityType("LocalPlacement"))
            orphPlacement.RelativePlacement = origin

            Dim site As IIfcSite = IFCModel.Instances.New(ResolveEntityType("Site"))
            site.Name = "Default Site"
            site.ObjectPlacement = orphPlacement

            Dim building As IIfcBuilding = IFCModel.Instances.New(ResolveEntityType("Building"))
            building.Name = "Tower"
            _IfcBuildingStorey = IFCModel.Instances.New(ResolveEntityType("BuildingStorey"))
            _IfcBuildingStorey.Name = "L00"

            ' The three aggregation relationships are named so they can be told apart. Only the
            ' storey container that ExportMembers creates is looked up by name.
            Dim relAggregates As IIfcRelAggregates = IFCModel.Instances.New(ResolveEntityType("RelAggregates"))
            relAggregates.Name = "Project Container"
            relAggregates.RelatingObject = project
            relAggregates.RelatedObjects.Add(site)

            Dim relAggregates1 As IIfcRelAggregates = IFCModel.Instances.New(ResolveEntityType("RelAggregates"))
            relAggregates1.Name = "Site Container"
            relAggregates1.RelatingObject = site
            relAggregates1.RelatedObjects.Add(building)

            Dim relAggregates2 As IIfcRelAggregates = IFCModel.Instances.New(ResolveEntityType("RelAggregates"))
            relAggregates2.Name = "Building Storey"
            relAggregates2.RelatingObject = building
            relAggregates2.RelatedObjects.Add(_IfcBuildingStorey)

            txn.Commit()
        End Using
        Return _IfcBuildingStorey
    End Function

    ''' <summary>
    ''' Deletes every IIfcColumn currently in the model, in one transaction, through the store's
    ''' Delete. The list is taken with ToList first so the instance collection is not changed while
    ''' it is being enumerated.
    ''' </summary>
    Public Sub RemoveExistingMembers()
        Using txn = IFCModel.BeginTransaction($"Remove existing members")
            Dim _ExistingMembers = IFCModel.Instances.OfType(Of IIfcColumn)().ToList()
            For Each existingMember In _ExistingMembers
                IFCModel.Delete(existingMember)
            Next

            txn.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Returns a shared IfcLShapeProfileDef for the given L section and creates it in its own
    ''' transaction on first use. Because ProfileName is not part of the key, a later profile with
    ''' equal dimensions reuses the first one's entity and name.
    ''' </summary>
    Private Function CreateLProfile(_Profile As LShapedProfile) As IIfcLShapeProfileDef

        ' Example key: WidthA 100, WidthB 75, Thickness 8, FilletRadius 0, EdgeRadius 0, LegSlope
        ' 0 gives "100;75;8;0;0;0". The numbers are formatted with the current culture.
        Dim _key As String = _Profile.WidthA.ToString & ";" & _Profile.WidthB.ToString & ";" & _Profile.Thickness & ";" & _Profile.FilletRadius & ";" & _Profile.EdgeRadius & ";" & _Profile.LegSlope
        Dim _LProfDef As IIfcLShapeProfileDef

        ' A profile found in the cache returns without opening a transaction.
        If (_CommonLProfile.ContainsKey(_key)) Then
            _LProfDef = _CommonLProfile(_key)
            Return _LProfDef
        End If

        Using Txn = IFCModel.BeginTransaction($"Create L profile")
            _LProfDef = IFCModel.Instances.New(ResolveEntityType("LShapeProfileDef"))
            _LProfDef.ProfileType = IfcProfileTypeEnum.AREA
            _LProfDef.ProfileName = _Profile.ProfileName
            _LProfDef.Width = _Profile.WidthA
            _LProfDef.Depth = _Profile.WidthB
            _LProfDef.Thickness = _Profile.Thickness
            ' Fillet radius, edge radius and leg slope are optional in the profile definition, so
            ' they are written only when positive and left unset when zero or negative.
            If _Profile.FilletRadius > 0 Then _LProfDef.FilletRadius = _Profile.FilletRadius
            If _Profile.EdgeRadius > 0 Then _LProfDef.EdgeRadius = _Profile.EdgeRadius
            If _Profile.LegSlope > 0 Then _LProfDef.LegSlope = _Profile.LegSlope
            'Is this the best way to define the origins? I think it might work better to use the Midpoint of web/flange
            Dim _Point As IIfcCartesianPoint = CreateIfcCartesianPoint(_Profile.WidthA / 2, _Profile.WidthB / 2, Nothing, False)
            ' The profile's 2D placement is put at the centre of the bounding box of the two legs,
            ' for example (50, 37.5) for 100 × 75 legs. The point is created with z = Nothing, so
            ' it is two-dimensional, and with cache False, so it is not shared.
            _LProfDef.Position = IFCModel.Instances.New(ResolveEntityType("Axis2Placement2D"))
            _LProfDef.Position.Location = _Point

            ' Added to the cache inside the transaction, so a failed commit would leave a cached
            ' entity that was never committed.
            _CommonLProfile.Add(_key, _LProfDef)

            Txn.Commit()
        End Using
        Return _LProfDef
    End Function

    ''' <summary>
    ''' Builds one column for a member, with one SweptSolid body representation per IFC segment and
    ''' the member's material attached, all inside a single transaction.
    ''' </summary>
    Private Function CreateMemSegment(_Member As Pat_IFC_Member, _LProfDef As IIfcParameterizedProfileDef) As IIfcColumn
        Dim _MemberSegment As IIfcColumn

        Using txn = IFCModel.BeginTransaction($"Create segment")
            _MemberSegment = IFCModel.Instances.New(ResolveEntityType("Column"))
            _MemberSegment.Name = _Member.Name
            ' Uses the first geometric representation context in the model for every shape. If the
            ' model has none, the representations get Nothing as their context.
            Dim _IFCRepContext = IFCModel.Instances.OfType(Of IIfcGeometricRepresentationContext)().FirstOrDefault()

            Dim _RepresentItems As New List(Of IIfcShapeRepresentation)

            ' Each segment's direction vector runs from its start point to its end point. Its
            ' length gives the extrusion depth and its direction gives the local Z axis in
            ' CreateIfcShape.
            For Each _Segment In _Member.IFCSegments

                'Create location points and axis based on segment angle.
                Dim _Dir As Vector3D = _Segment.EndP - _Segment.StartP
                _RepresentItems.Add(CreateIfcShape(_Segment, _Dir, _LProfDef, _IFCRepContext))
            Next

            ' One product shape holds all segment representations, so a member with three segments
            ' carries three Body representations. CreateIfcMaterial then runs inside this same
            ' transaction.
            Dim _ProductDefinitionShape As IIfcProductDefinitionShape = IFCModel.Instances.New(ResolveEntityType("ProductDefinitionShape"))
            _ProductDefinitionShape.Representations.AddRange(_RepresentItems)
            _MemberSegment.Representation = _ProductDefinitionShape

            'Add Material
            CreateIfcMaterial(_MemberSegment, _Member.Material)
            txn.Commit()
        End Using
        Return _MemberSegment
    End Function

    ''' <summary>
    ''' Extrudes the profile along the local Z axis (0,0,1) for the full segment length. The
    ''' placement maps local Z onto the segment direction and local X onto the orientation vector.
    ''' Example: StartP (0,0,0) and EndP (0,0,3000) give Axis (0,0,3000), depth 3000 and, with no
    ''' orientation set, RefDirection (1,0,0).
    ''' </summary>
    Private Function CreateIfcShape(_Segment As IFCMemberSegment, _Dir As Vector3D, _LProfDef As IIfcParameterizedProfileDef, _IFCRepContext As IIfcGeometricRepresentationContext) As IIfcShapeRepresentation
        Dim _OrVector As Vector3D
        ' An orientation vector whose squared length is under 1e-12 counts as unset and is
        ' replaced by the default from CreateOrientationVector.
        If _Segment.OrientationV.LengthSquared < 0.000000000001 Then
            _OrVector = CreateOrientationVector(_Dir)
        Else
            _OrVector = _Segment.OrientationV
        End If


        ' Must run inside an open transaction. CreateMemSegment is its only caller and provides
        ' one.
        Dim _Axis2 As IIfcAxis2Placement3D = IFCModel.Instances.New(ResolveEntityType("Axis2Placement3D"))
        _Axis2.Location = CreateIfcCartesianPoint(Convert.ToDouble(_Segment.StartP.x), Convert.ToDouble(_Segment.StartP.y), Convert.ToDouble(_Segment.StartP.z))
        _Axis2.RefDirection = CreateIfcDirection(_OrVector.X, _OrVector.Y, _OrVector.Z)
        ' The raw segment vector is passed in unnormalised, so every segment length gets its own
        ' cached direction entry.
        _Axis2.Axis = CreateIfcDirection(_Dir.X, _Dir.Y, _Dir.Z)

        Dim _Extrude As IIfcExtrudedAreaSolid = IFCModel.Instances.New(ResolveEntityType("ExtrudedAreaSolid"))
        ' Depth equals the distance between the segment's start and end points, so the solid ends
        ' exactly at EndP.
        _Extrude.Depth = _Dir.Length
        _Extrude.SweptArea = _LProfDef
        _Extrude.ExtrudedDirection = CreateIfcDirection(0, 0, 1)
        _Extrude.Position = _Axis2

        ' Every segment shape is marked as a SweptSolid Body representation in the shared context.
        Dim _ProjectSelection As IIfcShapeRepresentation = IFCModel.Instances.New(ResolveEntityType("ShapeRepresentation"))
        _ProjectSelection.ContextOfItems = _IFCRepContext
        _ProjectSelection.RepresentationType = "SweptSolid"
        _ProjectSelection.RepresentationIdentifier = "Body"

        _ProjectSelection.Items.Add(_Extrude)
        Return _ProjectSelection
    End Function

    ''' <summary>
    ''' Returns the styled item for a material and builds the colour, surface rendering, surface
    ''' style and presentation assignment chain only the first time the name is seen. It creates
    ''' entities, so the caller must have a transaction open.
    ''' </summary>
    Private Function CreateIfcStyledItem(materialName As String) As IIfcStyledItem
        Dim _ct As IIfcStyledItem

        ' Reuses the cached item, so all elements of one material share one style.
        If _ToNVPSAPI.ContainsKey(materialName) Then
            _ct = _ToNVPSAPI.Item(materialName)
        Else
            Dim cmaterialColour As IIfcColourRgb = IFCModel.Instances.New(ResolveEntityType("ColourRgb"))
            cmaterialColour.Name = $"{materialName}_Color"
            ' MemColorList holds "R,G,B" in 0–255. Each part is converted to a number and divided
            ' by 255, so "255,128,0" gives 1, about 0.502 and 0. A missing key or fewer than three
            ' parts throws.
            cmaterialColour.Red = Split(MemColorList(materialName), ",")(0) / 255 'Convert to Autodesk RGB deciml values (255/255) RGB
            cmaterialColour.Green = Split(MemColorList(materialName), ",")(1) / 255 'Convert to Autodesk RGB deciml values
            cmaterialColour.Blue = Split(MemColorList(materialName), ",")(2) / 255 'Convert to Autodesk RGB deciml values

            Dim _materialRendering As IIfcSurfaceStyleRendering = IFCModel.Instances.New(ResolveEntityType("SurfaceStyleRendering"))
            _materialRendering.ReflectanceMethod = IfcReflectanceMethodEnum.NOTDEFINED
            _materialRendering.SurfaceColour = cmaterialColour
            Dim _cmaterial As IIfcSurfaceStyle = IFCModel.Instances.New(ResolveEntityType("SurfaceStyle"))
            _cmaterial.Name = $"{materialName}_material"
            _cmaterial.Side = IfcSurfaceSide.BOTH
            _cmaterial.Styles.Add(_materialRendering)
            Dim cpresentationAs As IIfcPresentationStyleAssignment = IFCModel.Instances.New(ResolveEntityType("PresentationStyleAssignment"))
            cpresentationAs.Styles.Add(_cmaterial)

            _ct = IFCModel.Instances.New(ResolveEntityType("StyledItem"))
            _ct.Styles.Add(cpresentationAs)
            ' Cached only after the whole chain has been built, so a failure part way through
            ' leaves no entry.
            _ToNVPSAPI.Add(materialName, _ct)
        End If
        Return _ct
    End Function

    ''' <summary>
    ''' Links an element to an IfcMaterial of the given name. The first call for a name creates the
    ''' material and its relationship, and later calls only add the element to that relationship.
    ''' </summary>
    Private Sub CreateIfcMaterial(_MemberSegment As IIfcRoot, _Material As String)
        Dim _IfcRelAssociatesMaterial As IIfcRelAssociatesMaterial

        ' Keys are compared exactly, so names that differ only in case produce separate materials.
        If (_CommonAssosMaterial.ContainsKey(_Material)) Then
            _IfcRelAssociatesMaterial = _CommonAssosMaterial.Item(_Material)
        Else
            Dim _matRel As IIfcMaterial = IFCModel.Instances.New(ResolveEntityType("Material"))
            _matRel.Name = _Material

            _IfcRelAssociatesMaterial = IFCModel.Instances.New(ResolveEntityType("RelAssociatesMaterial"))
            _IfcRelAssociatesMaterial.RelatingMaterial = _matRel
            _IfcRelAssociatesMaterial.Name = $"{_Material}_RelAssociates"

            _CommonAssosMaterial.Add(_Material, _IfcRelAssociatesMaterial)
        End If
        ' Runs for cached and new relationships alike, so the element is added to RelatedObjects
        ' on every call.
        _IfcRelAssociatesMaterial.RelatedObjects.Add(_MemberSegment)

    End Sub

#Region "Get/Create CommonElements"

    ''' <summary>
    ''' Returns a point for the current schema. A z of Nothing gives a 2D point. x and y must have
    ''' values, because .Value is read on them. With cache True the point is shared through
    ''' _CommonPoints; with cache False a new entity is made but an existing cached match is still
    ''' returned.
    ''' </summary>
    Private Function CreateIfcCartesianPoint(x As Double?, y As Double?, z As Double?, Optional cache As Boolean = True) As IIfcCartesianPoint
        ' Nullable doubles with no value format as empty text, so (50, 37.5, Nothing) becomes
        ' "50;37.5;" and never collides with a 3D key.
        Dim key As String = $"{x};{y};{z}"
        Dim _CP As IIfcCartesianPoint = Nothing

        If (_CommonPoints.ContainsKey(key)) Then
            _CP = _CommonPoints.Item(key)
        Else
            ' Each schema needs its own concrete point class, because Instances.New(Of T) creates
            ' that exact class. For any other schema _CP stays Nothing.
            If IFCSchema = XbimSchemaVersion.Ifc2X3 Then
                _CP = IFCModel.Instances.New(Of IfcCartesianPoint)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            ElseIf IFCSchema = XbimSchemaVersion.Ifc4 Then
                _CP = IFCModel.Instances.New(Of Xbim.Ifc4.GeometryResource.IfcCartesianPoint)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            ElseIf IFCSchema = XbimSchemaVersion.Ifc4x3 Then
                _CP = IFCModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcCartesianPoint)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            End If

            ' A Nothing result for an unsupported schema would still be cached here under its key.
            If (cache = True) Then
                _CommonPoints.Add(key, _CP)
            End If
        End If
        Return _CP
    End Function

    ''' <summary>
    ''' Same scheme as CreateIfcCartesianPoint, but for directions and with the _CommonDirection
    ''' cache. The components are stored as given, without normalising.
    ''' </summary>
    Private Function CreateIfcDirection(x As Double?, y As Double?, z As Double?, Optional cache As Boolean = True) As IIfcDirection
        ' Example: (0,0,1) gives the key "0;0;1", so the site axis and every extrusion direction
        ' share one entity.
        Dim _key As String = $"{x};{y};{z}"
        Dim _CD As IIfcDirection = Nothing
        If (_CommonDirection.ContainsKey(_key)) Then
            _CD = _CommonDirection.Item(_key)
        Else
            If IFCSchema = XbimSchemaVersion.Ifc2X3 Then
                _CD = IFCModel.Instances.New(Of IfcDirection)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            ElseIf IFCSchema = XbimSchemaVersion.Ifc4 Then
                _CD = IFCModel.Instances.New(Of Xbim.Ifc4.GeometryResource.IfcDirection)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            ElseIf IFCSchema = XbimSchemaVersion.Ifc4x3 Then
                _CD = IFCModel.Instances.New(Of Xbim.Ifc4x3.GeometryResource.IfcDirection)(
                Sub(p)
                    If z.HasValue Then
                        p.SetXYZ(x.Value, y.Value, z.Value)
                    Else
                        p.SetXY(x.Value, y.Value)
                    End If
                End Sub)
            End If

            If (cache = True) Then
                _CommonDirection.Add(_key, _CD)
            End If
        End If

        Return _CD
    End Function

    ''' <summary>
    ''' Picks a reference direction that is never parallel to the member. A member lying along X
    ''' gets the Y axis, and any other member gets the X axis.
    ''' </summary>
    Private Shared Function CreateOrientationVector(memberVector As Vector3D) As Vector3D
        'Setting orientation vector based on segment dir
        'memberVector member length vector 
        'orientation orientation vector 
        Dim orientation As Vector3D
        ' The tolerance of 0.00002 is absolute. Direction (5000, 0.00001, 0) counts as along X and
        ' gives (0,1,0), while (0, 0, 3000) gives (1,0,0).
        If Pat_Math.EqualApprox(memberVector.Y, 0, 0.00002D) AndAlso Pat_Math.EqualApprox(memberVector.Z, 0, 0.00002D) Then
            orientation = New Vector3D(0, 1, 0)
        Else
            orientation = New Vector3D(1, 0, 0)
        End If
        Return orientation
    End Function

#End Region

#Region "Member properties"
    ''' <summary>
    ''' Attaches two property sets to every column, location and member data, plus an L-profile
    ''' dimensions set when the member's profile is an LShapedProfile. Each set is linked through
    ''' its own IfcRelDefinesByProperties, and everything is done in one transaction.
    ''' </summary>
    Private Sub CreateMemCustomProperties(_member As Pat_IFC_Member, _IfcColumn As IIfcColumn)
        'Add properties to IfcMemberSegment
        Using Txn = IFCModel.BeginTransaction($"Create properties")

            ' The coordinates are stored as length measures, so they carry the millimetre SI unit
            ' that CreateIfcPropertyDoubleValue sets up.
            Dim _StartX As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("StartX", Convert.ToDouble(_member.StartX))
            Dim _StartY As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("StartY", Convert.ToDouble(_member.StartY))
            Dim _StartZ As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("StartZ", Convert.ToDouble(_member.StartZ))
            Dim _EndX As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("EndX", Convert.ToDouble(_member.EndX))
            Dim _EndY As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("EndY", Convert.ToDouble(_member.EndY))
            Dim _EndZ As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("EndZ", Convert.ToDouble(_member.EndZ))
            ' A fixed property: every member gets "Direction-Y" with the value "YPos", whatever
            ' its geometry.
            Dim _MemDir As IIfcPropertySingleValue = CreateIfcPropertyStringValue("Direction-Y", "YPos")
            Dim _Material As IIfcPropertySingleValue = CreateIfcPropertyStringValue("Material", _member.Material)

            Dim _PSet_Pat_Location As IIfcPropertySet = IFCModel.Instances.New(ResolveEntityType("PropertySet"))
            _PSet_Pat_Location.Name = "PSet_Pat_Location"
            _PSet_Pat_Location.Description = "PSet in regards to start and end Location of LShape profile members"
            _PSet_Pat_Location.HasProperties.Add(_StartX)
            _PSet_Pat_Location.HasProperties.Add(_StartY)
            _PSet_Pat_Location.HasProperties.Add(_StartZ)
            _PSet_Pat_Location.HasProperties.Add(_EndX)
            _PSet_Pat_Location.HasProperties.Add(_EndY)
            _PSet_Pat_Location.HasProperties.Add(_EndZ)
            _PSet_Pat_Location.HasProperties.Add(_MemDir)
            _PSet_Pat_Location.HasProperties.Add(_Material)

            'rel with Lprofile
            Dim _PSet_Pat_LocationRel As IIfcRelDefinesByProperties = IFCModel.Instances.New(ResolveEntityType("RelDefinesByProperties"))
            ' The relationship links this one column to this property set, so each column gets its
            ' own copy of every set.
            _PSet_Pat_LocationRel.Name = "PSet_Pat_Location_RelDefinesByProperties"
            _PSet_Pat_LocationRel.Description = "Relationship between PSet (PSet_Pat_Location) and the Element"
            _PSet_Pat_LocationRel.RelatedObjects.Add(_IfcColumn)
            _PSet_Pat_LocationRel.RelatingPropertyDefinition = _PSet_Pat_Location

            ' Packs four facts into one label, separated by ";": flange direction, member
            ' direction, "Reversed" or "Regular", and "IsHorizontalFlangeDown" or "Regular".
            Dim _PSet_Pat_Orientation As IIfcPropertySingleValue = CreateIfcPropertyStringValue("FlangeDirection", $"{_member.FlangeDirection};{_member.MemDirection};{If(_member.IsReverseFlange, "Reversed", "Regular")};{If(_member.IsHorizontalFlangeDown, "IsHorizontalFlangeDown", "Regular")}")
            Dim _OrientationVectorX As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("OrientationVectorX", _member.OrientationV.X)
            Dim _OrientationVectorY As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("OrientationVectorY", _member.OrientationV.Y)
            Dim _OrientationVectorZ As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("OrientationVectorZ", _member.OrientationV.Z)
            Dim _Rotate As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("Rotate", Convert.ToDouble(_member.MViewXAng))
            Dim _MemberNum As IIfcPropertySingleValue = CreateIfcPropertyStringValue("MemberNum", _member.MemberNum)
            Dim _PanelID As IIfcPropertySingleValue = CreateIfcPropertyStringValue("PanelID", _member.PanelID)

            Dim _PSet_Pat_Member As IIfcPropertySet = IFCModel.Instances.New(ResolveEntityType("PropertySet"))
            _PSet_Pat_Member.Name = "PSet_Pat_Member"
            _PSet_Pat_Member.Description = "PSet in regards to start and end Orientation of LShape profile regularity and reversal"
            _PSet_Pat_Member.HasProperties.Add(_PSet_Pat_Orientation)
            _PSet_Pat_Member.HasProperties.Add(_OrientationVectorX)
            _PSet_Pat_Member.HasProperties.Add(_OrientationVectorY)
            _PSet_Pat_Member.HasProperties.Add(_OrientationVectorZ)
            _PSet_Pat_Member.HasProperties.Add(_Rotate)
            _PSet_Pat_Member.HasProperties.Add(_MemberNum)
            _PSet_Pat_Member.HasProperties.Add(_PanelID)

            'rel with Lprofile
            Dim _PSet_Pat_MemberRel As IIfcRelDefinesByProperties = IFCModel.Instances.New(ResolveEntityType("RelDefinesByProperties"))
            _PSet_Pat_MemberRel.Name = "PSet_Pat_Member_RelDefinesByProperties"
            _PSet_Pat_MemberRel.Description = "Relationship between PSet (PSet_Pat_Member) and the Element"
            _PSet_Pat_MemberRel.RelatedObjects.Add(_IfcColumn)
            _PSet_Pat_MemberRel.RelatingPropertyDefinition = _PSet_Pat_Member

            'Add LProfile properties only to L profiles
            Dim lp As LShapedProfile = TryCast(_member.DesignGroupData.TGProfile.IFCProfile, LShapedProfile)
            ' TryCast returns Nothing for DL, STL, QL and any other profile type, so only single L
            ' sections get the dimensions set.
            If lp IsNot Nothing Then
                Dim _leg1 As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("Leg1", lp.WidthA)
                Dim _leg2 As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("Leg2", lp.WidthB)
                Dim _thickness As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("Thickness", lp.Thickness)
                Dim _fradius As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("FilletRadius", lp.FilletRadius)
                Dim _eradius As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("EdgeRadius", lp.EdgeRadius)
                Dim _lslope As IIfcPropertySingleValue = CreateIfcPropertyDoubleValue("LegSlope", lp.LegSlope)
                Dim _pname As IIfcPropertySingleValue = Nothing
                ' ProfileName is optional, so the set has six properties without a name and seven
                ' with one.
                If lp.ProfileName IsNot Nothing Then _pname = CreateIfcPropertyStringValue("ProfileName", lp.ProfileName)

                Dim _PSet_LShapedProfileDef As IIfcPropertySet = IFCModel.Instances.New(ResolveEntityType("PropertySet"))
                _PSet_LShapedProfileDef.Name = "PSet_LShapedProfile"
                _PSet_LShapedProfileDef.Description = "PSet in regards to LShapeProfile definition"
                _PSet_LShapedProfileDef.HasProperties.Add(_leg1)
                _PSet_LShapedProfileDef.HasProperties.Add(_leg2)
                _PSet_LShapedProfileDef.HasProperties.Add(_thickness)
                _PSet_LShapedProfileDef.HasProperties.Add(_fradius)
                _PSet_LShapedProfileDef.HasProperties.Add(_eradius)
                _PSet_LShapedProfileDef.HasProperties.Add(_lslope)
                If _pname IsNot Nothing Then _PSet_LShapedProfileDef.HasProperties.Add(_pname)

                'rel with Lprofile
                Dim _PSet_LSetRel As IIfcRelDefinesByProperties = IFCModel.Instances.New(ResolveEntityType("RelDefinesByProperties"))
                _PSet_LSetRel.Name = "PSet_LShapedProfile_RelDefinesByProperties"
                _PSet_LSetRel.Description = "Relationship between PSet (PSet_LShapedProfile) and the Element"
                _PSet_LSetRel.RelatedObjects.Add(_IfcColumn)
                _PSet_LSetRel.RelatingPropertyDefinition = _PSet_LShapedProfileDef

            End If

            Txn.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Wraps a number as a length measure in the property class of the current schema and returns
    ''' Nothing for any other schema. It creates entities, so it runs inside the caller's
    ''' transaction.
    ''' </summary>
    Private Function CreateIfcPropertyDoubleValue(propName As String, propValue As Double) As IIfcPropertySingleValue
        Dim _ps As IIfcPropertySingleValue 'Note: Modified and can work in all exports (2x3, IFC4, 4.3)

        ' Takes the first SI unit in the model, or creates one, and then sets it to millimetre
        ' length. An existing unit found here, such as one from the project's units, is changed in
        ' place.
        Dim _dimensionalExpoent As IIfcSIUnit = IFCModel.Instances.OfType(Of IIfcSIUnit)().FirstOrDefault()
        If _dimensionalExpoent Is Nothing Then _dimensionalExpoent = IFCModel.Instances.New(ResolveEntityType("SIUnit"))
        _dimensionalExpoent.UnitType = IfcUnitEnum.LENGTHUNIT
        _dimensionalExpoent.Prefix = IfcSIPrefix.MILLI
        _dimensionalExpoent.Name = IfcSIUnitName.METRE

        ' The concrete class is picked per schema because Instances.New(Of T) needs the exact type
        ' for each schema.
        If IFCSchema = XbimSchemaVersion.Ifc2X3 Then
            Dim _Value As IfcPropertySingleValue = IFCModel.Instances.New(Of IfcPropertySingleValue)()
            _Value.Name = propName
            _Value.Description = propName
            _Value.NominalValue = New IfcLengthMeasure(propValue)
            _Value.Unit = _dimensionalExpoent
            _ps = _Value
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4 Then
            Dim _Value As Xbim.Ifc4.PropertyResource.IfcPropertySingleValue = IFCModel.Instances.New(Of Xbim.Ifc4.PropertyResource.IfcPropertySingleValue)()
            _Value.Name = propName
            _Value.Description = propName
            _Value.NominalValue = New Xbim.Ifc4.MeasureResource.IfcLengthMeasure(propValue)
            _Value.Unit = _dimensionalExpoent
            _ps = _Value
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4x3 Then
            Dim _Value As Xbim.Ifc4x3.PropertyResource.IfcPropertySingleValue = IFCModel.Instances.New(Of Xbim.Ifc4x3.PropertyResource.IfcPropertySingleValue)()
            ' In the IFC4x3 branch only Name is set, not Description.
            _Value.Name = propName
            _Value.NominalValue = New Xbim.Ifc4x3.MeasureResource.IfcLengthMeasure(propValue)
            _Value.Unit = _dimensionalExpoent
            _ps = _Value
        Else
            _ps = Nothing
        End If
        Return _ps
    End Function

    ''' <summary>
    ''' Like CreateIfcPropertyDoubleValue, but stores the text as an IfcLabel with no unit. It
    ''' returns Nothing for an unsupported schema.
    ''' </summary>
    Private Function CreateIfcPropertyStringValue(propName As String, propValue As String) As IIfcPropertySingleValue
        Dim _ps As IIfcPropertySingleValue

        ' The branches mirror the numeric version: Name and Description are set for 2x3 and IFC4,
        ' and only Name for IFC4x3.
        If IFCSchema = XbimSchemaVersion.Ifc2X3 Then
            Dim _DscLabel As IfcPropertySingleValue = IFCModel.Instances.New(Of IfcPropertySingleValue)()
            _DscLabel.Name = propName
            _DscLabel.Description = propName
            _DscLabel.NominalValue = New IfcLabel(propValue)
            _ps = _DscLabel
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4 Then
            Dim _DscLabel As Xbim.Ifc4.PropertyResource.IfcPropertySingleValue = IFCModel.Instances.New(Of Xbim.Ifc4.PropertyResource.IfcPropertySingleValue)()
            _DscLabel.Name = propName
            _DscLabel.Description = propName
            _DscLabel.NominalValue = New Xbim.Ifc4.MeasureResource.IfcLabel(propValue)
            _ps = _DscLabel
        ElseIf IFCSchema = XbimSchemaVersion.Ifc4x3 Then
            Dim _DscLabel As Xbim.Ifc4x3.PropertyResource.IfcPropertySingleValue = IFCModel.Instances.New(Of Xbim.Ifc4x3.PropertyResource.IfcPropertySingleValue)()
            _DscLabel.Name = propName
            _DscLabel.NominalValue = New Xbim.Ifc4x3.MeasureResource.IfcLabel(propValue)
            _ps = _DscLabel
        Else
            _ps = Nothing
        End If
        Return _ps
    End Function
#End Region


End Class
End Namespace
