' Holds the shared state and data records used while building the tower output files.
' GlobalProperties keeps process-wide lists, the common-diaphragm status and output paths.
' SetCommonTowName must run before SetPLSPaths, because SetPLSPaths derives CommonTowPath and
' every sibling path from CommonTowName. FamilyManagerPLS ties one tower combination to a panel
' and four leg corners, each an ExtensionData with its own node and member lists.
' ExtensionData.IsEqual detects a matching extension, and EqualAssign then adopts that extension's
' geometry and lists while recording the width offsets.
Imports System.IO
Imports ExternalApp.PLSCreator
Imports Hashing

Partial Public Class CreatePLS

End Class

#Region "Common Class for other classes"

''' <summary>
''' Store all important variable / properties throughtout the program
''' </summary>
Public NotInheritable Class GlobalProperties
    ''' <summary>
    ''' If the common diaphragm is added then set "In Process" and when it get extended One Excel filewise, set it to "Done"
    ''' To check that the common diaphragm want to add extended in all the Excel files.
    ''' </summary>
    Enum AddStatus
        ''' <summary>
        ''' Numbering starts at 1, so an AddStatus left at its default of 0 matches no named member;
        ''' the field below is therefore initialised to NotAdded explicitly.
        ''' </summary>
        NotAdded = 1
        InProcess = 2
        Done = 3
    End Enum

    ''' <summary>
    ''' These Shared lists are created once, when the class is first used, and every caller in the
    ''' process sees the same instances.
    ''' </summary>
    Public Shared G_FamilyManagerList As New List(Of FamilyManagerPLS)
    Public Shared G_PrimaryNodesList As New List(Of PrimaryNodes)
    Public Shared G_FixedSupportNodesFm As New List(Of String)
    Public Shared G_SecondaryNodesList As New List(Of SecondaryNodes)
    Public Shared G_AngleMembersList As New List(Of AngleMembers)
    Public Shared G_CommonDiaphragmStatus As AddStatus = AddStatus.NotAdded
    Public Shared AngLine As String
    Public Shared SteelLine1 As String
    Public Shared SteelLine2 As String
    Public Shared BltLine As String
    Public Shared LcgPath As String
    Public Shared LcaPath As String
    Public Shared AngPath As String
    Public Shared SmpPath As String
    Public Shared BltPath As String
    Public Shared CabPath As String
    Public Shared EqpPath As String
    Public Shared CanPath As String
    Public Shared InlPath As String
    Public Shared PostProcPath As String
    ''' <summary>
    ''' Starts at 0 and is only a counter holder here; nothing in this class updates it.
    ''' </summary>
    Public Shared MaxSection As Integer = 0
    Public Shared AllAngleGroupNames As New List(Of String)
    Public Shared FirstCombExtnHeight As Decimal
    Public Shared FirstCombTowName As String
    ''' <summary>
    ''' CommonTowName and CommonTowPath start from constants, but SetCommonTowName and SetPLSPaths
    ''' overwrite them with paths built from the run's files.
    ''' </summary>
    Public Shared CommonTowName As String = modPLSConstants.CommonTowName
    Public Shared CommonTowPath As String = modPLSConstants.CommonTowPath
    Public Shared RedundantCheckMethod As String = modPLSConstants.RedundantCheckMethod
    Public Shared RedundantConnectedForce As String = modPLSConstants.RedundantConnectedForce

    ''' <summary>
    ''' Puts the result in the Dir_User folder beside the output file, named after the second piece
    ''' (index 1) of the input file name without extension, split on Dir_Underscore, plus
    ''' LegsFile_Extn. If the name lacks that separator, index 1 throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Sub SetCommonTowName(ByVal BelneRexOutputFilePath As String, ByVal BelneRexInputFilePath As String)
        CommonTowName = Path.Combine(Path.GetDirectoryName(BelneRexOutputFilePath), modPLSConstants.Dir_User, Path.GetFileNameWithoutExtension(BelneRexInputFilePath).Split(New String() {modPLSConstants.Dir_Underscore}, StringSplitOptions.None)(1) + modPLSConstants.LegsFile_Extn)
    End Sub

    ''' <summary>
    ''' Call SetCommonTowName first; otherwise CommonTowPath below is derived from the constant
    ''' default name. Directory.CreateDirectory does nothing when the folder already exists, so
    ''' repeated calls are harmless.
    ''' </summary>
    Public Shared Sub SetPLSPaths(ByVal BelneRexOutputFilePath As String, ByVal BelneRexInputFilePath As String)
        Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(BelneRexOutputFilePath), modPLSConstants.Dir_User))
        Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(BelneRexOutputFilePath), modPLSConstants.Dir_Revit))

        ' Unlike the other paths, the Lcg file goes into the Dir_Revit folder, but it reuses the
        ' same index-1 piece of the input name.
        LcgPath = Path.Combine(Path.GetDirectoryName(BelneRexOutputFilePath), modPLSConstants.Dir_Revit, Path.GetFileNameWithoutExtension(BelneRexInputFilePath).Split(New String() {modPLSConstants.Dir_Underscore}, StringSplitOptions.None)(1) + modPLSConstants.LcgFile_Extn)
        ' Strips only the extension, so each path below is that stem plus its own extension, e.g.
        ' "D\U\N.e" becomes "D\U\N" and then "D\U\N" + LcaFile_Extn.
        CommonTowPath = Path.Combine(Path.GetDirectoryName(CommonTowName), Path.GetFileNameWithoutExtension(CommonTowName))
        LcaPath = CommonTowPath + modPLSConstants.LcaFile_Extn
        AngPath = CommonTowPath + modPLSConstants.AngFile_Extn
        PostProcPath = CommonTowPath + modPLSConstants.PostProcFile_Extn
        SmpPath = CommonTowPath + modPLSConstants.SmpFile_Extn
        BltPath = CommonTowPath + modPLSConstants.BltFile_Extn
        CabPath = CommonTowPath + modPLSConstants.CabFile_Extn
        InlPath = CommonTowPath + modPLSConstants.InlFile_Extn
        EqpPath = CommonTowPath + modPLSConstants.EqpFile_Extn
        CanPath = CommonTowPath + modPLSConstants.CanFile_Extn
    End Sub
End Class

''' <summary>
''' Describes one tower combination. Panel and the four leg corners stay Nothing until a caller
''' assigns them, and HasLegPanel stays False until then.
''' </summary>
Public Class FamilyManagerPLS
    Public TowerCombId As Integer
    Public Description As String
    Public ExtensionHeight As Decimal
    ''' <summary>
    ''' Each instance gets its own empty list, separate from GlobalProperties.G_FixedSupportNodesFm.
    ''' </summary>
    Public FixedSupportNodesFm As List(Of String)

    Public Panel As ExtensionData

    Public HasLegPanel As Boolean
    Public LegCorner1 As ExtensionData
    Public LegCorner2 As ExtensionData
    Public LegCorner3 As ExtensionData
    Public LegCorner4 As ExtensionData

    Public Sub New(_TowerCombId As Integer, _Description As String, _ExtensionHeight As Decimal)
        TowerCombId = _TowerCombId
        Description = _Description
        ExtensionHeight = _ExtensionHeight
        HasLegPanel = False
        FixedSupportNodesFm = New List(Of String)
    End Sub

