' Turns the tower model in _slopes into up to two text files beside OutputFilePath: a member
' listing when ExportOptions.FoldStress is set and a split script when ExportOptions.FoldSplit is
' set. The listing gives each sub-member of every panel, and of each attached IP, arm and IP_Arm
' part, a class line and a coordinate line. The split script draws members as x–z lines near x = 0
' and as y–z lines shifted by MaxHalfBaseWidthX + MaxHalfBaseWidthY, adds clearance copies at
' -50000, and passes secondary members to WritePanelInternalMembers under a running IPView number.
' The width fields, ExportOptions.OverLappingPanel, Viewsdict entries and member flags are changed
' in place.
Option Strict Off
Option Explicit On

Imports System.IO
Imports AlreTor
Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

    ''' <summary>
    ''' Takes no parameters; everything it reads comes from fields such as _slopes, SlopeCount,
    ''' IsClearance, TowerType and ExportOptions. The listing pass and the split pass are
    ''' independent, so either flag can be set alone. With neither flag set, the method still
    ''' deletes both stale files, rescales the width fields and clears _armLayouts. The split pass
    ''' offsets its layouts by the rescaled MaxHalfBaseWidthX and MaxHalfBaseWidthY, so the
    ''' rescaling has to stay ahead of it.
    ''' </summary>
    Private Sub GenerateReportFiles()
        ' Shared loop counters. In the listing pass j walks slopes, k panels and i sub-members. In
        ' the split pass j walks slopes and i panels, and k is reused one loop after another for
        ' members, views and the members of each attached part. Because of this, each k loop has
        ' to finish before the next one starts.
        Dim i, j, k As Integer
        ' Running number handed to WritePanelInternalMembers and raised by one after each call, so
        ' successive calls get 1, 2, 3 and so on. ExportOptions.OverLappingPanel is compared with
        ' it before each call and raised by one when it is lower.
        Dim IPView As Integer = 1
        ' Keyed by PanelID. Only the presence of a key is ever tested; the stored value is never
        ' read here. A panel is added once its secondary members, or a set drawn together with a
        ' neighbour, have been written. Later members, arms or panels then skip drawing that set
        ' again.
        Dim dictSecondaryMemberAdded As New Dictionary(Of String, String)
        ' Both output files go into the directory of OutputFilePath and share its file name
        ' without extension; they differ only in the suffixes appended below.
        Dim OutputFileDirectory As String = IO.Path.GetDirectoryName(OutputFilePath)

        ' Scratch coordinates reused by every block: the j suffix marks a start point, k an end
        ' point and b a base or extra node. Some blocks shift these values in place, and each
        ' block assigns the ones it uses before reading them, so no value is meant to carry over
        ' from one block into the next.
        Dim xj, yj, zj, xk, yk, zk, xb, yb, zb As Decimal
        ' MultFactor of the current member. In the split pass, 2 draws a member together with its
        ' mirror at negated x. For panel members 1 or 3 draws it once, and for IP and arm members
        ' only 1 does.
        Dim dbl_mult As Decimal
        Dim SectionName As String
        Dim MemberFileName As String = System.IO.Path.GetFileNameWithoutExtension(OutputFilePath)
        ' The listing path and, on the next line, the split path: each is the output base name
        ' plus a suffix taken from the string table.
        Dim MemberFilePath As String = System.IO.Path.Combine(OutputFileDirectory, MemberFileName + StringTable.GetCachedString749())
        Dim MemberFileSplitPath As String = System.IO.Path.Combine(OutputFileDirectory, MemberFileName + StringTable.GetCachedString750())

        ' Both writers stay Nothing until their flag opens them, and each is closed in its own
        ' Finally block.
        Dim sr As LineWriter = Nothing
        Dim srSplit As LineWriter = Nothing
        ' When an output is switched off, any file an earlier run left at its path is deleted, so
        ' an old listing or split file is not taken for output of the current model.
        If Not ExportOptions.FoldStress AndAlso IO.File.Exists(MemberFilePath) Then
            IO.File.Delete(MemberFilePath)
        End If

        If Not ExportOptions.FoldSplit AndAlso IO.File.Exists(MemberFileSplitPath) Then
            IO.File.Delete(MemberFileSplitPath)
        End If
        ' Scales each half-base width by 1.5 and then by 1000, rounded to six decimals: 2.4
        ' becomes 1.5 × 2.4 × 1000 = 3600. The split pass uses these values as horizontal offsets
        ' between the x–z and y–z layouts. The fields are overwritten, so any code that reads them
        ' after this call sees the scaled values.
        MaxHalfBaseWidthX = Math.Round((1.5 * CDbl(MaxHalfBaseWidthX)) * 1000, 6)
        MaxHalfBaseWidthY = Math.Round((1.5 * CDbl(MaxHalfBaseWidthY)) * 1000, 6)
        ' _scaleFactor gets only the ×1000 scaling, without the 1.5 factor; 0.25 becomes 250.
        _scaleFactor = Math.Round(_scaleFactor * 1000, 6)
        ' Starting text of the material definition line. The loop below appends one piece per key
        ' of ExportOptions.dictMatSec, in the dictionary's key order.
        Dim StrMatDef As String = StringTable.GetCachedString751()
        Dim vList As List(Of ClearanceResult)
        Dim templateFolder As String
        Dim blnCharAdded As Boolean
        ' Each key contributes GetCachedString752 as a prefix, then the key with every
        ' GetCachedString753 replaced by GetText0, then GetCachedString754 as a suffix.
        For Each itmKey As String In ExportOptions.dictMatSec.Keys
            StrMatDef &= StringTable.GetCachedString752() & itmKey.Replace(StringTable.GetCachedString753(), StringTable.GetText0()) & StringTable.GetCachedString754()
        Next
        ' Listing pass. The Try/Finally closes the writer even if reading the model throws
        ' part-way through.
        If ExportOptions.FoldStress Then
            sr = New LineWriter(MemberFilePath)
            Try
            ' Opening line from GetCachedString755; the split file starts with the same line.
            sr.WriteLine(StringTable.GetCachedString755())

            ' Remove(Length - 1) drops the last character of the assembled text. With at least one
            ' key, that is the last character of the final GetCachedString754 suffix; with no
            ' keys, it is the last character of the starting text. The split file writes this text
            ' untrimmed.
            sr.WriteLine(StrMatDef.Remove(StrMatDef.Length - 1) & StringTable.GetCachedString756())

            ' CBProp adds one line per material key, built from the dictionary value for that key
            ' and the key cleaned as in the definition line.
            If ExportOptions.CBProp Then
                For Each itmKey As String In ExportOptions.dictMatSec.Keys
                    sr.WriteLine(String.Format(StringTable.GetCachedString757(), ExportOptions.dictMatSec(itmKey), StringTable.GetCachedString752() + itmKey.Replace(StringTable.GetCachedString753(), StringTable.GetText0()), StringTable.GetCachedString756()))
                Next
            End If
            ' Visits slopes in list order, then their panels, then each panel's AllSubMembers, so
            ' the listing is grouped by panel. Each sub-member gives a class line followed by a
            ' coordinate line.
            For j = 0 To _slopes.Count - 1
                For k = 0 To _slopes(j).panels.Count - 1
                    For i = 0 To _slopes(j).panels(k).AllSubMembers.Count - 1
                        ' MClass is cleaned by replacing GetCachedString753 with GetText0 and
                        ' wrapped in the same prefix and suffix as the material keys, so class
                        ' names match the text written in the definition line.
                        sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                        dbl_mult = _slopes(j).panels(k).AllSubMembers(i).MultFactor

                        ' Both ends are scaled by 1000 and rounded to six decimals; a start x of
                        ' 1.2345678 becomes 1234.5678. All six values go onto one line, start
                        ' point first.
                        xj = Math.Round((_slopes(j).panels(k).AllSubMembers(i).StartNode.x * 1000), 6)
                        yj = Math.Round((_slopes(j).panels(k).AllSubMembers(i).StartNode.y * 1000), 6)
                        zj = Math.Round((_slopes(j).panels(k).AllSubMembers(i).StartNode.z * 1000), 6)
                        xk = Math.Round((_slopes(j).panels(k).AllSubMembers(i).EndNode.x * 1000), 6)
                        yk = Math.Round((_slopes(j).panels(k).AllSubMembers(i).EndNode.y * 1000), 6)
                        zk = Math.Round((_slopes(j).panels(k).AllSubMembers(i).EndNode.z * 1000), 6)
                        sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                    Next

                    ' IP parts are optional objects and are tested for Nothing. The four cross
                    ' arms further down are guarded by their With…CrossArm flags instead, so an
                    ' arm object is read only when its flag is True.
                    If _slopes(j).panels(k).LeftIP IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).LeftIP.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).LeftIP.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).LeftIP.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).LeftIP.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If

                    ' The right IP is listed whenever it exists, even when it matches the left
                    ' one. The split pass can skip it in that case.
                    If _slopes(j).panels(k).RightIP IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).RightIP.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).RightIP.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).RightIP.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).RightIP.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If

                    ' Arms are listed in the order left, right, back, front, each only when its
                    ' flag is set.
                    If _slopes(j).panels(k).WithLeftCrossArm = True Then
                        For i = 0 To _slopes(j).panels(k).LeftArm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).LeftArm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).LeftArm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).LeftArm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If

                    If _slopes(j).panels(k).WithRightCrossArm = True Then
                        For i = 0 To _slopes(j).panels(k).RightArm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).RightArm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).RightArm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).RightArm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    If _slopes(j).panels(k).WithBackCrossArm = True Then
                        For i = 0 To _slopes(j).panels(k).BackArm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).BackArm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).BackArm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).BackArm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    If _slopes(j).panels(k).WithFrontCrossArm = True Then
                        For i = 0 To _slopes(j).panels(k).FrontArm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).FrontArm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).FrontArm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).FrontArm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    ' The four IP_Arm parts follow. Each is tested for Nothing on its own,
                    ' regardless of the arm flags.
                    If _slopes(j).panels(k).LeftIP_Arm IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).LeftIP_Arm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).LeftIP_Arm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    If _slopes(j).panels(k).RightIP_Arm IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).RightIP_Arm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).RightIP_Arm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    If _slopes(j).panels(k).BackIP_Arm IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).BackIP_Arm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).BackIP_Arm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                    If _slopes(j).panels(k).FrontIP_Arm IsNot Nothing Then
                        For i = 0 To _slopes(j).panels(k).FrontIP_Arm.AllSubMembers.Count - 1
                            sr.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & _slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                            dbl_mult = _slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).MultFactor

                            xj = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).StartNode.x * 1000), 6)
                            yj = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).StartNode.y * 1000), 6)
                            zj = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).StartNode.z * 1000), 6)
                            xk = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).EndNode.x * 1000), 6)
                            yk = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).EndNode.y * 1000), 6)
                            zk = Math.Round((_slopes(j).panels(k).FrontIP_Arm.AllSubMembers(i).EndNode.z * 1000), 6)
                            sr.WriteLine(String.Format(StringTable.GetCachedString759(), xj, yj, zj, xk, yk, zk))
                        Next
                    End If
                Next
            Next

            ' Two closing lines end the listing; GetCachedString761 also ends the split file.
            sr.WriteLine(StringTable.GetCachedString760())

            sr.WriteLine(StringTable.GetCachedString761())

            Finally
            ' Runs whether the walk above finished normally or threw.
            sr.Close()
            End Try
        End If

        ' Defaults for the split pass: an empty result list, a cleared _armLayouts and no template
        ' folder, so nothing from a previous call carries over.
        vList = New List(Of ClearanceResult)
        _armLayouts.Clear()
        templateFolder = Nothing
        ' Second copies of secondary members are produced only for clearance runs whose TowerType
        ' equals GetText266, ignoring case. Each such call is then repeated with a -50000 offset
        ' and True as the last argument.
        blnCharAdded = IsClearance AndAlso String.Equals(TowerType, StringTable.GetText266(), StringComparison.OrdinalIgnoreCase)
        If (ExportOptions.FoldSplit) Then

            ' Builds the clearance results with 50000, the same distance by which clearance copies
            ' of lines are shifted further down.
            vList = BuildClearanceResults(50000D)

            ' The template folder is looked up and its files checked only when results exist.
            ' WriteDrawing at the end also runs only for a non-empty list, so templateFolder stays
            ' Nothing exactly when it is not needed.
            If vList.Count > 0 Then
                templateFolder = DrawingWriter.GetTemplateFolder()
                DrawingWriter.VerifyRequiredFiles(templateFolder)
            End If

            If ExportOptions.FoldSplit Then
                ' The writer is opened only after the clearance results and template checks, so an
                ' exception from those leaves no split file open.
                srSplit = New LineWriter(MemberFileSplitPath)
                Try
                srSplit.WriteLine(StringTable.GetCachedString755())
                ' Unlike the listing, the material text goes out untrimmed, followed by
                ' GetCachedString762.
                srSplit.WriteLine(StrMatDef + StringTable.GetCachedString762())

                If ExportOptions.CBProp Then
                    For Each itmKey As String In ExportOptions.dictMatSec.Keys
                        srSplit.WriteLine(String.Format(StringTable.GetCachedString757(), ExportOptions.dictMatSec(itmKey), StringTable.GetCachedString752() + itmKey.Replace(StringTable.GetCachedString753(), StringTable.GetText0()), StringTable.GetCachedString756()))
                    Next
                End If

                ' Clearance runs add two header lines ahead of the three that every split file
                ' gets.
                If IsClearance Then
                    srSplit.WriteLine(StringTable.GetCachedString763())
                    srSplit.WriteLine(StringTable.GetCachedString764())
                End If
                ' Three header lines written for every split file.
                srSplit.WriteLine(StringTable.GetCachedString765())
                srSplit.WriteLine(StringTable.GetCachedString766())
                srSplit.WriteLine(StringTable.GetCachedString767())

                ' dblXmm is the running base height of the current slope or slope group, and
                ' dblSlopeXmm its height, both scaled by 1000. When blnExportSlopeName is False,
                ' the slope record is written for this slope. When it is True, the slope continues
                ' the previous named group and no record is written.
                Dim dblXmm, dblSlopeXmm As Decimal
                Dim blnExportSlopeName As Boolean
                ' Becomes 1 once the base records are written; only the second of the two
                ' conditions below tests it, and it is never reset.
                Dim AddFirstPanelAfterBaseLuffing As Integer
                ' The previous panel visited, including across slope boundaries. It starts as a
                ' placeholder built with GetText173, the same way every empty neighbour slot in
                ' this method is built.
                Dim MirrorPanel As Panel

                ' Start values: base height 0, base flag clear, no previous panel yet.
                dblXmm = 0D
                AddFirstPanelAfterBaseLuffing = 0
                MirrorPanel = New Panel(0, StringTable.GetText173())
                ' Slopes before SlopeCount form the first group; any slopes from SlopeCount onward
                ' form a second group with its own height bookkeeping.
                For j = 0 To _slopes.Count - 1
                    ' By default dblSlopeXmm is this slope's own height; second-group slopes
                    ' replace it below.
                    dblSlopeXmm = Math.Round(_slopes(j).SlopeHt * 1000, 6)
                    ' In the first group, dblXmm ends up as the sum of the earlier slope heights:
                    ' with heights 3, 4 and 5 the bases are 0, 3000 and 7000. Every first-group
                    ' slope gets its record.
                    If j < SlopeCount Then
                        If j <> 0 Then
                            dblXmm = dblXmm + Math.Round(_slopes(j - 1).SlopeHt * 1000, 6)
                        End If
                        blnExportSlopeName = False
                    Else
                        ' The first slope of the second group restarts the base height at 0.
                        If j = SlopeCount Then
                            dblXmm = 0D
                        End If

                        ' In the second group, consecutive slopes that share a slopeName count as
                        ' one. Only the first slope of a run writes a record, and its height is
                        ' the sum over the whole run. With names A, A, B and heights 2, 3, 4, the
                        ' first A gets 5000, the second A gets 0 and B gets 4000.
                        dblSlopeXmm = 0D
                        ' For the first slope of the second group this compares with the last
                        ' slope of the first group.
                        If _slopes(j).slopeName <> _slopes(j - 1).slopeName Then
                            blnExportSlopeName = False

                            ' Adds heights from this slope onward and stops after a slope whose
                            ' successor has a different name, or at the end of the list.
                            For jj As Integer = j To _slopes.Count - 1

                                dblSlopeXmm = dblSlopeXmm + Math.Round(_slopes(jj).SlopeHt * 1000, 6)
                                If jj <> _slopes.Count - 1 Then
                                    If _slopes(jj).slopeName <> _slopes(jj + 1).slopeName Then Exit For
                                End If
                            Next
                        Else
                            ' A slope that continues the previous name keeps dblSlopeXmm at 0, so
                            ' it adds nothing to the base below.
                            blnExportSlopeName = True
                        End If
                    End If
                    Dim dblCentrexNode1, dblCentrexNode2, dblCentreyNode1, dblCentreyNode2 As Decimal
                    If blnExportSlopeName = False Then
                        ' The second group takes widths from its first panel and pairs BaseWidthX
                        ' with the top height dblXmm + dblSlopeXmm, and TopWidthX with the base
                        ' height dblXmm. The first group takes the slope's widths and pairs each
                        ' one the other way round.
                        If j >= SlopeCount Then
                            ' Half widths are scaled like the coordinates: widths of 3 and 2 give
                            ' 1500 and 1000.
                            dblCentrexNode1 = Math.Round((_slopes(j).panels.Item(0).BaseWidthX / 2) * 1000, 6)
                            dblCentrexNode2 = dblXmm + dblSlopeXmm
                            dblCentreyNode1 = Math.Round((_slopes(j).panels.Item(0).TopWidthX / 2) * 1000, 6)
                            dblCentreyNode2 = dblXmm
                        Else
                            dblCentrexNode1 = Math.Round(((_slopes(j).BaseWidthX) / 2) * 1000, 6)
                            dblCentrexNode2 = dblXmm
                            dblCentreyNode1 = Math.Round(((_slopes(j).TopWidthX) / 2) * 1000, 6)
                            dblCentreyNode2 = dblXmm + dblSlopeXmm
                        End If

                        ' Writes the slope record at horizontal position MaxHalfBaseWidthX, with
                        ' the two heights, -1000, the two half widths and -1. A first-group slope
                        ' with base 3000, height 4000 and widths 2 and 1.5 passes heights 3000 and
                        ' 7000 and half widths 1000 and 750.
                        WritePanelLabels(srSplit, MaxHalfBaseWidthX, dblCentrexNode2, MaxHalfBaseWidthX, dblCentreyNode2, -1000, dblCentrexNode1, dblCentreyNode1, -1, True, False, StringTable.CachedText493())
                    End If

                    ' Second-group bases advance after the record, by the run height (0 for a
                    ' slope that continues a run). First-group bases advanced before it.
                    If j >= SlopeCount Then
                        dblXmm = dblXmm + dblSlopeXmm
                    End If

                    ' The CN flags, bToggle and the four Same…Panel placeholders are rebuilt for
                    ' every panel, so their effects never carry into the next panel.
                    For i = 0 To _slopes(j).panels.Count - 1
                        Dim AllowLeftCrossArmCN, AllowRightCrossArmCN As Integer
                        Dim bToggle As Boolean = False
                        Dim FrontPanel As Panel
                        Dim SameLeftPanel As Panel = New Panel(0, StringTable.GetText173())
                        Dim SameRightPanel As Panel = New Panel(0, StringTable.GetText173())
                        Dim SameBackPanel As Panel = New Panel(0, StringTable.GetText173())
                        Dim SameFrontPanel As Panel = New Panel(0, StringTable.GetText173())
                        Dim MirrorUPanel As Panel = New Panel(0, StringTable.GetText173())
                        AllowLeftCrossArmCN = 0
                        AllowRightCrossArmCN = 0

                        ' MirrorUPanel is the panel directly above within the first group: the
                        ' next panel of this slope or, for a top panel, the first panel of the
                        ' next slope. It stays a placeholder for the top panel of the last
                        ' first-group slope and for every second-group panel. The top panel is
                        ' found with nPanels, not panels.Count.
                        If j < SlopeCount Then
                            If i <> _slopes(j).nPanels - 1 Then
                                MirrorUPanel = _slopes(j).panels(i + 1)
                            ElseIf j <> SlopeCount - 1 Then
                                MirrorUPanel = _slopes(j + 1).panels(0)
                            End If
                        End If

                        ' myNode is the panel's first basic node, read for every panel type.
                        ' myNode0 is found by the name GetText189 and supplies the other end of
                        ' the panel record.
                        Dim myPanel As Panel = _slopes(j).panels(i)

                        Dim myNode As Pat_Node = myPanel.BasicNodes(0)
                        Dim myNode0 As Pat_Node = myPanel.FindNode(StringTable.GetText189())
                        ' FrontPanel starts as the current panel, but the arm member loops further
                        ' down reassign it. Tests that read it later in the same panel can
                        ' therefore see a different panel.
                        FrontPanel = _slopes(j).panels(i)

                        ' Every panel type except GetText246 gets one record from the first basic
                        ' node to the named node, using x and z only.
                        If myPanel.PanelType <> StringTable.GetText246() Then
                            xj = Math.Round((myNode.x) * 1000, 6)
                            zj = Math.Round((myNode.z) * 1000, 6)
                            xk = Math.Round((myNode0.x) * 1000, 6)
                            zk = Math.Round((myNode0.z) * 1000, 6)

                            ' GetText319 panels are placed by LegCorner. Corner 1 negates x and
                            ' moves it by -(55000 - MaxHalfBaseWidthY). Corner 3 shifts by -(2 ×
                            ' MaxHalfBaseWidthX + 60000) and corner 4 by -(MaxHalfBaseWidthX +
                            ' 60000). Any other corner uses the default at -MaxHalfBaseWidthX.
                            ' With MaxHalfBaseWidthX = 3600, a corner-4 x of 1000 ends at -62600.
                            If (myPanel.PanelType = StringTable.GetText319()) And myPanel.LegCorner = 1 Then
                                WritePanelLabels(srSplit, -55000, zj, -55000, zk, 1000, -xj - (55000 - MaxHalfBaseWidthY), -xk - (55000 - MaxHalfBaseWidthY), 1, True, False, StringTable.CachedText493())
                            ElseIf (myPanel.PanelType = StringTable.GetText319()) And myPanel.LegCorner = 3 Then
                                WritePanelLabels(srSplit, -MaxHalfBaseWidthX - MaxHalfBaseWidthX - 55000 - 5000, zj, -MaxHalfBaseWidthX - MaxHalfBaseWidthX - 55000 - 5000, zk, 1000, xj - MaxHalfBaseWidthX - 55000 - 5000, xk - MaxHalfBaseWidthX - 55000 - 5000, 1, True, False, StringTable.CachedText493())
                            ElseIf (myPanel.PanelType = StringTable.GetText319()) And myPanel.LegCorner = 4 Then
                                WritePanelLabels(srSplit, -60000, zj, -60000, zk, 1000, xj - (MaxHalfBaseWidthX + 55000 + 5000), xk - (MaxHalfBaseWidthX + 55000 + 5000), 1, True, False, StringTable.CachedText493())
                            Else
                                WritePanelLabels(srSplit, -MaxHalfBaseWidthX, zj, -MaxHalfBaseWidthX, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                            End If

                        End If
                        ' Members are drawn per sub-member. SectionName and dbl_mult come from the
                        ' parent member, the j/k coordinates from the sub-member and the j1/k1
                        ' coordinates from the whole member.
                        For k = 0 To myPanel.Members.Count - 1
                            For M As Integer = 0 To myPanel.Members(k).SubMembers.Count - 1

                                SectionName = myPanel.Members(k).Surface
                                dbl_mult = myPanel.Members(k).MultFactor
                                xj = Math.Round((myPanel.Members(k).SubMembers(M).StartNode.x * 1000), 6)
                                yj = Math.Round((myPanel.Members(k).SubMembers(M).StartNode.y * 1000), 6)
                                zj = Math.Round((myPanel.Members(k).SubMembers(M).StartNode.z * 1000), 6)
                                xk = Math.Round((myPanel.Members(k).SubMembers(M).EndNode.x * 1000), 6)
                                yk = Math.Round((myPanel.Members(k).SubMembers(M).EndNode.y * 1000), 6)
                                zk = Math.Round((myPanel.Members(k).SubMembers(M).EndNode.z * 1000), 6)

                                ' Whole-member ends; they position the group name when the panel's
                                ' BodySlopeNode equals GetText0.
                                Dim xj1 As Decimal = Math.Round((myPanel.Members(k).StartNode.x * 1000), 6)
                                Dim yj1 As Decimal = Math.Round((myPanel.Members(k).StartNode.y * 1000), 6)
                                Dim zj1 As Decimal = Math.Round((myPanel.Members(k).StartNode.z * 1000), 6)
                                Dim xk1 As Decimal = Math.Round((myPanel.Members(k).EndNode.x * 1000), 6)
                                Dim yk1 As Decimal = Math.Round((myPanel.Members(k).EndNode.y * 1000), 6)
                                Dim zk1 As Decimal = Math.Round((myPanel.Members(k).EndNode.z * 1000), 6)

                                ' Only members whose Surface contains CachedText442 are drawn
                                ' here; the secondary-member block further down handles Surface
                                ' values with GetText246.
                                If SectionName.Contains(StringTable.CachedText442()) Then
                                    ' A member whose MClass contains GetText360, on a panel whose
                                    ' type contains GetText165, gets an extra y–z line, with y
                                    ' negated and shifted by MaxHalfBaseWidthX +
                                    ' MaxHalfBaseWidthY.
                                    If myPanel.Members(k).MClass.Contains(StringTable.GetText360()) Then
                                        If InStr(myPanel.PanelType, StringTable.GetText165()) <> 0 Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -yj + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, -yk + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))
                                        End If

                                        ' Base records are written in one of two cases. Without a
                                        ' second group, they are written at the first panel of the
                                        ' first slope. With a second group, they are written at
                                        ' the last slope when its height matches this panel's
                                        ' height within 0.00002. And binds tighter than Or, so the
                                        ' flag test belongs to the second case only.
                                        If SlopeCount = _slopes.Count And j = 0 And i = 0 Or (SlopeCount <> _slopes.Count And j = _slopes.Count - 1 And AddFirstPanelAfterBaseLuffing = 0 AndAlso Pat_Math.EqualApprox(CDec(_slopes(j).SlopeHt), myPanel.PanelHeight, 0.00002D)) Then
                                            AddFirstPanelAfterBaseLuffing = 1
                                            ' The base point comes from the panel's first basic
                                            ' node; every base record sits 1400 or 2500 below its
                                            ' z.
                                            xb = Math.Round(myNode.x * 1000, 6)
                                            yb = Math.Round(myNode.y * 1000, 6)
                                            zb = Math.Round(myNode.z * 1000, 6)
                                            ' Clearance runs add a GetCachedString769 line and a
                                            ' record at (-50000, zb - 2500), in line with the
                                            ' clearance copies drawn later.
                                            If IsClearance Then
                                                srSplit.WriteLine(StringTable.GetCachedString769())

                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString770(), -50000D, zb - 2500))
                                            End If
                                            ' back plank
                                            WritePanelLabels(srSplit, xb, zb - 1400, -xb, zb - 1400, 1000, zb, zb, 1, False, False, StringTable.CachedText493())
                                            ' Each base group opens with GetCachedString769,
                                            ' followed by a formatted record at zb - 2500.
                                            srSplit.WriteLine(StringTable.GetCachedString769())

                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString771(), zb - 2500))
                                            ' GetText319 panels add a second record at
                                            ' -(MaxHalfBaseWidthX + 60000), the same shift their
                                            ' corner-4 records use.
                                            If myPanel.PanelType = StringTable.GetText319() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString772(), -(MaxHalfBaseWidthX + 55000 + 5000), zb - 2500))
                                            End If
                                            ' side plank left
                                            WritePanelLabels(srSplit, yb + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zb - 1400, -yb + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zb - 1400, 1000, zb, zb, 1, False, False, StringTable.CachedText493())
                                            srSplit.WriteLine(StringTable.GetCachedString769())

                                            ' The y–z base record sits at MaxHalfBaseWidthX +
                                            ' MaxHalfBaseWidthY; GetText319 panels add another at
                                            ' MaxHalfBaseWidthY - 55000.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString773(), MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb - 2500))
                                            If myPanel.PanelType = StringTable.GetText319() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString773(), MaxHalfBaseWidthY - 55000, zb - 2500))
                                            End If
                                        End If
                                    End If

                                    ' The class line is written for every sub-member before the
                                    ' view check below, so it appears even for a sub-member that
                                    ' check skips.
                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString774(), StringTable.GetCachedString752() & myPanel.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()), StringTable.GetCachedString756()))

                                    ' On GetText207 panels, members whose MClass lacks GetText360
                                    ' are tested against a Pat_View built from three named nodes,
                                    ' with the middle node chosen by IsLongDirection. A True
                                    ' result moves straight to the next sub-member, and the Using
                                    ' block disposes the view on that path too.
                                    If myPanel.PanelType = StringTable.GetText207() AndAlso Not myPanel.Members(k).MClass.Contains(StringTable.GetText360()) Then
                                        Using mView As New Pat_View(myPanel.FindNode(StringTable.GetText208()), myPanel.FindNode(If(myPanel.IsLongDirection = True, StringTable.GetText202(), StringTable.GetText343())), myPanel.FindNode(StringTable.GetCachedString775()))
                                            If mView.MemberViewCheck(myPanel.Members(k).StartNode, myPanel.Members(k).EndNode) = True Then Continue For
                                        End Using
                                    End If

                                    ' dbl_mult 2 writes the member together with its x-mirror. In
                                    ' the y–z layout it is written with y negated, plus a +y copy
                                    ' when Symm equals GetText164.
                                    If dbl_mult = 2 Then

                                        ' A MemDirection other than CachedText383 enables the x–z
                                        ' lines, and one other than CachedText381 enables the y–z
                                        ' lines, so a member with either value appears in one
                                        ' layout only.
                                        If myPanel.Members(k).MemDirection <> StringTable.CachedText383() Then
                                            ' The group name is written once per member object.
                                            ' TranGroupNameAdded stays True on the model
                                            ' afterwards, so later calls on the same model skip it
                                            ' as well.
                                            If myPanel.Members(k).TranGroupNameAdded = False Then
                                                If myPanel.BodySlopeNode <> StringTable.GetText0() Then
                                                    ' With BodySlopeNode set, the name goes on the
                                                    ' middle sub-member, index Count \ 2 (2 for both 4
                                                    ' and 5 sub-members), at that sub-member's midpoint.
                                                    ' Otherwise it goes on the first sub-member, at the
                                                    ' whole member's midpoint.
                                                    If M = myPanel.Members(k).SubMembers.Count \ 2 Then
                                                        ' Midpoint and slope angle of the sub-member: ends
                                                        ' (1000, 0) and (3000, 2000) give (2000, 1000), with
                                                        ' the angle taken from GetSlopeAngleDegrees(2000,
                                                        ' 2000).
                                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.Members(k).GroupName))
                                                        myPanel.Members(k).TranGroupNameAdded = True
                                                    End If
                                                Else
                                                    ' Whole-member midpoint: a member from (0, 0) to
                                                    ' (4000, 6000) gets its name at (2000, 3000).
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj1 + xk1) / 2, (zj1 + zk1) / 2, Pat_Math.GetSlopeAngleDegrees(zk1 - zj1, xk1 - xj1), myPanel.Members(k).GroupName))
                                                    myPanel.Members(k).TranGroupNameAdded = True
                                                End If
                                            End If

                                            ' The member itself and its mirror at negated x.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj * -1, zj, xk * -1, zk))

                                            If IsClearance = True Then
                                                ' Clearance copies shift both lines by -50000 and
                                                ' keep the mirror pair: the mirrored copy runs at -x
                                                ' - 50000.
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -xj - 50000, zj, -xk - 50000, zk))
                                            End If
                                        End If

                                        ' y–z lines for members whose direction is not
                                        ' CachedText381.
                                        If myPanel.Members(k).MemDirection <> StringTable.CachedText381() Then
                                            If myPanel.Members(k).LongGroupNameAdded = False Then
                                                If (myPanel.BodySlopeNode <> StringTable.GetText0()) Then
                                                    If M = myPanel.Members(k).SubMembers.Count \ 2 Then
                                                        ' The y–z name sits at the mean of the negated y
                                                        ' values plus MaxHalfBaseWidthX + MaxHalfBaseWidthY.
                                                        ' Its angle uses the negated y difference so that it
                                                        ' matches the negated line below.
                                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (MaxHalfBaseWidthX + MaxHalfBaseWidthY) + (yj * -1 + yk * -1) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk * -1 - yj * -1), myPanel.Members(k).GroupName))
                                                        myPanel.Members(k).LongGroupNameAdded = True
                                                    End If
                                                Else
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (MaxHalfBaseWidthX + MaxHalfBaseWidthY) + (yj1 * -1 + yk1 * -1) / 2, (zj1 + zk1) / 2, Pat_Math.GetSlopeAngleDegrees(zk1 - zj1, yk1 * -1 - yj1 * -1), myPanel.Members(k).GroupName))
                                                    myPanel.Members(k).LongGroupNameAdded = True
                                                End If
                                            End If

                                            ' The y–z line uses negated y: with an offset of 6600,
                                            ' y = -1200 lands at 7800.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))

                                            ' Symm equal to GetText164 adds the copy without
                                            ' negation, at y + offset.
                                            If myPanel.Members(k).Symm = StringTable.GetText164() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))
                                            End If
                                        End If

                                    ElseIf dbl_mult = 1 Or dbl_mult = 3 Then

                                        ' dbl_mult 1 or 3 draws the member once, with no x-mirror.
                                        ' Any other MultFactor apart from 2 leaves only the class
                                        ' line.
                                        If myPanel.Members(k).MemDirection <> StringTable.CachedText383() Then
                                            ' On GetText319 panels, the panels at index 2 and 3
                                            ' move by -(MaxHalfBaseWidthX + 60000) in x.
                                            ' Sub-member and whole-member ends both move, so the
                                            ' group name moves with its line. The shift applies to
                                            ' this sub-member only, because every value is
                                            ' recomputed on the next pass.
                                            If myPanel.PanelType = StringTable.GetText319() Then
                                                If i = 2 Or i = 3 Then
                                                    xj = xj - (MaxHalfBaseWidthX + 55000 + 5000)
                                                    xk = xk - (MaxHalfBaseWidthX + 55000 + 5000)
                                                    xj1 = xj1 - (MaxHalfBaseWidthX + 55000 + 5000)
                                                    xk1 = xk1 - (MaxHalfBaseWidthX + 55000 + 5000)
                                                End If
                                            End If

                                            ' Same once-only naming rule as for dbl_mult 2,
                                            ' applied after any leg shift.
                                            If myPanel.Members(k).TranGroupNameAdded = False Then
                                                If myPanel.BodySlopeNode <> StringTable.GetText0() Then
                                                    ' Count \ 2 picks exactly one sub-member per member;
                                                    ' with a single sub-member that is index 0.
                                                    If M = myPanel.Members(k).SubMembers.Count \ 2 Then
                                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.Members(k).GroupName))
                                                        myPanel.Members(k).TranGroupNameAdded = True
                                                    End If
                                                Else
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj1 + xk1) / 2, (zj1 + zk1) / 2, Pat_Math.GetSlopeAngleDegrees(zk1 - zj1, xk1 - xj1), myPanel.Members(k).GroupName))
                                                    myPanel.Members(k).TranGroupNameAdded = True
                                                End If
                                            End If

                                            ' A single x–z line with one clearance copy, since
                                            ' there is no mirror here.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))

                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            End If
                                        End If

                                        ' y–z lines for members whose direction is not
                                        ' CachedText381.
                                        If myPanel.Members(k).MemDirection <> StringTable.CachedText381() Then
                                            ' On GetText319 panels, the panels at index 0 and 3
                                            ' have y replaced by -(y - (MaxHalfBaseWidthX +
                                            ' 55000)). The later negation cancels the sign, so the
                                            ' line lands at y - 55000 + MaxHalfBaseWidthY. With y
                                            ' = 1000 and MaxHalfBaseWidthY = 3000 that is -51000.
                                            If myPanel.PanelType = StringTable.GetText319() Then
                                                If i = 0 Or i = 3 Then
                                                    yj = -1 * (yj - (MaxHalfBaseWidthX + 55000))
                                                    yk = -1 * (yk - (MaxHalfBaseWidthX + 55000))
                                                    yj1 = -1 * (yj1 - (MaxHalfBaseWidthX + 55000))
                                                    yk1 = -1 * (yk1 - (MaxHalfBaseWidthX + 55000))
                                                End If
                                            End If

                                            ' Same once-only rule for the y–z name, tracked with
                                            ' LongGroupNameAdded.
                                            If myPanel.Members(k).LongGroupNameAdded = False Then
                                                If (myPanel.BodySlopeNode <> StringTable.GetText0()) Then
                                                    If M = myPanel.Members(k).SubMembers.Count \ 2 Then
                                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (MaxHalfBaseWidthX + MaxHalfBaseWidthY) + (yj * -1 + yk * -1) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk * -1 - yj * -1), myPanel.Members(k).GroupName))
                                                        myPanel.Members(k).LongGroupNameAdded = True
                                                    End If
                                                Else
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (MaxHalfBaseWidthX + MaxHalfBaseWidthY) + (yj1 * -1 + yk1 * -1) / 2, (zj1 + zk1) / 2, Pat_Math.GetSlopeAngleDegrees(zk1 - zj1, yk1 * -1 - yj1 * -1), myPanel.Members(k).GroupName))
                                                    myPanel.Members(k).LongGroupNameAdded = True
                                                End If
                                            End If

                                            ' Negated y plus the offset, as for dbl_mult 2; a Symm
                                            ' of GetText164 again adds the copy without negation.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))

                                            If myPanel.Members(k).Symm = StringTable.GetText164() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))
                                            End If
                                        End If

                                    End If
                                End If

                                ' Secondary members: those whose Surface contains GetText246 but
                                ' not CachedText442. InStr returns a position, and And with
                                ' CBool(...) still works as a test, because True converts to -1
                                ' and leaves a non-zero position unchanged.
                                If (InStr(SectionName, StringTable.GetText246()) And CBool(InStr(SectionName, StringTable.CachedText442()) = 0)) Then

                                    ' A panel is handled when it is not yet recorded, when its
                                    ' type contains GetText168, or when it is of type GetText260
                                    ' or GetText246. Panels of those types are handled even after
                                    ' they are recorded.
                                    If (Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID) Or InStr(myPanel.PanelType, StringTable.GetText168()) Or myPanel.PanelType = StringTable.GetText260() Or myPanel.PanelType = StringTable.GetText246()) Then

                                        ' A GetText246 panel draws only its first qualifying
                                        ' sub-member; bToggle is set after that one. The GoTo
                                        ' jumps to Line_Continue and skips both the drawing and
                                        ' the IPView increment.
                                        If (myPanel.PanelType = StringTable.GetText246() And bToggle = True) Then GoTo Line_Continue
                                        ' Once a member with Surface GetCachedString777 (or 778)
                                        ' has been drawn for this panel, later members with the
                                        ' same Surface are skipped.
                                        If ((SectionName = StringTable.GetCachedString777() And AllowLeftCrossArmCN = 1) Or (SectionName = StringTable.GetCachedString778() And AllowRightCrossArmCN = 1)) Then GoTo Line_Continue

                                        ' GetText246 panels are not recorded; their draw-once rule
                                        ' comes from bToggle instead of the dictionary.
                                        If myPanel.PanelType <> StringTable.GetText246() Then
                                            dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()
                                        End If

                                        If myPanel.PanelType = StringTable.GetText246() Then
                                            bToggle = True
                                        End If
                                        ' The panel above can supply arms, but only when it is a
                                        ' real panel and this Surface is not GetCachedString777.
                                        ' Its arm counts when IsInverted equals IsReversed: (A And
                                        ' Not B) Or (Not A And B) is an exclusive-or, so "= False"
                                        ' means the two flags match. Each arm that counts also
                                        ' records the current panel.
                                        Dim NextPanel As Panel = MirrorUPanel
                                        If (NextPanel.PanelPattern <> StringTable.GetText173() And SectionName <> StringTable.GetCachedString777()) Then

                                            If NextPanel.WithLeftCrossArm = True Then
                                                If ((NextPanel.LeftArm.IsInverted And (Not NextPanel.LeftArm.IsReversed)) Or ((Not NextPanel.LeftArm.IsInverted) And NextPanel.LeftArm.IsReversed)) = False Then
                                                    SameLeftPanel = NextPanel
                                                    dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()
                                                End If
                                            End If

                                            If NextPanel.WithRightCrossArm = True Then
                                                If ((NextPanel.RightArm.IsInverted And (Not NextPanel.RightArm.IsReversed)) Or ((Not NextPanel.RightArm.IsInverted) And NextPanel.RightArm.IsReversed)) = False Then
                                                    SameRightPanel = NextPanel
                                                    dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()
                                                End If
                                            End If

                                            If NextPanel.WithBackCrossArm = True Then
                                                If ((NextPanel.BackArm.IsInverted And (Not NextPanel.BackArm.IsReversed)) Or ((Not NextPanel.BackArm.IsInverted) And NextPanel.BackArm.IsReversed)) = False Then
                                                    SameBackPanel = NextPanel
                                                    dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()
                                                End If
                                            End If

                                            If NextPanel.WithFrontCrossArm = True Then
                                                If ((NextPanel.FrontArm.IsInverted And (Not NextPanel.FrontArm.IsReversed)) Or ((Not NextPanel.FrontArm.IsInverted) And NextPanel.FrontArm.IsReversed)) = False Then
                                                    SameFrontPanel = NextPanel
                                                    dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()
                                                End If
                                            End If
                                        End If

                                        ' The current panel's own arms override the choice above.
                                        ' With a Surface other than GetCachedString777, an arm
                                        ' counts when IsInverted differs from IsReversed; with
                                        ' GetCachedString777, it counts when the two match.
                                        If myPanel.WithLeftCrossArm = True Then
                                            If ((myPanel.LeftArm.IsInverted And (Not myPanel.LeftArm.IsReversed)) Or ((Not myPanel.LeftArm.IsInverted) And myPanel.LeftArm.IsReversed)) And (SectionName <> StringTable.GetCachedString777()) = True Then
                                                SameLeftPanel = _slopes(j).panels(i)
                                            ElseIf ((myPanel.LeftArm.IsInverted And (Not myPanel.LeftArm.IsReversed)) Or ((Not myPanel.LeftArm.IsInverted) And myPanel.LeftArm.IsReversed)) = False And (SectionName = StringTable.GetCachedString777()) = True Then
                                                SameLeftPanel = _slopes(j).panels(i)
                                            End If
                                        End If

                                        If myPanel.WithRightCrossArm = True Then
                                            If ((myPanel.RightArm.IsInverted And (Not myPanel.RightArm.IsReversed)) Or ((Not myPanel.RightArm.IsInverted) And myPanel.RightArm.IsReversed)) And (SectionName <> StringTable.GetCachedString777()) = True Then
                                                SameRightPanel = _slopes(j).panels(i)
                                            ElseIf ((myPanel.RightArm.IsInverted And (Not myPanel.RightArm.IsReversed)) Or ((Not myPanel.RightArm.IsInverted) And myPanel.RightArm.IsReversed)) = False And (SectionName = StringTable.GetCachedString777()) = True Then
                                                SameRightPanel = _slopes(j).panels(i)
                                            End If
                                        End If
                                        If myPanel.WithBackCrossArm = True Then
                                            If ((myPanel.BackArm.IsInverted And (Not myPanel.BackArm.IsReversed)) Or ((Not myPanel.BackArm.IsInverted) And myPanel.BackArm.IsReversed)) And (SectionName <> StringTable.GetCachedString777()) = True Then
                                                SameBackPanel = _slopes(j).panels(i)
                                            ElseIf ((myPanel.BackArm.IsInverted And (Not myPanel.BackArm.IsReversed)) Or ((Not myPanel.BackArm.IsInverted) And myPanel.BackArm.IsReversed)) = False And (SectionName = StringTable.GetCachedString777()) = True Then
                                                SameBackPanel = _slopes(j).panels(i)
                                            End If
                                        End If
                                        If myPanel.WithFrontCrossArm = True Then
                                            If ((myPanel.FrontArm.IsInverted And (Not myPanel.FrontArm.IsReversed)) Or ((Not myPanel.FrontArm.IsInverted) And myPanel.FrontArm.IsReversed)) And (SectionName <> StringTable.GetCachedString777()) = True Then
                                                SameFrontPanel = _slopes(j).panels(i)
                                            ElseIf ((myPanel.FrontArm.IsInverted And (Not myPanel.FrontArm.IsReversed)) Or ((Not myPanel.FrontArm.IsInverted) And myPanel.FrontArm.IsReversed)) = False And (SectionName = StringTable.GetCachedString777()) = True Then
                                                SameFrontPanel = _slopes(j).panels(i)
                                            End If
                                        End If
                                        ' The CN flags are set only after drawing, so the skip
                                        ' test above applies from the next sub-member on.
                                        If (SectionName = StringTable.GetCachedString777()) Then
                                            AllowLeftCrossArmCN = 1
                                        End If
                                        If (SectionName = StringTable.GetCachedString778()) Then
                                            AllowRightCrossArmCN = 1
                                        End If

                                        ' OverLappingPanel goes up by one when it is below IPView
                                        ' or when the panel is in the second group, but never for
                                        ' a panel whose ExistFlag is set. With IPView 5 and
                                        ' OverLappingPanel 4, it becomes 5.
                                        If ((ExportOptions.OverLappingPanel < IPView) Or (j >= SlopeCount)) And (Not _slopes(j).panels(i).ExistFlag) Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If

                                        ' The number is stored per Surface: IPView for the first
                                        ' group, OverLappingPanel for the second. A panel with
                                        ' ExistFlag keeps whatever number is already stored, and
                                        ' the call below reads that stored number.
                                        If Not _slopes(j).panels(i).ExistFlag Then
                                            _slopes(j).panels(i).Viewsdict(SectionName) = If(j >= SlopeCount, ExportOptions.OverLappingPanel, IPView)
                                        End If

                                        ' Draws the secondary members with the chosen neighbours
                                        ' at offset 0; GetText0 and IPView fill the tag and
                                        ' counter arguments.
                                        WritePanelInternalMembers(_slopes(j).panels(i), SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, SectionName, _slopes(j).panels(i).Viewsdict(SectionName), srSplit, StringTable.GetText0(), IPView, 0D, False)
                                        ' The clearance copy repeats the call at -50000, with True
                                        ' as the last argument.
                                        If blnCharAdded = True Then WritePanelInternalMembers(_slopes(j).panels(i), SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, SectionName, _slopes(j).panels(i).Viewsdict(SectionName), srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                        ' IPView advances once per drawn section, whether or not a
                                        ' clearance copy was added.
                                        IPView = IPView + 1
                                        ' Fresh placeholders, so the next member does not inherit
                                        ' this member's neighbours.
                                        SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = New Panel(0, StringTable.GetText173())

                                    End If
                                End If

' Target of the GoTo skips above; it sits at the end of the sub-member loop body.
Line_Continue:
                            Next M

                        Next k

                        ' Panels whose type contains GetText165 get two records across the top,
                        ' 1000 above node 1's z, with -500. GetText207 panels end at node 3
                        ' instead of node 2. Their second record starts from node 2 instead of
                        ' node 1.
                        If InStr(myPanel.PanelType, StringTable.GetText165()) Then

                            ' IsLongDirection selects the x–z layout. Otherwise the records use
                            ' negated y shifted by MaxHalfBaseWidthX + MaxHalfBaseWidthY.
                            If myPanel.IsLongDirection = True Then

                                xj = Math.Round((myPanel.BasicNodes(1).x) * 1000, 6)
                                zj = Math.Round((myPanel.BasicNodes(1).z) * 1000, 6)
                                ' In a single-line If, all colon-joined statements belong to the
                                ' branch they follow, so x and z are set together.
                                If myPanel.PanelType = StringTable.GetText207() Then xk = Math.Round((myPanel.BasicNodes(3).x) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(3).z) * 1000, 6) Else xk = Math.Round((myPanel.BasicNodes(2).x) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(2).z) * 1000, 6)
                                ' Both points use zj + 1000, so the record is horizontal even when
                                ' the two nodes differ in height; their z values are still passed
                                ' after -500. The second call differs only in its direction
                                ' argument, -1 instead of 1.
                                WritePanelLabels(srSplit, xj, zj + 1000, xk, zj + 1000, -500, zj, zk, 1, False, False, StringTable.CachedText493())
                                If (myPanel.PanelType = StringTable.GetText207()) Then xj = Math.Round((myPanel.BasicNodes(2).x) * 1000, 6)

                                WritePanelLabels(srSplit, xj, zj + 1000, xk, zj + 1000, -500, zj, zk, -1, False, False, StringTable.CachedText493())
                            Else

                                ' Unlike the x–z case, the y values are negated as they are read.
                                yj = -Math.Round((myPanel.BasicNodes(1).y) * 1000, 6)
                                zj = Math.Round((myPanel.BasicNodes(1).z) * 1000, 6)
                                If myPanel.PanelType = StringTable.GetText207() Then yk = -Math.Round((myPanel.BasicNodes(3).y) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(3).z) * 1000, 6) Else yk = -Math.Round((myPanel.BasicNodes(2).y) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(2).z) * 1000, 6)
                                WritePanelLabels(srSplit, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj + 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj + 1000, -500, zj, zk, 1, False, False, StringTable.CachedText493())
                                If (myPanel.PanelType = StringTable.GetText207()) Then yj = -Math.Round((myPanel.BasicNodes(2).y) * 1000, 6)

                                WritePanelLabels(srSplit, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj + 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj + 1000, -500, zj, zk, -1, False, False, StringTable.CachedText493())
                            End If

                        End If

                        ' A vertical record 1500 inside the layout edge, from node 0 to node 2
                        ' (node 3 for GetText207). In x–z it sits at -MaxHalfBaseWidthX + 1500; in
                        ' y–z it sits at MaxHalfBaseWidthX + 1500.
                        If (InStr(myPanel.PanelType, StringTable.GetText165())) Or (myPanel.PanelType = StringTable.GetText166()) Then

                            If myPanel.IsLongDirection = True Then

                                xj = Math.Round((myPanel.BasicNodes(0).x) * 1000, 6)
                                zj = Math.Round((myPanel.BasicNodes(0).z) * 1000, 6)
                                If (myPanel.PanelType = StringTable.GetText207()) Then xk = Math.Round((myPanel.BasicNodes(3).x) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(3).z) * 1000, 6) Else xk = Math.Round((myPanel.BasicNodes(2).x) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(2).z) * 1000, 6)
                                WritePanelLabels(srSplit, -MaxHalfBaseWidthX + 1500, zj, -MaxHalfBaseWidthX + 1500, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                            Else

                                ' Here y is not negated, unlike the top records above; the offset
                                ' is added to the raw y.
                                yj = Math.Round((myPanel.BasicNodes(0).y) * 1000, 6)
                                zj = Math.Round((myPanel.BasicNodes(0).z) * 1000, 6)
                                If (myPanel.PanelType = StringTable.GetText207()) Then yk = Math.Round((myPanel.BasicNodes(3).y) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(3).z) * 1000, 6) Else yk = Math.Round((myPanel.BasicNodes(2).y) * 1000, 6) : zk = Math.Round((myPanel.BasicNodes(2).z) * 1000, 6)
                                WritePanelLabels(srSplit, MaxHalfBaseWidthX + 1500, zj, MaxHalfBaseWidthX + 1500, zk, 1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                            End If

                        End If

                        ' Panels whose type contains GetText168 read basic nodes 0, 2, 3, 4 and 5,
                        ' so they need at least six. The If(a < b, a, b) pairs pick the lower and
                        ' higher z, so each vertical record runs from bottom to top: with zj2 = 0
                        ' and zk4 = 5000, the record spans 0 to 5000.
                        If InStr(myPanel.PanelType, StringTable.GetText168()) Then

                            Dim xj2 As Decimal = Math.Round((myPanel.BasicNodes(0).x) * 1000, 6)
                            Dim zj2 As Decimal = Math.Round((myPanel.BasicNodes(0).z) * 1000, 6)
                            Dim xk2 As Decimal = Math.Round((myPanel.BasicNodes(2).x) * 1000, 6)
                            Dim zk2 As Decimal = Math.Round((myPanel.BasicNodes(2).z) * 1000, 6)
                            Dim xk3 As Decimal = Math.Round((myPanel.BasicNodes(3).x) * 1000, 6)
                            Dim zk3 As Decimal = Math.Round((myPanel.BasicNodes(3).z) * 1000, 6)

                            Dim xk4 As Decimal = Math.Round((myPanel.BasicNodes(4).x) * 1000, 6)
                            Dim zk4 As Decimal = Math.Round((myPanel.BasicNodes(4).z) * 1000, 6)
                            Dim xk5 As Decimal = Math.Round((myPanel.BasicNodes(5).x) * 1000, 6)
                            Dim zk5 As Decimal = Math.Round((myPanel.BasicNodes(5).z) * 1000, 6)

                            ' The first record spans node 0 to node 3 near the left edge; the
                            ' second spans nodes 4 and 5 at their own x.
                            WritePanelLabels(srSplit, -MaxHalfBaseWidthX + 1500, zj2, -MaxHalfBaseWidthX + 1500, zk3, 1000, xj2, xk3, 1, True, False, StringTable.CachedText493())
                            WritePanelLabels(srSplit, xk4, zk4, xk4, zk5, 1000, xk4, xk5, 1, True, False, StringTable.CachedText493())

                            ' Vertical records at node 4's x + 300 and node 2's x + 500, each
                            ' running from node 0's height to the other node's height, lower
                            ' first.
                            WritePanelLabels(srSplit, xk4 + 300, If(zj2 < zk4, zj2, zk4), xk4 + 300, If(zj2 < zk4, zk4, zj2), 1000, xk4, xk4, 1, True, False, StringTable.CachedText493())
                            WritePanelLabels(srSplit, xk2 + 500, If(zj2 < zk2, zj2, zk2), xk2 + 500, If(zj2 < zk2, zk2, zj2), 1000, xk2, xk2, 1, True, False, StringTable.CachedText493())
                            ' The top record sits 1000 above the higher of nodes 3 and 5; the
                            ' bottom one sits 600 below node 0, from node 0 to node 2.
                            WritePanelLabels(srSplit, xk3, If(zk3 < zk5, zk5, zk3) + 1000, xk5, If(zk3 < zk5, zk5, zk3) + 1000, -500, zk3, zk5, 1, False, False, StringTable.CachedText493())
                            WritePanelLabels(srSplit, xj2, zj2 - 600, xk2, zj2 - 600, -500, zj2, zk2, 1, False, False, StringTable.CachedText493())
                        End If
                        ' Each entry of the panel's Views gets its own call with empty neighbour
                        ' slots. The calls follow the same OverLappingPanel and ExistFlag rules as
                        ' the section calls, but are keyed in Viewsdict by SNum.
                        For k = 0 To myPanel.Views.Count - 1

                            If ((ExportOptions.OverLappingPanel < IPView) Or (j >= SlopeCount)) And (Not _slopes(j).panels(i).ExistFlag) Then
                                ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                            End If

                            If Not _slopes(j).panels(i).ExistFlag Then
                                _slopes(j).panels(i).Viewsdict(myPanel.Views(k).SNum) = If(j >= SlopeCount, ExportOptions.OverLappingPanel, IPView)
                            End If

                            WritePanelInternalMembers(_slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.Views(k).SNum, _slopes(j).panels(i).Viewsdict(myPanel.Views(k).SNum), srSplit, StringTable.GetText0(), IPView, 0D, False)
                            IPView = IPView + 1
                        Next k

                        ' LeftIP members are drawn whole, not per sub-member, when UCase(Surface)
                        ' contains GetCachedString780. Unlike panel members, each one gets its
                        ' group name every time, with no once-only flag.
                        If myPanel.LeftIP IsNot Nothing Then

                            For k = 0 To myPanel.LeftIP.Members.Count - 1

                                SectionName = myPanel.LeftIP.Members(k).Surface
                                dbl_mult = myPanel.LeftIP.Members(k).MultFactor
                                xj = Math.Round((myPanel.LeftIP.Members(k).StartNode.x * 1000), 6)
                                yj = Math.Round((myPanel.LeftIP.Members(k).StartNode.y * 1000), 6)
                                zj = Math.Round((myPanel.LeftIP.Members(k).StartNode.z * 1000), 6)
                                xk = Math.Round((myPanel.LeftIP.Members(k).EndNode.x * 1000), 6)
                                yk = Math.Round((myPanel.LeftIP.Members(k).EndNode.y * 1000), 6)
                                zk = Math.Round((myPanel.LeftIP.Members(k).EndNode.z * 1000), 6)

                                If (InStr(UCase(SectionName), StringTable.GetCachedString780())) Then
                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.LeftIP.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())

                                    ' For dbl_mult 2, a name is written for the member and for its
                                    ' x-mirror. Here the y–z line uses y without negation, the
                                    ' opposite of panel members, and Symm GetText164 adds the
                                    ' negated copy.
                                    If dbl_mult = 2 Then
                                        If myPanel.LeftIP.Members(k).MemDirection <> StringTable.CachedText383() Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftIP.Members(k).GroupName))
                                            ' The mirror name negates both x values, so its angle
                                            ' uses the negated x difference, -xk - -xj.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-1 * xj + -1 * xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -1 * xk - -1 * xj), myPanel.LeftIP.Members(k).GroupName))

                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -1 * xj, zj, -1 * xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -xj - 50000, zj, -xk - 50000, zk))
                                            End If

                                        End If

                                        If myPanel.LeftIP.Members(k).MemDirection <> StringTable.CachedText381() Then
                                            ' The y–z name sits at the mean y plus the offset: y
                                            ' from 500 to 1500 with an offset of 6600 gives 7600.
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.LeftIP.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                            If myPanel.LeftIP.Members(k).Symm = StringTable.GetText164() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))
                                            End If
                                        End If

                                    ElseIf dbl_mult = 1 Then
                                        ' dbl_mult 1 writes one x–z line with a single clearance
                                        ' copy; any other value leaves only the class line.
                                        If myPanel.LeftIP.Members(k).MemDirection <> StringTable.CachedText383() Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftIP.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            End If
                                        End If

                                        If myPanel.LeftIP.Members(k).MemDirection <> StringTable.CachedText381() Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.LeftIP.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))

                                            If myPanel.LeftIP.Members(k).Symm = StringTable.GetText164() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zj, yk * -1 + (MaxHalfBaseWidthX + MaxHalfBaseWidthY), zk))
                                            End If
                                        End If
                                    End If
                                End If

                            Next k

                            ' Outline records for LeftIP: a vertical one 2000 left of the smaller
                            ' x of basic nodes 0 and 1, then a horizontal one 1000 above node 1,
                            ' running from its x to x = 0.
                            xj = Math.Round((myPanel.LeftIP.BasicNodes(0).x * 1000), 6)
                            zj = Math.Round((myPanel.LeftIP.BasicNodes(0).z * 1000), 6)
                            xk = Math.Round((myPanel.LeftIP.BasicNodes(1).x * 1000), 6)
                            zk = Math.Round((myPanel.LeftIP.BasicNodes(1).z * 1000), 6)

                            WritePanelLabels(srSplit, If(xj < xk, xj, xk) - 2000, zj, If(xj < xk, xj, xk) - 2000, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                            WritePanelLabels(srSplit, xk, zk + 1000, 0D, zk + 1000, -500, zk, zk, 1, False, False, StringTable.CachedText493())

                            ' LeftIP views are not stored in Viewsdict: IPView is passed directly,
                            ' with GetText286 as the tag and 0 as the counter. The panel goes in
                            ' the second slot. When SameIP is True, a second call puts it in the
                            ' third slot under the next number.
                            For k = 0 To myPanel.LeftIP.Views.Count - 1

                                ' IP views raise OverLappingPanel only when it is below IPView;
                                ' second-group panels get no extra step here.
                                If (ExportOptions.OverLappingPanel < IPView) Then
                                    ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                End If
                                WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftIP.Views(k).SNum, IPView, srSplit, StringTable.GetText286(), 0, 0D, False)
                                IPView = IPView + 1
                                If myPanel.LeftIP.SameIP = True Then
                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftIP.Views(k).SNum, IPView, srSplit, StringTable.GetText286(), 0, 0D, False)
                                    IPView = IPView + 1
                                End If
                            Next k

                        End If

                        ' RightIP is skipped when LeftIP has SameIP, because the LeftIP views
                        ' above already made the third-slot call.
                        If myPanel.RightIP IsNot Nothing Then

                            If myPanel.LeftIP Is Nothing OrElse myPanel.LeftIP.SameIP = False Then

                                For k = 0 To myPanel.RightIP.Members.Count - 1

                                    SectionName = myPanel.RightIP.Members(k).Surface
                                    xj = Math.Round((myPanel.RightIP.Members(k).StartNode.x * 1000), 6)
                                    zj = Math.Round((myPanel.RightIP.Members(k).StartNode.z * 1000), 6)
                                    xk = Math.Round((myPanel.RightIP.Members(k).EndNode.x * 1000), 6)
                                    zk = Math.Round((myPanel.RightIP.Members(k).EndNode.z * 1000), 6)

                                    ' RightIP members get only an x–z line, with no mirror, and
                                    ' only for a MemDirection other than CachedText383.
                                    If ((InStr(UCase(SectionName), StringTable.GetCachedString780())) And (myPanel.RightIP.Members(k).MemDirection <> StringTable.CachedText383())) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.RightIP.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.RightIP.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                        If IsClearance = True Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                        End If
                                    End If
                                Next k

                                xj = Math.Round((myPanel.RightIP.BasicNodes(0).x * 1000), 6)
                                zj = Math.Round((myPanel.RightIP.BasicNodes(0).z * 1000), 6)
                                xk = Math.Round((myPanel.RightIP.BasicNodes(1).x * 1000), 6)
                                zk = Math.Round((myPanel.RightIP.BasicNodes(1).z * 1000), 6)
                                ' Mirror of the LeftIP outline: 2000 right of the larger x, with
                                ' -1000 and -1, then a horizontal record from x = 0 to node 1.
                                WritePanelLabels(srSplit, If(xj > xk, xj, xk) + 2000, zj, If(xj > xk, xj, xk) + 2000, zk, -1000, xj, xk, -1, True, False, StringTable.CachedText493())
                                WritePanelLabels(srSplit, 0D, zk + 1000, xk, zk + 1000, -500, zk, zk, -1, False, False, StringTable.CachedText493())

                                For k = 0 To myPanel.RightIP.Views.Count - 1

                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    ' RightIP views always use the third slot.
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.RightIP.Views(k).SNum, IPView, srSplit, StringTable.GetText286(), 0, 0D, False)
                                    IPView = IPView + 1
                                Next k
                            End If
                        End If

                        ' NodeMB, basic node 2 of the arm, fixes the column of the arm's vertical
                        ' records at NodeMB.x × 1000 - 2000. That x is scaled but not rounded,
                        ' unlike the other coordinates.
                        If myPanel.WithLeftCrossArm = True Then

                            Dim NodeMB As Pat_Node = myPanel.LeftArm.BasicNodes(2)

                            For k = 0 To myPanel.LeftArm.Members.Count - 1

                                SectionName = myPanel.LeftArm.Members(k).Surface
                                dbl_mult = myPanel.LeftArm.Members(k).MultFactor
                                xj = Math.Round((myPanel.LeftArm.Members(k).StartNode.x * 1000), 6)
                                zj = Math.Round((myPanel.LeftArm.Members(k).StartNode.z * 1000), 6)
                                xk = Math.Round((myPanel.LeftArm.Members(k).EndNode.x * 1000), 6)
                                zk = Math.Round((myPanel.LeftArm.Members(k).EndNode.z * 1000), 6)

                                ' Arm members are drawn when UCase(Surface) contains
                                ' GetCachedString780. dbl_mult 2 writes the member and its
                                ' x-mirror, each with a name; dbl_mult 1 writes it once.
                                If (InStr(UCase(SectionName), StringTable.GetCachedString780())) Then
                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.LeftArm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                    If dbl_mult = 2 Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftArm.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-1 * xj + -1 * xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -1 * xk - -1 * xj), myPanel.LeftArm.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -1 * xj, zj, -1 * xk, zk))
                                        If IsClearance = True Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -xj - 50000, zj, -xk - 50000, zk))
                                        End If
                                    ElseIf dbl_mult = 1 Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftArm.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                        If IsClearance = True Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                        End If
                                    End If
                                End If

                                ' An arm whose IsInverted differs from IsReversed draws the
                                ' current panel's secondary members. This happens on the member
                                ' whose Surface is GetCachedString781 for an inverted arm, or
                                ' GetCachedString782 otherwise. Not binds before And, and And
                                ' before Or, so the outer test is the exclusive-or of the two
                                ' flags.
                                If myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed Then
                                    ' Only the first qualifying member draws; after that the panel
                                    ' is recorded and later members skip this branch.
                                    If Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID) Then
                                        If myPanel.LeftArm.IsInverted And SectionName = StringTable.GetCachedString781() Or Not myPanel.LeftArm.IsInverted And SectionName = StringTable.GetCachedString782() Then

                                            ' The current panel fills the front and left slots.
                                            ' The other slots take the panel above when that
                                            ' panel's arm flags match, and then the current panel
                                            ' when its own arm's flags differ, so the current
                                            ' panel wins when both apply.
                                            FrontPanel = _slopes(j).panels(i)
                                            SameLeftPanel = _slopes(j).panels(i)

                                            SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                            If MirrorUPanel.WithRightCrossArm AndAlso Not (MirrorUPanel.RightArm.IsInverted And Not MirrorUPanel.RightArm.IsReversed Or Not MirrorUPanel.RightArm.IsInverted And MirrorUPanel.RightArm.IsReversed) Then
                                                SameRightPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithRightCrossArm AndAlso (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                                SameRightPanel = _slopes(j).panels(i)
                                            End If
                                            If MirrorUPanel.WithBackCrossArm AndAlso Not (MirrorUPanel.BackArm.IsInverted And Not MirrorUPanel.BackArm.IsReversed Or Not MirrorUPanel.BackArm.IsInverted And MirrorUPanel.BackArm.IsReversed) Then
                                                SameBackPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithBackCrossArm AndAlso (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                                SameBackPanel = _slopes(j).panels(i)
                                            End If
                                            If MirrorUPanel.WithFrontCrossArm AndAlso Not (MirrorUPanel.FrontArm.IsInverted And Not MirrorUPanel.FrontArm.IsReversed Or Not MirrorUPanel.FrontArm.IsInverted And MirrorUPanel.FrontArm.IsReversed) Then
                                                SameFrontPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithFrontCrossArm AndAlso (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                                SameFrontPanel = _slopes(j).panels(i)
                                            End If
                                            ' Recording the panel stops the exclusive-or branch of
                                            ' this arm and of the other arms from drawing again
                                            ' for this panel.
                                            dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()

                                            If ExportOptions.OverLappingPanel < IPView Then
                                                ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                            End If
                                            ' Drawn under the GetText246 tag at the current
                                            ' IPView. The normal call passes 0 as the counter; the
                                            ' clearance copy passes IPView.
                                            WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                            If blnCharAdded = True Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                            IPView = IPView + 1

                                        End If
                                    End If
                                ElseIf ((InStr(FrontPanel.PanelType, StringTable.GetText168()) = 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(MirrorPanel?.PanelID)) Or (InStr(FrontPanel.PanelType, StringTable.GetText168()) <> 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID))) AndAlso (Not myPanel.LeftArm.IsReversed And SectionName = StringTable.GetCachedString782() Or myPanel.LeftArm.IsReversed And SectionName = StringTable.GetCachedString781()) Then

                                    ' The previous panel becomes FrontPanel: a placeholder for the
                                    ' very first panel, the top panel of the previous slope (found
                                    ' with nPanels), or the panel just below.
                                    If j = 0 And i = 0 Then
                                        FrontPanel = New Panel(0, StringTable.GetText173())
                                    ElseIf j <> 0 And i = 0 Then
                                        FrontPanel = _slopes(j - 1).panels(_slopes(j - 1).nPanels - 1)
                                    Else
                                        FrontPanel = _slopes(j).panels(i - 1)
                                    End If
                                    ' Roles are swapped compared with the branch above: the
                                    ' current panel fills a slot when its arm's flags match, and
                                    ' the previous panel when its arm's flags differ.
                                    SameLeftPanel = _slopes(j).panels(i)

                                    SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                    If myPanel.WithRightCrossArm AndAlso Not (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                        SameRightPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithRightCrossArm AndAlso (FrontPanel.RightArm.IsInverted And Not FrontPanel.RightArm.IsReversed Or Not FrontPanel.RightArm.IsInverted And FrontPanel.RightArm.IsReversed) Then
                                        SameRightPanel = FrontPanel
                                    End If
                                    If myPanel.WithBackCrossArm AndAlso Not (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                        SameBackPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithBackCrossArm AndAlso (FrontPanel.BackArm.IsInverted And Not FrontPanel.BackArm.IsReversed Or Not FrontPanel.BackArm.IsInverted And FrontPanel.BackArm.IsReversed) Then
                                        SameBackPanel = FrontPanel
                                    End If
                                    If myPanel.WithFrontCrossArm AndAlso Not (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                        SameFrontPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithFrontCrossArm AndAlso (FrontPanel.FrontArm.IsInverted And Not FrontPanel.FrontArm.IsReversed Or Not FrontPanel.FrontArm.IsInverted And FrontPanel.FrontArm.IsReversed) Then
                                        SameFrontPanel = FrontPanel
                                    End If
                                    ' Records the panel above when its PanelType is not Nothing,
                                    ' otherwise the previous panel, so that panel's own
                                    ' secondary-member check skips this shared set later.
                                    dictSecondaryMemberAdded((If(MirrorUPanel.PanelType IsNot Nothing, MirrorUPanel, FrontPanel)).PanelID) = StringTable.GetCachedString779()

                                    If ExportOptions.OverLappingPanel < IPView Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    If blnCharAdded = True Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                    IPView = IPView + 1

                                End If

                            Next k
                            ' Arms whose PanelType contains CachedText571 get vertical records
                            ' left of NodeMB. Inverted arms run from node 3 to node 4, plus node 1
                            ' to node 4 when those heights differ. Other arms run node 0 to node 3
                            ' when those heights differ, then node 3 to node 4. IsReversed swaps
                            ' the order within each pair.
                            If InStr(myPanel.LeftArm.PanelType, StringTable.CachedText571()) Then

                                If myPanel.LeftArm.IsInverted = True Then
                                    xj = Math.Round((myPanel.LeftArm.BasicNodes(3).x * 1000), 6)
                                    zj = Math.Round((myPanel.LeftArm.BasicNodes(3).z * 1000), 6)
                                    xk = Math.Round((myPanel.LeftArm.BasicNodes(4).x * 1000), 6)
                                    zk = Math.Round((myPanel.LeftArm.BasicNodes(4).z * 1000), 6)

                                    ' Node 1 supplies the extra point for inverted arms.
                                    xb = Math.Round((myPanel.LeftArm.BasicNodes(1).x * 1000), 6)
                                    zb = Math.Round((myPanel.LeftArm.BasicNodes(1).z * 1000), 6)

                                    If myPanel.LeftArm.IsReversed = True Then
                                        WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zk, NodeMB.x * 1000 - 2000, zj, 1000, xk, xj, 1, True, False, StringTable.CachedText493())
                                    Else
                                        WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zj, NodeMB.x * 1000 - 2000, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                                    End If

                                    ' The extra record is left out when node 1 and node 4 share a
                                    ' height, which would give it zero length.
                                    If zb <> zk Then
                                        If myPanel.LeftArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zb, NodeMB.x * 1000 - 2000, zk, 1000, xb, xk, 1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zk, NodeMB.x * 1000 - 2000, zb, 1000, xk, xb, 1, True, False, StringTable.CachedText493())
                                        End If
                                    End If
                                Else
                                    ' For non-inverted arms the extra point is node 0, and it is
                                    ' compared with node 3's height.
                                    xb = Math.Round((myPanel.LeftArm.BasicNodes(0).x * 1000), 6)
                                    zb = Math.Round((myPanel.LeftArm.BasicNodes(0).z * 1000), 6)
                                    xj = Math.Round((myPanel.LeftArm.BasicNodes(3).x * 1000), 6)
                                    zj = Math.Round((myPanel.LeftArm.BasicNodes(3).z * 1000), 6)
                                    xk = Math.Round((myPanel.LeftArm.BasicNodes(4).x * 1000), 6)
                                    zk = Math.Round((myPanel.LeftArm.BasicNodes(4).z * 1000), 6)
                                    If zb <> zj Then
                                        If myPanel.LeftArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zj, NodeMB.x * 1000 - 2000, zb, 1000, xj, xb, 1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zb, NodeMB.x * 1000 - 2000, zj, 1000, xb, xj, 1, True, False, StringTable.CachedText493())
                                        End If
                                    End If

                                    If myPanel.LeftArm.IsReversed = True Then
                                        WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zk, NodeMB.x * 1000 - 2000, zj, 1000, xk, xj, 1, True, False, StringTable.CachedText493())
                                    Else
                                        WritePanelLabels(srSplit, NodeMB.x * 1000 - 2000, zj, NodeMB.x * 1000 - 2000, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                                    End If
                                End If
                            End If
                            ' Each arm view puts the panel in the left slot; SameArm adds a
                            ' right-slot call under the next number.
                            For k = 0 To myPanel.LeftArm.Views.Count - 1

                                If ExportOptions.OverLappingPanel < IPView Then
                                    ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                End If
                                WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                IPView = IPView + 1
                                If myPanel.LeftArm.SameArm = True Then
                                    If ExportOptions.OverLappingPanel < IPView Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    IPView = IPView + 1
                                End If
                            Next k
                            ' LeftIP_Arm members are drawn whole, and the test is a case-sensitive
                            ' InStr on CachedText442 rather than the UCase test used for IP and
                            ' arm members.
                            If myPanel.LeftIP_Arm IsNot Nothing Then

                                For k = 0 To myPanel.LeftIP_Arm.Members.Count - 1

                                    dbl_mult = myPanel.LeftIP_Arm.Members(k).MultFactor
                                    xj = Math.Round((myPanel.LeftIP_Arm.Members(k).StartNode.x * 1000), 6)
                                    zj = Math.Round((myPanel.LeftIP_Arm.Members(k).StartNode.z * 1000), 6)
                                    xk = Math.Round((myPanel.LeftIP_Arm.Members(k).EndNode.x * 1000), 6)
                                    zk = Math.Round((myPanel.LeftIP_Arm.Members(k).EndNode.z * 1000), 6)

                                    If InStr(myPanel.LeftIP_Arm.Members(k).Surface, StringTable.CachedText442()) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.LeftIP_Arm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())

                                        ' dbl_mult 2 writes the member and its mirror, each with a
                                        ' name, inside the CachedText383 direction test. dbl_mult
                                        ' 1 writes it once only when that same test passes.
                                        If dbl_mult = 2 Then

                                            If myPanel.LeftIP_Arm.Members(k).MemDirection <> StringTable.CachedText383() Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftIP_Arm.Members(k).GroupName))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-1 * xj + -1 * xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -1 * xk - -1 * xj), myPanel.LeftIP_Arm.Members(k).GroupName))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -1 * xj, zj, -1 * xk, zk))
                                                If IsClearance = True Then
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -xj - 50000, zj, -xk - 50000, zk))
                                                End If
                                            End If

                                        ElseIf dbl_mult = 1 AndAlso myPanel.LeftIP_Arm.Members(k).MemDirection <> StringTable.CachedText383() Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.LeftIP_Arm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            End If
                                        End If

                                    End If

                                Next k
                                ' Outline records like those for LeftIP, taken from LeftIP_Arm's
                                ' basic nodes 0 and 1.
                                xj = Math.Round((myPanel.LeftIP_Arm.BasicNodes(0).x * 1000), 6)
                                zj = Math.Round((myPanel.LeftIP_Arm.BasicNodes(0).z * 1000), 6)
                                xk = Math.Round((myPanel.LeftIP_Arm.BasicNodes(1).x * 1000), 6)
                                zk = Math.Round((myPanel.LeftIP_Arm.BasicNodes(1).z * 1000), 6)
                                WritePanelLabels(srSplit, If(xj < xk, xj, xk) - 2000, zj, If(xj < xk, xj, xk) - 2000, zk, 1000, xj, xk, 1, True, False, StringTable.CachedText493())
                                WritePanelLabels(srSplit, xk, zk + 1000, 0D, zk + 1000, -500, zk, zk, 1, False, False, StringTable.CachedText493())

                                ' LeftIP_Arm views use GetCachedString783 as the tag; SameIP_Arm
                                ' adds a third-slot call.
                                For k = 0 To myPanel.LeftIP_Arm.Views.Count - 1

                                    If ExportOptions.OverLappingPanel < IPView Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                    IPView = IPView + 1
                                    If myPanel.LeftIP_Arm.SameIP_Arm = True Then
                                        If ExportOptions.OverLappingPanel < IPView Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.LeftIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                        IPView = IPView + 1
                                    End If
                                Next k
                            End If
                        End If

                        ' NodeMB.x × 1000 + 2000 puts the right arm's records on the side opposite
                        ' the left arm's.
                        If myPanel.WithRightCrossArm = True Then

                            Dim NodeMB As Pat_Node = myPanel.RightArm.BasicNodes(2)

                            ' When the left arm has SameArm, the right arm's members, records and
                            ' views are skipped, because the left arm's views already made the
                            ' right-slot call. RightIP_Arm below is handled either way.
                            If myPanel.WithLeftCrossArm = False OrElse myPanel.LeftArm.SameArm = False Then
                                For k = 0 To myPanel.RightArm.Members.Count - 1

                                    SectionName = myPanel.RightArm.Members(k).Surface
                                    dbl_mult = myPanel.RightArm.Members(k).MultFactor
                                    xj = Math.Round((myPanel.RightArm.Members(k).StartNode.x * 1000), 6)
                                    zj = Math.Round((myPanel.RightArm.Members(k).StartNode.z * 1000), 6)
                                    xk = Math.Round((myPanel.RightArm.Members(k).EndNode.x * 1000), 6)
                                    zk = Math.Round((myPanel.RightArm.Members(k).EndNode.z * 1000), 6)

                                    If (InStr(UCase(SectionName), StringTable.GetCachedString780())) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.RightArm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())

                                        If dbl_mult = 2 Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.RightArm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-1 * xj + -1 * xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -1 * xk - -1 * xj), myPanel.RightArm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -1 * xj, zj, -1 * xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -xj - 50000, zj, -xk - 50000, zk))
                                            End If
                                        ElseIf dbl_mult = 1 Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.RightArm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            End If
                                        End If
                                    End If

                                    ' Same neighbour rules as for the left arm, with the current
                                    ' panel fixed in the right slot instead of the left.
                                    If myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed Then

                                        If Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID) Then
                                            If myPanel.RightArm.IsInverted And SectionName = StringTable.GetCachedString781() Or Not myPanel.RightArm.IsInverted And SectionName = StringTable.GetCachedString782() Then

                                                FrontPanel = _slopes(j).panels(i)
                                                ' Left, back and front slots start empty and are
                                                ' filled from the panel above or the current panel
                                                ' by the tests that follow.
                                                SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = _slopes(j).panels(i) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                                If MirrorUPanel.WithLeftCrossArm AndAlso Not (MirrorUPanel.LeftArm.IsInverted And Not MirrorUPanel.LeftArm.IsReversed Or Not MirrorUPanel.LeftArm.IsInverted And MirrorUPanel.LeftArm.IsReversed) Then
                                                    SameLeftPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithLeftCrossArm AndAlso (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                                    SameLeftPanel = _slopes(j).panels(i)
                                                End If
                                                If MirrorUPanel.WithBackCrossArm AndAlso Not (MirrorUPanel.BackArm.IsInverted And Not MirrorUPanel.BackArm.IsReversed Or Not MirrorUPanel.BackArm.IsInverted And MirrorUPanel.BackArm.IsReversed) Then
                                                    SameBackPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithBackCrossArm AndAlso (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                                    SameBackPanel = _slopes(j).panels(i)
                                                End If
                                                If MirrorUPanel.WithFrontCrossArm AndAlso Not (MirrorUPanel.FrontArm.IsInverted And Not MirrorUPanel.FrontArm.IsReversed Or Not MirrorUPanel.FrontArm.IsInverted And MirrorUPanel.FrontArm.IsReversed) Then
                                                    SameFrontPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithFrontCrossArm AndAlso (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                                    SameFrontPanel = _slopes(j).panels(i)
                                                End If
                                                dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()

                                                If (ExportOptions.OverLappingPanel < IPView) Then
                                                    ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                                End If
                                                WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                                If blnCharAdded Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                                IPView = IPView + 1

                                            End If
                                        End If
                                    ElseIf ((InStr(FrontPanel.PanelType, StringTable.GetText168()) = 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(MirrorPanel?.PanelID)) Or (InStr(FrontPanel.PanelType, StringTable.GetText168()) <> 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID))) AndAlso (Not myPanel.RightArm.IsReversed And SectionName = StringTable.GetCachedString782() Or myPanel.RightArm.IsReversed And SectionName = StringTable.GetCachedString781()) Then

                                        ' The previous panel is chosen here exactly as in the
                                        ' left-arm branch.
                                        If j = 0 And i = 0 Then
                                            FrontPanel = New Panel(0, StringTable.GetText173())
                                        ElseIf j <> 0 And i = 0 Then
                                            FrontPanel = _slopes(j - 1).panels(_slopes(j - 1).nPanels - 1)
                                        Else
                                            FrontPanel = _slopes(j).panels(i - 1)
                                        End If
                                        SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = _slopes(j).panels(i) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                        If myPanel.WithLeftCrossArm AndAlso Not (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                            SameLeftPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithLeftCrossArm AndAlso (FrontPanel.LeftArm.IsInverted And Not FrontPanel.LeftArm.IsReversed Or Not FrontPanel.LeftArm.IsInverted And FrontPanel.LeftArm.IsReversed) Then
                                            SameLeftPanel = FrontPanel
                                        End If
                                        If myPanel.WithBackCrossArm AndAlso Not (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                            SameBackPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithBackCrossArm AndAlso (FrontPanel.BackArm.IsInverted And Not FrontPanel.BackArm.IsReversed Or Not FrontPanel.BackArm.IsInverted And FrontPanel.BackArm.IsReversed) Then
                                            SameBackPanel = FrontPanel
                                        End If
                                        If myPanel.WithFrontCrossArm AndAlso Not (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                            SameFrontPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithFrontCrossArm AndAlso (FrontPanel.FrontArm.IsInverted And Not FrontPanel.FrontArm.IsReversed Or Not FrontPanel.FrontArm.IsInverted And FrontPanel.FrontArm.IsReversed) Then
                                            SameFrontPanel = FrontPanel
                                        End If
                                        ' As in the left-arm branch, the record goes to the panel
                                        ' above when its PanelType is set, otherwise to the
                                        ' previous panel.
                                        dictSecondaryMemberAdded((If(MirrorUPanel.PanelType IsNot Nothing, MirrorUPanel, FrontPanel)).PanelID) = StringTable.GetCachedString779()

                                        If (ExportOptions.OverLappingPanel < IPView) Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                        If blnCharAdded Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                        IPView = IPView + 1

                                    End If

                                Next k

                                ' Right-arm vertical records use +2000, -1000 and -1 where the
                                ' left arm uses -2000, 1000 and 1.
                                If InStr(myPanel.RightArm.PanelType, StringTable.CachedText571()) Then

                                    If myPanel.RightArm.IsInverted = True Then

                                        xj = Math.Round((myPanel.RightArm.BasicNodes(3).x * 1000), 6)
                                        zj = Math.Round((myPanel.RightArm.BasicNodes(3).z * 1000), 6)
                                        xk = Math.Round((myPanel.RightArm.BasicNodes(4).x * 1000), 6)
                                        zk = Math.Round((myPanel.RightArm.BasicNodes(4).z * 1000), 6)

                                        ' In the inverted case, xb comes from node 4 and zb from
                                        ' node 1.
                                        xb = Math.Round((myPanel.RightArm.BasicNodes(4).x * 1000), 6)
                                        zb = Math.Round((myPanel.RightArm.BasicNodes(1).z * 1000), 6)
                                        If myPanel.RightArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zk, NodeMB.x * 1000 + 2000, zj, -1000, xk, xj, -1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zj, NodeMB.x * 1000 + 2000, zk, -1000, xj, xk, -1, True, False, StringTable.CachedText493())
                                        End If

                                        If zb <> zk Then
                                            If myPanel.RightArm.IsReversed = True Then
                                                WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zb, NodeMB.x * 1000 + 2000, zk, -1000, xb, xk, -1, True, False, StringTable.CachedText493())
                                            Else
                                                WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zk, NodeMB.x * 1000 + 2000, zb, -1000, xk, xb, -1, True, False, StringTable.CachedText493())
                                            End If
                                        End If
                                    Else

                                        ' In the non-inverted case, xb comes from node 3 and zb
                                        ' from node 0, so the first record spans node 0's height
                                        ' to node 3's at node 3's x.
                                        xb = Math.Round((myPanel.RightArm.BasicNodes(3).x * 1000), 6)
                                        zb = Math.Round((myPanel.RightArm.BasicNodes(0).z * 1000), 6)
                                        xj = Math.Round((myPanel.RightArm.BasicNodes(3).x * 1000), 6)
                                        zj = Math.Round((myPanel.RightArm.BasicNodes(3).z * 1000), 6)
                                        xk = Math.Round((myPanel.RightArm.BasicNodes(4).x * 1000), 6)
                                        zk = Math.Round((myPanel.RightArm.BasicNodes(4).z * 1000), 6)
                                        If zb <> zj Then
                                            If myPanel.RightArm.IsReversed = True Then
                                                WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zj, NodeMB.x * 1000 + 2000, zb, -1000, xj, xb, -1, True, False, StringTable.CachedText493())
                                            Else
                                                WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zb, NodeMB.x * 1000 + 2000, zj, -1000, xb, xj, -1, True, False, StringTable.CachedText493())
                                            End If
                                        End If
                                        If myPanel.RightArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zk, NodeMB.x * 1000 + 2000, zj, -1000, xk, xj, -1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, NodeMB.x * 1000 + 2000, zj, NodeMB.x * 1000 + 2000, zk, -1000, xj, xk, -1, True, False, StringTable.CachedText493())
                                        End If
                                    End If
                                End If

                                ' Right-arm views always use the right slot.
                                For k = 0 To myPanel.RightArm.Views.Count - 1

                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.RightArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    IPView = IPView + 1
                                Next k
                            End If

                            ' RightIP_Arm is drawn only when LeftIP_Arm is absent or lacks
                            ' SameIP_Arm; it gets x–z lines without a mirror.
                            If myPanel.RightIP_Arm IsNot Nothing Then
                                If myPanel.LeftIP_Arm Is Nothing OrElse myPanel.LeftIP_Arm.SameIP_Arm = False Then

                                    For k = 0 To myPanel.RightIP_Arm.Members.Count - 1

                                        SectionName = myPanel.RightIP_Arm.Members(k).Surface
                                        xj = Math.Round((myPanel.RightIP_Arm.Members(k).StartNode.x * 1000), 6)
                                        zj = Math.Round((myPanel.RightIP_Arm.Members(k).StartNode.z * 1000), 6)
                                        xk = Math.Round((myPanel.RightIP_Arm.Members(k).EndNode.x * 1000), 6)
                                        zk = Math.Round((myPanel.RightIP_Arm.Members(k).EndNode.z * 1000), 6)

                                        ' The InStr position combined with the Boolean direction
                                        ' test still acts as a test, because True converts to -1.
                                        If (InStr(SectionName, StringTable.CachedText442()) And myPanel.RightIP_Arm.Members(k).MemDirection <> StringTable.CachedText383()) Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.RightIP_Arm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (xj + xk) / 2, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, xk - xj), myPanel.RightIP_Arm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj, zj, xk, zk))
                                            If IsClearance = True Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), xj - 50000, zj, xk - 50000, zk))
                                            End If
                                        End If

                                    Next k

                                    xj = Math.Round((myPanel.RightIP_Arm.BasicNodes(0).x * 1000), 6)
                                    zj = Math.Round((myPanel.RightIP_Arm.BasicNodes(0).z * 1000), 6)
                                    xk = Math.Round((myPanel.RightIP_Arm.BasicNodes(1).x * 1000), 6)
                                    zk = Math.Round((myPanel.RightIP_Arm.BasicNodes(1).z * 1000), 6)
                                    ' Outline 2000 right of the larger x, then a horizontal record
                                    ' from x = 0 to node 1, both with direction -1.
                                    WritePanelLabels(srSplit, If(xj > xk, xj, xk) + 2000, zj, If(xj > xk, xj, xk) + 2000, zk, -1000, xj, xk, -1, True, False, StringTable.CachedText493())
                                    WritePanelLabels(srSplit, 0D, zk + 1000, xk, zk + 1000, -500, zk, zk, -1, False, False, StringTable.CachedText493())

                                    For k = 0 To myPanel.RightIP_Arm.Views.Count - 1

                                        If ExportOptions.OverLappingPanel < IPView Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), myPanel.RightIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                        IPView = IPView + 1
                                    Next k
                                End If
                            End If

                        End If
                        ' Back-arm members use the y–z layout with y negated as it is read. Symm
                        ' GetText164 writes lines at -y and +y, CachedText427 writes only -y, and
                        ' other Symm values write only the class line.
                        If myPanel.WithBackCrossArm = True Then
                            Dim NodeMB As Pat_Node = myPanel.BackArm.BasicNodes(2)

                            For k = 0 To myPanel.BackArm.Members.Count - 1

                                SectionName = myPanel.BackArm.Members(k).Surface
                                yj = -Math.Round((myPanel.BackArm.Members(k).StartNode.y * 1000), 6)
                                zj = Math.Round((myPanel.BackArm.Members(k).StartNode.z * 1000), 6)
                                yk = -Math.Round((myPanel.BackArm.Members(k).EndNode.y * 1000), 6)
                                zk = Math.Round((myPanel.BackArm.Members(k).EndNode.z * 1000), 6)

                                If (InStr(SectionName, StringTable.CachedText442())) Then
                                    srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.BackArm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                    ' yj already holds -y, so yj + offset is the negated position
                                    ' and -yj + offset the original one.
                                    If (myPanel.BackArm.Members(k).Symm = StringTable.GetText164()) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.BackArm.Members(k).GroupName))
                                        ' The second name negates yj and yk back, so its angle
                                        ' uses the original y difference.
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-yj + -yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -yk - -yj), myPanel.BackArm.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))

                                    ElseIf (myPanel.BackArm.Members(k).Symm = StringTable.CachedText427()) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.BackArm.Members(k).GroupName))
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                    End If

                                End If

                                ' Same neighbour rules as for the side arms, with the current
                                ' panel fixed in the back slot.
                                If myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed Then

                                    If Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID) Then
                                        If myPanel.BackArm.IsInverted And SectionName = StringTable.GetCachedString781() Or Not myPanel.BackArm.IsInverted And SectionName = StringTable.GetCachedString782() Then

                                            FrontPanel = _slopes(j).panels(i)
                                            ' Left, right and front slots start empty and are
                                            ' filled from the panel above or the current panel.
                                            SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = _slopes(j).panels(i) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                            If MirrorUPanel.WithLeftCrossArm AndAlso Not (MirrorUPanel.LeftArm.IsInverted And Not MirrorUPanel.LeftArm.IsReversed Or Not MirrorUPanel.LeftArm.IsInverted And MirrorUPanel.LeftArm.IsReversed) Then
                                                SameLeftPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithLeftCrossArm AndAlso (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                                SameLeftPanel = _slopes(j).panels(i)
                                            End If
                                            If MirrorUPanel.WithRightCrossArm AndAlso Not (MirrorUPanel.RightArm.IsInverted And Not MirrorUPanel.RightArm.IsReversed Or Not MirrorUPanel.RightArm.IsInverted And MirrorUPanel.RightArm.IsReversed) Then
                                                SameRightPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithRightCrossArm AndAlso (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                                SameRightPanel = _slopes(j).panels(i)
                                            End If
                                            If MirrorUPanel.WithFrontCrossArm AndAlso Not (MirrorUPanel.FrontArm.IsInverted And Not MirrorUPanel.FrontArm.IsReversed Or Not MirrorUPanel.FrontArm.IsInverted And MirrorUPanel.FrontArm.IsReversed) Then
                                                SameFrontPanel = MirrorUPanel
                                            End If
                                            If myPanel.WithFrontCrossArm AndAlso (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                                SameFrontPanel = _slopes(j).panels(i)
                                            End If
                                            dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()

                                            If (ExportOptions.OverLappingPanel < IPView) Then
                                                ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                            End If
                                            WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                            If blnCharAdded Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                            IPView = IPView + 1

                                        End If
                                    End If
                                ElseIf ((InStr(FrontPanel.PanelType, StringTable.GetText168()) = 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(MirrorPanel?.PanelID)) Or (InStr(FrontPanel.PanelType, StringTable.GetText168()) <> 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID))) AndAlso (Not myPanel.BackArm.IsReversed And SectionName = StringTable.GetCachedString782() Or myPanel.BackArm.IsReversed And SectionName = StringTable.GetCachedString781()) Then

                                    If j = 0 And i = 0 Then
                                        FrontPanel = New Panel(0, StringTable.GetText173())
                                    ElseIf j <> 0 And i = 0 Then
                                        FrontPanel = _slopes(j - 1).panels(_slopes(j - 1).nPanels - 1)
                                    Else
                                        FrontPanel = _slopes(j).panels(i - 1)
                                    End If
                                    ' Swapped-role branch as for the side arms, with the current
                                    ' panel in the back slot.
                                    SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = _slopes(j).panels(i) : SameFrontPanel = New Panel(0, StringTable.GetText173())
                                    If myPanel.WithLeftCrossArm AndAlso Not (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                        SameLeftPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithLeftCrossArm AndAlso (FrontPanel.LeftArm.IsInverted And Not FrontPanel.LeftArm.IsReversed Or Not FrontPanel.LeftArm.IsInverted And FrontPanel.LeftArm.IsReversed) Then
                                        SameLeftPanel = FrontPanel
                                    End If
                                    If myPanel.WithRightCrossArm AndAlso Not (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                        SameRightPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithRightCrossArm AndAlso (FrontPanel.RightArm.IsInverted And Not FrontPanel.RightArm.IsReversed Or Not FrontPanel.RightArm.IsInverted And FrontPanel.RightArm.IsReversed) Then
                                        SameRightPanel = FrontPanel
                                    End If
                                    If myPanel.WithFrontCrossArm AndAlso Not (myPanel.FrontArm.IsInverted And Not myPanel.FrontArm.IsReversed Or Not myPanel.FrontArm.IsInverted And myPanel.FrontArm.IsReversed) Then
                                        SameFrontPanel = _slopes(j).panels(i)
                                    End If
                                    If FrontPanel.WithFrontCrossArm AndAlso (FrontPanel.FrontArm.IsInverted And Not FrontPanel.FrontArm.IsReversed Or Not FrontPanel.FrontArm.IsInverted And FrontPanel.FrontArm.IsReversed) Then
                                        SameFrontPanel = FrontPanel
                                    End If
                                    dictSecondaryMemberAdded((If(MirrorUPanel.PanelType IsNot Nothing, MirrorUPanel, FrontPanel)).PanelID) = StringTable.GetCachedString779()

                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    If blnCharAdded Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                    IPView = IPView + 1

                                End If

                            Next k
                            ' Back-arm vertical records sit at -NodeMB.y × 1000 - 2000 +
                            ' MaxHalfBaseWidthX + MaxHalfBaseWidthY, and every y is shifted by the
                            ' same offset.
                            If InStr(myPanel.BackArm.PanelType, StringTable.CachedText571()) Then

                                If myPanel.BackArm.IsInverted = True Then

                                    yj = -Math.Round((myPanel.BackArm.BasicNodes(3).y * 1000), 6)
                                    zj = Math.Round((myPanel.BackArm.BasicNodes(3).z * 1000), 6)
                                    yk = -Math.Round((myPanel.BackArm.BasicNodes(4).y * 1000), 6)
                                    zk = Math.Round((myPanel.BackArm.BasicNodes(4).z * 1000), 6)

                                    ' Node 1 supplies the extra point for inverted back arms, as
                                    ' for the left arm.
                                    yb = -Math.Round((myPanel.BackArm.BasicNodes(1).y * 1000), 6)
                                    zb = Math.Round((myPanel.BackArm.BasicNodes(1).z * 1000), 6)
                                    If myPanel.BackArm.IsReversed = True Then
                                        ' With NodeMB.y = -0.5 and an offset of 6600, the column
                                        ' is 500 - 2000 + 6600 = 5100.
                                        WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                    Else
                                        WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, 1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                    End If

                                    ' The extra record is left out when node 1 and node 4 share a
                                    ' height.
                                    If zb <> zk Then
                                        If myPanel.BackArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, 1000, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                        End If
                                    End If
                                Else
                                    ' Non-inverted back arms take node 0 as the extra point.
                                    yb = -Math.Round((myPanel.BackArm.BasicNodes(0).y * 1000), 6)
                                    zb = Math.Round((myPanel.BackArm.BasicNodes(0).z * 1000), 6)
                                    yj = -Math.Round((myPanel.BackArm.BasicNodes(3).y * 1000), 6)
                                    zj = Math.Round((myPanel.BackArm.BasicNodes(3).z * 1000), 6)
                                    yk = -Math.Round((myPanel.BackArm.BasicNodes(4).y * 1000), 6)
                                    zk = Math.Round((myPanel.BackArm.BasicNodes(4).z * 1000), 6)
                                    If zb <> zj Then
                                        If myPanel.BackArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, 1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, 1000, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                        End If
                                    End If

                                    If myPanel.BackArm.IsReversed = True Then
                                        WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                    Else
                                        WritePanelLabels(srSplit, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, 1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                    End If
                                End If
                            End If
                            ' Back-arm views use the fourth slot; SameArm adds a fifth-slot call.
                            For k = 0 To myPanel.BackArm.Views.Count - 1

                                If (ExportOptions.OverLappingPanel < IPView) Then
                                    ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                End If
                                WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), myPanel.BackArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                IPView = IPView + 1
                                ' With SameArm the panel goes in the fifth slot, which is why the
                                ' front arm skips itself further down.
                                If myPanel.BackArm.SameArm = True Then
                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), myPanel.BackArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    IPView = IPView + 1
                                End If
                            Next k
                            ' BackIP_Arm uses the back-arm Symm rules, but only for a MemDirection
                            ' other than CachedText383.
                            If myPanel.BackIP_Arm IsNot Nothing Then

                                For k = 0 To myPanel.BackIP_Arm.Members.Count - 1

                                    yj = -Math.Round((myPanel.BackIP_Arm.Members(k).StartNode.y * 1000), 6)
                                    zj = Math.Round((myPanel.BackIP_Arm.Members(k).StartNode.z * 1000), 6)
                                    yk = -Math.Round((myPanel.BackIP_Arm.Members(k).EndNode.y * 1000), 6)
                                    zk = Math.Round((myPanel.BackIP_Arm.Members(k).EndNode.z * 1000), 6)

                                    If InStr(myPanel.BackIP_Arm.Members(k).Surface, StringTable.CachedText442()) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.BackIP_Arm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                        If (myPanel.BackIP_Arm.Members(k).Symm = StringTable.GetText164()) Then
                                            If (myPanel.BackIP_Arm.Members(k).MemDirection <> StringTable.CachedText383()) Then
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.BackIP_Arm.Members(k).GroupName))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (-yj + -yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, -yk - -yj), myPanel.BackIP_Arm.Members(k).GroupName))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                                srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), -yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                            End If
                                        ElseIf (myPanel.BackIP_Arm.Members(k).Symm = StringTable.CachedText427()) AndAlso (myPanel.BackIP_Arm.Members(k).MemDirection <> StringTable.CachedText383()) Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.BackIP_Arm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                        End If

                                    End If

                                Next k
                                yj = -Math.Round((myPanel.BackIP_Arm.BasicNodes(0).y * 1000), 6)
                                zj = Math.Round((myPanel.BackIP_Arm.BasicNodes(0).z * 1000), 6)
                                yk = -Math.Round((myPanel.BackIP_Arm.BasicNodes(1).y * 1000), 6)
                                zk = Math.Round((myPanel.BackIP_Arm.BasicNodes(1).z * 1000), 6)

                                ' A vertical record 2000 left of the larger negated y, then a
                                ' horizontal one 1000 above node 1, from its position to
                                ' MaxHalfBaseWidthX + MaxHalfBaseWidthY.
                                WritePanelLabels(srSplit, If(yj > yk, yj, yk) - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, If(yj > yk, yj, yk) - 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, 1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, 1, True, False, StringTable.CachedText493())
                                WritePanelLabels(srSplit, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk + 1000, MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk + 1000, -500, zk, zk, 1, False, False, StringTable.CachedText493())

                                For k = 0 To myPanel.BackIP_Arm.Views.Count - 1

                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), New Panel(0, StringTable.GetText173()), myPanel.BackIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                    IPView = IPView + 1
                                    If myPanel.BackIP_Arm.SameIP_Arm = True Then
                                        If (ExportOptions.OverLappingPanel < IPView) Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), myPanel.BackIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                        IPView = IPView + 1
                                    End If
                                Next k
                            End If
                        End If

                        ' NodeMB places front-arm records at -NodeMB.y × 1000 + 2000 plus the
                        ' offset, across from the back arm.
                        If myPanel.WithFrontCrossArm = True Then
                            Dim NodeMB As Pat_Node = myPanel.FrontArm.BasicNodes(2)

                            ' Skipped when the back arm has SameArm, whose views already made the
                            ' fifth-slot call.
                            If myPanel.WithBackCrossArm = False OrElse myPanel.BackArm.SameArm = False Then

                                For k = 0 To myPanel.FrontArm.Members.Count - 1

                                    SectionName = myPanel.FrontArm.Members(k).Surface
                                    yj = -Math.Round((myPanel.FrontArm.Members(k).StartNode.y * 1000), 6)
                                    zj = Math.Round((myPanel.FrontArm.Members(k).StartNode.z * 1000), 6)
                                    yk = -Math.Round((myPanel.FrontArm.Members(k).EndNode.y * 1000), 6)
                                    zk = Math.Round((myPanel.FrontArm.Members(k).EndNode.z * 1000), 6)

                                    If (InStr(SectionName, StringTable.CachedText442())) Then
                                        srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.FrontArm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())

                                        ' Front-arm members are drawn only when Symm is
                                        ' CachedText427, at negated y.
                                        If (myPanel.FrontArm.Members(k).Symm = StringTable.CachedText427()) Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.FrontArm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                        End If

                                    End If
                                    ' Same neighbour rules, with the current panel fixed in the
                                    ' fifth slot.
                                    If ((myPanel.FrontArm.IsInverted) And (Not myPanel.FrontArm.IsReversed)) Or ((Not myPanel.FrontArm.IsInverted) And (myPanel.FrontArm.IsReversed)) Then

                                        If Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID) Then
                                            If (myPanel.FrontArm.IsInverted And (SectionName = StringTable.GetCachedString781())) Or ((Not myPanel.FrontArm.IsInverted) And (SectionName = StringTable.GetCachedString782())) Then

                                                FrontPanel = _slopes(j).panels(i)
                                                ' Left, right and back slots start empty and are
                                                ' filled from the panel above or the current panel.
                                                SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = _slopes(j).panels(i)
                                                If MirrorUPanel.WithLeftCrossArm AndAlso Not (MirrorUPanel.LeftArm.IsInverted And Not MirrorUPanel.LeftArm.IsReversed Or Not MirrorUPanel.LeftArm.IsInverted And MirrorUPanel.LeftArm.IsReversed) Then
                                                    SameLeftPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithLeftCrossArm AndAlso (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                                    SameLeftPanel = _slopes(j).panels(i)
                                                End If
                                                If MirrorUPanel.WithRightCrossArm AndAlso Not (MirrorUPanel.RightArm.IsInverted And Not MirrorUPanel.RightArm.IsReversed Or Not MirrorUPanel.RightArm.IsInverted And MirrorUPanel.RightArm.IsReversed) Then
                                                    SameRightPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithRightCrossArm AndAlso (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                                    SameRightPanel = _slopes(j).panels(i)
                                                End If
                                                If MirrorUPanel.WithBackCrossArm AndAlso Not (MirrorUPanel.BackArm.IsInverted And Not MirrorUPanel.BackArm.IsReversed Or Not MirrorUPanel.BackArm.IsInverted And MirrorUPanel.BackArm.IsReversed) Then
                                                    SameBackPanel = MirrorUPanel
                                                End If
                                                If myPanel.WithBackCrossArm AndAlso (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                                    SameBackPanel = _slopes(j).panels(i)
                                                End If

                                                dictSecondaryMemberAdded(myPanel.PanelID) = StringTable.GetCachedString779()

                                                If (ExportOptions.OverLappingPanel < IPView) Then
                                                    ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                                End If
                                                WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                                If blnCharAdded = True Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                                IPView = IPView + 1
                                            End If
                                        End If
                                    ElseIf ((InStr(FrontPanel.PanelType, StringTable.GetText168()) = 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(MirrorPanel?.PanelID)) Or (InStr(FrontPanel.PanelType, StringTable.GetText168()) <> 0 AndAlso Not dictSecondaryMemberAdded.ContainsKey(myPanel.PanelID))) AndAlso (Not myPanel.FrontArm.IsReversed And SectionName = StringTable.GetCachedString782() Or myPanel.FrontArm.IsReversed And SectionName = StringTable.GetCachedString781()) Then

                                        If j = 0 And i = 0 Then
                                            FrontPanel = New Panel(0, StringTable.GetText173())
                                        ElseIf j <> 0 And i = 0 Then
                                            FrontPanel = _slopes(j - 1).panels(_slopes(j - 1).nPanels - 1)
                                        Else
                                            FrontPanel = _slopes(j).panels(i - 1)
                                        End If
                                        ' Swapped-role branch, with the current panel in the fifth
                                        ' slot.
                                        SameLeftPanel = New Panel(0, StringTable.GetText173()) : SameRightPanel = New Panel(0, StringTable.GetText173()) : SameBackPanel = New Panel(0, StringTable.GetText173()) : SameFrontPanel = _slopes(j).panels(i)

                                        If myPanel.WithLeftCrossArm AndAlso Not (myPanel.LeftArm.IsInverted And Not myPanel.LeftArm.IsReversed Or Not myPanel.LeftArm.IsInverted And myPanel.LeftArm.IsReversed) Then
                                            SameLeftPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithLeftCrossArm AndAlso (FrontPanel.LeftArm.IsInverted And Not FrontPanel.LeftArm.IsReversed Or Not FrontPanel.LeftArm.IsInverted And FrontPanel.LeftArm.IsReversed) Then
                                            SameLeftPanel = FrontPanel
                                        End If
                                        If myPanel.WithRightCrossArm AndAlso Not (myPanel.RightArm.IsInverted And Not myPanel.RightArm.IsReversed Or Not myPanel.RightArm.IsInverted And myPanel.RightArm.IsReversed) Then
                                            SameRightPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithRightCrossArm AndAlso (FrontPanel.RightArm.IsInverted And Not FrontPanel.RightArm.IsReversed Or Not FrontPanel.RightArm.IsInverted And FrontPanel.RightArm.IsReversed) Then
                                            SameRightPanel = FrontPanel
                                        End If
                                        If myPanel.WithBackCrossArm AndAlso Not (myPanel.BackArm.IsInverted And Not myPanel.BackArm.IsReversed Or Not myPanel.BackArm.IsInverted And myPanel.BackArm.IsReversed) Then
                                            SameBackPanel = _slopes(j).panels(i)
                                        End If
                                        If FrontPanel.WithBackCrossArm AndAlso (FrontPanel.BackArm.IsInverted And Not FrontPanel.BackArm.IsReversed Or Not FrontPanel.BackArm.IsInverted And FrontPanel.BackArm.IsReversed) Then
                                            SameBackPanel = FrontPanel
                                        End If
                                        dictSecondaryMemberAdded((If(MirrorUPanel.PanelType IsNot Nothing, MirrorUPanel, FrontPanel)).PanelID) = StringTable.GetCachedString779()

                                        If (ExportOptions.OverLappingPanel < IPView) Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                        If blnCharAdded = True Then WritePanelInternalMembers(FrontPanel, SameLeftPanel, SameRightPanel, SameBackPanel, SameFrontPanel, StringTable.GetText246(), IPView, srSplit, StringTable.GetText0(), IPView, -50000D, True)
                                        IPView = IPView + 1

                                    End If

                                Next k

                                ' Front-arm vertical records use +2000, -1000 and -1, where the
                                ' back arm uses -2000, 1000 and 1.
                                If InStr(myPanel.FrontArm.PanelType, StringTable.CachedText571()) Then

                                    If myPanel.FrontArm.IsInverted = True Then
                                        yj = -Math.Round((myPanel.FrontArm.BasicNodes(3).y * 1000), 6)
                                        zj = Math.Round((myPanel.FrontArm.BasicNodes(3).z * 1000), 6)
                                        yk = -Math.Round((myPanel.FrontArm.BasicNodes(4).y * 1000), 6)
                                        zk = Math.Round((myPanel.FrontArm.BasicNodes(4).z * 1000), 6)

                                        ' In the inverted case, yb comes from node 4's y and zb
                                        ' from node 1's z.
                                        yb = -Math.Round((myPanel.FrontArm.BasicNodes(4).y * 1000), 6)
                                        zb = Math.Round((myPanel.FrontArm.BasicNodes(1).z * 1000), 6)
                                        If myPanel.FrontArm.IsReversed = True Then
                                            ' With NodeMB.y = -0.5 and an offset of 6600, the
                                            ' column is 500 + 2000 + 6600 = 9100.
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                        End If

                                        If zb <> zk Then
                                            If myPanel.FrontArm.IsReversed = True Then
                                                WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -1000, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                            Else
                                                WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                            End If
                                        End If
                                    Else
                                        ' In the non-inverted case, yb and yj both come from node
                                        ' 3, and zb from node 0.
                                        yb = -Math.Round((myPanel.FrontArm.BasicNodes(3).y * 1000), 6)
                                        zb = Math.Round((myPanel.FrontArm.BasicNodes(0).z * 1000), 6)
                                        yj = -Math.Round((myPanel.FrontArm.BasicNodes(3).y * 1000), 6)
                                        zj = Math.Round((myPanel.FrontArm.BasicNodes(3).z * 1000), 6)
                                        yk = -Math.Round((myPanel.FrontArm.BasicNodes(4).y * 1000), 6)
                                        zk = Math.Round((myPanel.FrontArm.BasicNodes(4).z * 1000), 6)
                                        If zb <> zj Then
                                            If myPanel.FrontArm.IsReversed = True Then
                                                WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                            Else
                                                WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zb, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -1000, yb + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                            End If
                                        End If

                                        If myPanel.FrontArm.IsReversed = True Then
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                        Else
                                            WritePanelLabels(srSplit, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, -NodeMB.y * 1000 + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())
                                        End If
                                    End If
                                End If
                                ' Front-arm views always use the fifth slot.
                                For k = 0 To myPanel.FrontArm.Views.Count - 1

                                    If (ExportOptions.OverLappingPanel < IPView) Then
                                        ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                    End If
                                    WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), myPanel.FrontArm.Views(k).SNum, IPView, srSplit, StringTable.GetText0(), 0, 0D, False)
                                    IPView = IPView + 1
                                Next k
                            End If

                            ' FrontIP_Arm is drawn only when BackIP_Arm is absent or lacks
                            ' SameIP_Arm; it gets a single line at negated y for a MemDirection
                            ' other than CachedText383.
                            If myPanel.FrontIP_Arm IsNot Nothing Then
                                If myPanel.BackIP_Arm Is Nothing OrElse myPanel.BackIP_Arm.SameIP_Arm = False Then
                                    For k = 0 To myPanel.FrontIP_Arm.Members.Count - 1

                                        SectionName = myPanel.FrontIP_Arm.Members(k).Surface
                                        yj = -Math.Round((myPanel.FrontIP_Arm.Members(k).StartNode.y * 1000), 6)
                                        zj = Math.Round((myPanel.FrontIP_Arm.Members(k).StartNode.z * 1000), 6)
                                        yk = -Math.Round((myPanel.FrontIP_Arm.Members(k).EndNode.y * 1000), 6)
                                        zk = Math.Round((myPanel.FrontIP_Arm.Members(k).EndNode.z * 1000), 6)

                                        ' The InStr position combined with the direction test
                                        ' works as a test for the same reason as in the other
                                        ' IP_Arm blocks.
                                        If (InStr(SectionName, StringTable.CachedText442()) And myPanel.FrontIP_Arm.Members(k).MemDirection <> StringTable.CachedText383()) Then
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString758(), (StringTable.GetCachedString752() & myPanel.FrontIP_Arm.Members(k).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0()))) & StringTable.GetCachedString756())
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString776(), (yj + yk) / 2 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, (zj + zk) / 2, Pat_Math.GetSlopeAngleDegrees(zk - zj, yk - yj), myPanel.FrontIP_Arm.Members(k).GroupName))
                                            srSplit.WriteLine(String.Format(StringTable.GetCachedString768(), yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk))
                                        End If

                                    Next k
                                    yj = -Math.Round((myPanel.FrontIP_Arm.BasicNodes(0).y * 1000), 6)
                                    zj = Math.Round((myPanel.FrontIP_Arm.BasicNodes(0).z * 1000), 6)
                                    yk = -Math.Round((myPanel.FrontIP_Arm.BasicNodes(1).y * 1000), 6)
                                    zk = Math.Round((myPanel.FrontIP_Arm.BasicNodes(1).z * 1000), 6)
                                    ' A vertical record 2000 right of the smaller negated y, with
                                    ' -1000 and -1.
                                    WritePanelLabels(srSplit, If(yj < yk, yj, yk) + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zj, If(yj < yk, yj, yk) + 2000 + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk, -1000, yj + MaxHalfBaseWidthX + MaxHalfBaseWidthY, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, -1, True, False, StringTable.CachedText493())

                                    ' A horizontal record 1000 above node 1, from
                                    ' MaxHalfBaseWidthX + MaxHalfBaseWidthY to node 1's position.
                                    WritePanelLabels(srSplit, MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk + 1000, yk + MaxHalfBaseWidthX + MaxHalfBaseWidthY, zk + 1000, -500, zk, zk, -1, False, False, StringTable.CachedText493())

                                    For k = 0 To myPanel.FrontIP_Arm.Views.Count - 1

                                        If (ExportOptions.OverLappingPanel < IPView) Then
                                            ExportOptions.OverLappingPanel = ExportOptions.OverLappingPanel + 1
                                        End If
                                        WritePanelInternalMembers(New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), New Panel(0, StringTable.GetText173()), _slopes(j).panels(i), myPanel.FrontIP_Arm.Views(k).SNum, IPView, srSplit, StringTable.GetCachedString783(), 0, 0D, False)
                                        IPView = IPView + 1

                                    Next k

                                End If
                            End If
                        End If
                        ' Clears only the local reference; the panel stays in _slopes.
                        myPanel = Nothing
                        ' The panel just handled becomes MirrorPanel, so the next panel, including
                        ' the first panel of the next slope, sees it as the previous one.
                        MirrorPanel = _slopes(j).panels(i)
                    Next i
                Next j

                ' Clearance runs add AkslaraStifnerEkle output at the same 50000 distance used for
                ' the clearance copies.
                If IsClearance = True Then
                    AkslaraStifnerEkle(srSplit, 50000D)
                End If
                ' ResolveArmOrigins runs on the clearance results after every panel is written and
                ' before WriteDrawing reads them.
                ResolveArmOrigins(vList)

                If vList.Count > 0 Then
                    ' The drawing is appended only when results exist, using the template folder
                    ' checked at the start of the split pass.
                    DrawingWriter.WriteDrawing(srSplit, templateFolder, vList)
                End If
                ' Closing line shared with the listing file.
                srSplit.WriteLine(StringTable.GetCachedString761())
                Finally
                ' Closes the split writer even when drawing throws.
                srSplit.Close()
                End Try
            End If

        End If

    End Sub
End Class
End Namespace
