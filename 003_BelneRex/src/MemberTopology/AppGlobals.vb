Imports System.Runtime.CompilerServices
Imports KeyCabinet
Imports Serilog

Namespace MemberTopology
''' <summary>
''' The program's shared state: the one view model, the licence connection and plan, the logger
''' per caller, and the names of the cross-arm controls. BelneRex.GlobalProperties (VM, TLOG) is an
''' older form of the same module; callers use this one.
''' </summary>
Public Module AppGlobals
    Public Property ViewModel As BelneRex.MainViewModel
    Public Property KEYCABINETCLIENTCONNECTION As KeyCabinetClient
    Public Property LICENSEPLAN As String

    Public Const Title As String = "BelneRex"
    ''' <summary>The name a new project carries until it is first saved.</summary>
    Public Const TempProjectName As String = "Untitled"
    Public Const DefaultSourceFileName As String = "Untitled.xlsx"

    ''' <summary>
    ''' Names of one cross-arm's controls: Name the auto end-width button, oName the
    ''' bottom-width-from-top-width check box, Conductor the tag in its conductor controls' names.
    ''' </summary>
    Public NotInheritable Class ArmControlNames
        Public ReadOnly Property Name As String
        Public ReadOnly Property oName As String
        Public ReadOnly Property Conductor As String
        Public Sub New(name As String, oName As String, conductor As String)
            Me.Name = name : Me.oName = oName : Me.Conductor = conductor
        End Sub
    End Class

    Public ReadOnly LCA As New ArmControlNames("BtnLAutoEndW", "ChkLBWTW", "LCA")
    Public ReadOnly RCA As New ArmControlNames("BtnRAutoEndW", "ChkRBWTW", "RCA")
    Public ReadOnly BCA As New ArmControlNames("BtnBAutoEndW", "ChkBBWTW", "BCA")
    Public ReadOnly FCA As New ArmControlNames("BtnFAutoEndW", "ChkFBWTW", "FCA")
    Public ReadOnly Horz As New ArmControlNames("BtnHAutoEndW", "ChkHBWTW", "Hz")

    ''' <summary>The log with the caller's name as ClassName.</summary>
    Public Function LoggerFor(<CallerMemberName> Optional className As String = "") As ILogger
        Return Log.ForContext("ClassName", className)
    End Function
End Module
End Namespace