End Class

''' <summary>
''' Describes one extension's bounding geometry together with the nodes and angle members that
''' belong to it.
''' </summary>
Public Class ExtensionData
    Public ExtnName As String
    Public DiffX As Double
    Public DiffY As Double
    Public StartX, StartY, StartZ, EndX, EndY, EndZ As Double
    Public UniqueNodesList As List(Of PrimaryNodes)
    Public PrimaryNodesList As List(Of PrimaryNodes)
    Public SecondaryNodesList As List(Of SecondaryNodes)
    Public FixedSupportNodesFM As List(Of String)
    Public AngleMembersList As List(Of AngleMembers)
    ''' <summary>
    ''' X and Y inputs are halved while Z is kept, e.g. _StartX = 10 gives StartX = 5. DiffX and
    ''' DiffY stay 0 unless EqualAssign later sets them.
    ''' </summary>
    Public Sub New(_ExtnName As String, _StartX As Double, _StartY As Double, _StartZ As Double, _EndX As Double, _EndY As Double, _EndZ As Double)
        ExtnName = _ExtnName
        DiffX = 0 : DiffY = 0
        StartX = _StartX / 2
        StartY = _StartY / 2
        StartZ = _StartZ
        EndX = _EndX / 2
        EndY = _EndY / 2
        EndZ = _EndZ
        UniqueNodesList = New List(Of PrimaryNodes)
        PrimaryNodesList = New List(Of PrimaryNodes)
        SecondaryNodesList = New List(Of SecondaryNodes)
        FixedSupportNodesFM = New List(Of String)
        AngleMembersList = New List(Of AngleMembers)
    End Sub

    ''' <summary>
    ''' Check two extension data is equal or not
    ''' </summary>
    ''' <param name="TmpData">Extension data of which we need to match with other extension data.</param>
    ''' <returns>Return boolean true or false based on extension is equal or not.</returns>
    Public Function IsEqual(TmpData As ExtensionData) As Boolean
        ' Coordinates are converted to Decimal for EqualApprox, so a Double beyond Decimal's range
        ' would raise OverflowException here.
        If CreatePLS.EqualApprox(CDec(StartX), CDec(TmpData.StartX)) AndAlso CreatePLS.EqualApprox(CDec(StartY), CDec(TmpData.StartY)) AndAlso CreatePLS.EqualApprox(CDec(StartZ), CDec(TmpData.StartZ)) Then
            If CreatePLS.EqualApprox(CDec(EndX), CDec(TmpData.EndX)) AndAlso CreatePLS.EqualApprox(CDec(EndY), CDec(TmpData.EndY)) AndAlso CreatePLS.EqualApprox(CDec(EndZ), CDec(TmpData.EndZ)) Then
                ' The height span is compared as well, using the same tolerance as the individual
                ' Z checks.
                If CreatePLS.EqualApprox(CDec(StartZ - EndZ), CDec(TmpData.StartZ - TmpData.EndZ)) Then
                    ' Members are matched by MemLabel position by position, so the same labels in
                    ' a different order give False. Two empty lists count as equal.
                    If AngleMembersList.Count = TmpData.AngleMembersList.Count Then
                        For angIndex As Integer = 0 To AngleMembersList.Count - 1
                            If AngleMembersList(angIndex).MemLabel <> TmpData.AngleMembersList(angIndex).MemLabel Then
                                Return False
                            End If
                        Next
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' If extension data is equal then equal assign.
    ''' </summary>
    ''' <param name="TmpData">Existing extension data. That data we have to match with other datum.</param>
    ''' <remarks>In thie function, assign existing extension data to new extension data.</remarks>
    Public Sub EqualAssign(TmpData As ExtensionData)
        ' Intended for use after IsEqual has matched TmpData. The steps below must stay in this
        ' order, because the filter and the offsets read this instance's own coordinates before
        ' they are overwritten.
        ExtnName = TmpData.ExtnName
        ' The result is TmpData's unique nodes followed by this extension's own nodes that lie at
        ' its current StartZ level. Any other own nodes are dropped.
        UniqueNodesList = (TmpData.UniqueNodesList.ToList).Concat((UniqueNodesList.Where(Function(a) CreatePLS.EqualApprox(a.Z, CDec(StartZ)))).ToList).ToList
        ' This is a signed difference of magnitudes, positive when this extension is narrower. For
        ' example, StartX 4 against 5 gives +1, while 6 against 5 gives -1. DiffY follows the same
        ' rule.
        DiffX = If(Math.Abs(StartX) < Math.Abs(TmpData.StartX), 1, -1) * (Math.Abs(Math.Abs(StartX) - Math.Abs(TmpData.StartX)))
        DiffY = If(Math.Abs(StartY) < Math.Abs(TmpData.StartY), 1, -1) * (Math.Abs(Math.Abs(StartY) - Math.Abs(TmpData.StartY)))
        ' Overwritten only after DiffX and DiffY are computed; moving these lines earlier would
        ' make both offsets 0.
        StartX = TmpData.StartX
        StartY = TmpData.StartY
        StartZ = TmpData.StartZ
        EndX = TmpData.EndX
        EndY = TmpData.EndY
        EndZ = TmpData.EndZ
        ' List assignment copies the reference, so this extension and TmpData now share the same
        ' node and member lists, and an edit through either one shows in both.
        PrimaryNodesList = TmpData.PrimaryNodesList
        SecondaryNodesList = TmpData.SecondaryNodesList
        AngleMembersList = TmpData.AngleMembersList
    End Sub
