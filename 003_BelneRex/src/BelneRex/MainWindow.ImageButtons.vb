' Shows a reference picture for whichever image button was clicked. The picture comes from the
' embedded resources, is saved as a temporary image file, and is opened with the shell's default
' viewer for that file type. The clicked button's Name picks the picture. For several buttons the
' current view-model state also counts: the selected slope and panel, the selected extension
' panel, or the clearance tower type and selected clearance. Every generated path is kept in
' TempImagePathsList. Any exception is logged and shown in a message box.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ClosedXML.Excel
Imports Fluent
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports SharpDX
Imports SharpDX.Direct2D1
Imports Tekla.Structures
Imports Tekla.Structures.Drawing

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow
#Region "Declarations"

#End Region

    ''' <summary>
    ''' The button names are tested in a fixed order and only the first match acts. A button whose
    ''' Name matches none of them, or whose selection fits no inner case, saves nothing, yet
    ''' ImagePath is still passed to the open step.
    ''' </summary>
    Public Sub ImageButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' GetTempFileName creates an empty file on disk, which is removed here, and Replace only
        ' changes the path string, so the image is written to a second file beside it. Replace acts
        ' on every match of the extension text in the path, not just the end.
        Dim TempFilePath As String = Path.GetTempFileName()
        Dim ImagePath As String = TempFilePath.Replace(Resources2.ResourceStrings.TempFileExtension, Resources2.ResourceStrings.ImageFileExtension)
        File.Delete(TempFilePath)
        ' The path is recorded before any image is written, so it is listed even when the save or
        ' the open step fails. Each click adds a new entry.
        TempImagePathsList.Add(ImagePath)

        Try
            ' CType throws if the sender is not a Button, and that exception lands in the Catch
            ' below like any other.
            If CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.BodySlopeButtonName Then
                ' Only a Nothing panel is guarded here. SlopeSelected or PanelSelected outside the
                ' list bounds throws instead. A panel type that is neither the A type nor the V
                ' type leaves the file unwritten.
                If MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected) IsNot Nothing Then
                    If CType(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelsInfo).PanelType = Resources2.ResourceStrings.APanelType Then
                        My.Resources.A_Body_Slope.Save(ImagePath)
                    ElseIf CType(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelsInfo).PanelType = Resources2.ResourceStrings.VPanelType Then
                        My.Resources.V_Body_Slope.Save(ImagePath)
                    End If
                End If

            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.ExtensionPanelButtonName Then
                ' Or evaluates both comparisons before combining them. The A type and the
                ' alternate A type both map to the A body-slope image.
                If CType(MemberTopology.AppGlobals.ViewModel.ExtnPanelSelected, PanelsInfo).PanelType = Resources2.ResourceStrings.APanelType Or CType(MemberTopology.AppGlobals.ViewModel.ExtnPanelSelected, PanelsInfo).PanelType = Resources2.ResourceStrings.AlternateAPanelType Then
                    My.Resources.A_Body_Slope.Save(ImagePath)
                ElseIf CType(MemberTopology.AppGlobals.ViewModel.ExtnPanelSelected, PanelsInfo).PanelType = Resources2.ResourceStrings.VPanelType Then
                    My.Resources.V_Body_Slope.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.LeftArmButtonName Then
                ' InStr returns the 1-based position of the code, or 0 when it is absent, so any
                ' occurrence selects DSCA. For example, a match at the very start returns 1.
                ' CompareMethod.Binary makes the test case-sensitive.
                If InStr(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftArm.PanelType, Resources2.ResourceStrings.DoubleStoreyArmCode, CompareMethod.Binary) <> 0 Then
                    My.Resources.DSCA.Save(ImagePath)
                Else
                    My.Resources.Left_Crossarm.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.LeftCAIPButtonName Then
                My.Resources.Left_CA_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.RightArmButtonName Then
                If InStr(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightArm.PanelType, Resources2.ResourceStrings.DoubleStoreyArmCode, CompareMethod.Binary) <> 0 Then
                    My.Resources.DSCA.Save(ImagePath)
                Else
                    My.Resources.Right_Crossarm.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.RightCAIPButtonName Then
                My.Resources.Right_CA_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.BackArmButtonName Then
                ' The back arm uses the same images as the left arm: DSCA or Left_Crossarm, with
                ' Left_CA_IP for its CA-IP button.
                If InStr(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BackArm.PanelType, Resources2.ResourceStrings.DoubleStoreyArmCode, CompareMethod.Binary) <> 0 Then
                    My.Resources.DSCA.Save(ImagePath)
                Else
                    My.Resources.Left_Crossarm.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.BackCAIPButtonName Then
                My.Resources.Left_CA_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.FrontArmButtonName Then
                ' The front arm mirrors the right arm: DSCA or Right_Crossarm, with Right_CA_IP
                ' for its CA-IP button.
                If InStr(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).FrontArm.PanelType, Resources2.ResourceStrings.DoubleStoreyArmCode, CompareMethod.Binary) <> 0 Then
                    My.Resources.DSCA.Save(ImagePath)
                Else
                    My.Resources.Right_Crossarm.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.FrontCAIPButtonName Then
                My.Resources.Right_CA_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.DoublePeakButtonName Then
                My.Resources.Double_Peak.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.BeamButtonName Then
                ' Only the HWB panel type gets its own picture. Every other panel type, including
                ' unexpected ones, gets the plain beam image.
                If CType(MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelsInfo).PanelType = Resources2.ResourceStrings.HWBPanelType Then
                    My.Resources.HWB.Save(ImagePath)
                Else
                    My.Resources.Beam.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.LeftIPButtonName Then
                My.Resources.Left_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.RightIPButtonName Then
                My.Resources.Right_IP.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.LegCornersButtonName Then
                My.Resources.Leg_Corners.Save(ImagePath)
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.ClearanceButtonName Then
                ' For a suspension tower, the selected clearance type picks the image: V-string,
                ' Y-string, or the general suspension image for any other value. A tension tower
                ' always gets one image. Any other tower type writes nothing.
                If MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.SuspensionTowerType Then
                    If MemberTopology.AppGlobals.ViewModel.SelectedClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                        My.Resources.VString_Clearance.Save(ImagePath)
                    ElseIf MemberTopology.AppGlobals.ViewModel.SelectedClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                        My.Resources.YString_Clearance.Save(ImagePath)
                    Else
                        My.Resources.Suspension_Clearance.Save(ImagePath)
                    End If
                ElseIf MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.TensionTowerType Then
                    My.Resources.Tension_Clearance.Save(ImagePath)
                End If
            ElseIf CType(sender, System.Windows.Controls.Button).Name = Resources2.ResourceStrings.SuspensionClearanceButtonName Then
                ' This makes the same clearance-type choice as the suspension branch above, but
                ' without checking the tower type first.
                If MemberTopology.AppGlobals.ViewModel.SelectedClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                    My.Resources.VString_Clearance.Save(ImagePath)
                ElseIf MemberTopology.AppGlobals.ViewModel.SelectedClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                    My.Resources.YString_Clearance.Save(ImagePath)
                Else
                    My.Resources.Suspension_Clearance.Save(ImagePath)
                End If
            End If

            ' UseShellExecute set to True makes the operating system open the file with whatever
            ' application is associated with its extension, instead of running it as an
            ' executable.
            Dim startInfo As New ProcessStartInfo() With {
                .FileName = ImagePath,
                .UseShellExecute = True
            }

            ' Process.Start can return Nothing when the shell hands the file to an already running
            ' application, so the result is checked before use. Using disposes only this Process
            ' object and does not close the viewer. The code does not wait for the viewer to exit.
            Using myProcess As Process = Process.Start(startInfo)
                If myProcess IsNot Nothing Then
                    myProcess.Refresh()
                End If
            End Using
        Catch ex As Exception
            ' The named logger receives the full exception. The user then sees its message in a
            ' critical message box titled with the application name.
            MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.ImageButtonLoggerName).Error(ex, ex.Message)
            MsgBox(ex.Message, vbCritical, Resources2.ResourceStrings.AppTitle)
        End Try
    End Sub

End Class
End Namespace