End Class

''' <summary>
''' A joint with Decimal coordinates; Ratio and Distance are kept as the text passed in.
''' </summary>
Public Class PrimaryNodes
    Public JointLabel As String
    Public Symmetry As String
    Public X, Y, Z As Decimal
    Public DispString As String
    Public Ratio As String
    Public Distance As String
    Public IsCommonDiaNode As Boolean = False
    Public WasSecondary As Boolean
    Private _IsDispFree As String
    ''' <summary>
    ''' Write-only; its purpose is to keep DispString in step with the flag. "N" selects
    ''' PLSFileText2, and any other value, including Nothing, selects PLSFileText1.
    ''' </summary>
    Public WriteOnly Property IsDispFree As String
        Set(value As String)
            _IsDispFree = value
            DispString = If(_IsDispFree = "N", PLSFileText2, PLSFileText1)
        End Set
    End Property
    Public Sub New(_Label As String, _Symm As String, _X As Decimal, _Y As Decimal, _Z As Decimal, _DispFree As String, _ratio As String, _Distance As String, Optional _WasSecondary As Boolean = False)
        JointLabel = _Label
        Symmetry = _Symm
        X = _X
        Y = _Y
        Z = _Z
        ' Assigned through the property rather than the field so that DispString is set during
        ' construction.
        IsDispFree = _DispFree
        Ratio = _ratio
        Distance = _Distance
        WasSecondary = _WasSecondary
    End Sub
End Class

''' <summary>
''' Unlike PrimaryNodes, the numeric inputs are stored as text produced by
''' CellConverter.NumeralFormat, so later code reads preformatted strings.
''' </summary>
Public Class SecondaryNodes
    Public JointLabel As String
    Public Symmetry As String
    Public StartName As String
    Public EndName As String
    Public Ratio As String
    Public Distance As String
    Public X, Y, Z As String
    Public DispString As String
    Private _IsDispFree As String
    Public WriteOnly Property IsDispFree As String
        Set(value As String)
            _IsDispFree = value
            ' Same rule as PrimaryNodes: "N" gives PLSFileText2, and anything else gives
            ' PLSFileText1.
            DispString = If(_IsDispFree = "N", PLSFileText2, PLSFileText1)
        End Set
    End Property
    Public Sub New(_Label As String, _Symm As String, _Start As String, _End As String, _X As Decimal, _Y As Decimal, _Z As Decimal, _ratio As Decimal, _Distance As Decimal, _DispFree As String)
        JointLabel = _Label
        Symmetry = _Symm
        StartName = _Start
        EndName = _End
        X = CellConverter.NumeralFormat(_X)
        Y = CellConverter.NumeralFormat(_Y)
        Z = CellConverter.NumeralFormat(_Z)
        Ratio = CellConverter.NumeralFormat(_ratio)
        Distance = CellConverter.NumeralFormat(_Distance)
        IsDispFree = _DispFree
    End Sub

End Class

''' <summary>
''' Every member field is text, so values are written out as stored and are not checked or converted
''' here.
''' </summary>
Public Class AngleMembers
    Public MemLabel As String
    Public GroupLabel As String
    Public Section As String
    Public Symmetry As String
    Public StartName As String
    Public EndName As String
    Public EccCode As String
    Public RestCode As String
    Public RLX As String
    Public RLY As String
    Public RLZ As String
    Public BoltType As String
    Public BoltCount As String
    Public HoleCount As String
    Public ShearPlanes As String
    Public ConnectLeg As String
    Public ShortEdge As String
    Public LongEdge As String
    Public EndDist As String
    Public BoltSpacing As String
    Public ShearPathLength As String
    Public TensionpathLength As String
    Public RestCoef As String

    ''' <summary>
    ''' Leaves every field except MemLabel as Nothing; call SetDefaultValues to fill the
    ''' connection-detail fields.
    ''' </summary>
    Public Sub New(_MemLabel As String)
        MemLabel = _MemLabel
    End Sub

    ''' <summary>
    ''' Sets only the seven edge, distance, spacing, path-length and coefficient fields to a
    ''' formatted zero. The section, bolt, symmetry and end-name fields remain unchanged.
    ''' </summary>
    Public Sub SetDefaultValues()
        ShortEdge = CellConverter.NumeralFormat(0)
        LongEdge = CellConverter.NumeralFormat(0)
        EndDist = CellConverter.NumeralFormat(0)
        BoltSpacing = CellConverter.NumeralFormat(0)
        ShearPathLength = CellConverter.NumeralFormat(0)
        TensionpathLength = CellConverter.NumeralFormat(0)
        RestCoef = CellConverter.NumeralFormat(0)
    End Sub

    ''' <summary>
    ''' Stores all twenty-three values exactly as given, with no formatting or defaults applied.
    ''' </summary>
    Public Sub New(_MemLabel As String, _GroupLabel As String, _Section As String, _Symmetry As String, _StartName As String, _EndName As String, _EccCode As String, _RestCode As String, _RLX As String, _RLY As String, _RLZ As String,
                   _BoltType As String, _BoltCount As String, _HoleCount As String, _ShearPlanes As String, _ConnectLeg As String, _ShortEdge As String, _LongEdge As String, _EndDist As String, _BoltSpacing As String, _ShearPathLength As String, _TensionpathLength As String, _RestCoef As String)
        MemLabel = _MemLabel
        GroupLabel = _GroupLabel
        Section = _Section
        Symmetry = _Symmetry
        StartName = _StartName
        EndName = _EndName
        EccCode = _EccCode
        RestCode = _RestCode
        RLX = _RLX
        RLY = _RLY
        RLZ = _RLZ
        BoltType = _BoltType
        BoltCount = _BoltCount
        HoleCount = _HoleCount
        ShearPlanes = _ShearPlanes
        ConnectLeg = _ConnectLeg
        ShortEdge = _ShortEdge
        LongEdge = _LongEdge
        EndDist = _EndDist
        BoltSpacing = _BoltSpacing
        ShearPathLength = _ShearPathLength
        TensionpathLength = _TensionpathLength
        RestCoef = _RestCoef
    End Sub

End Class
#End Region
