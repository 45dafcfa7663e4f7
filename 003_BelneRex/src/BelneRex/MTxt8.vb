Namespace BelneRex
''' <summary>
''' Hidden text accessor that the code calls: declared once where its caller
''' looks for it. It gives no text (see the README on hidden strings).
''' </summary>
Friend Module MTxt8
    Public Function Lg(key As String) As String
        Return String.Empty
    End Function
End Module
End Namespace

Namespace BelneRex
''' <summary>
''' Hidden text accessors MainWindow calls unqualified: declared once, with the
''' callers' signatures; they give no text.
''' </summary>
Friend Module HiddenTexts
    Public Function VR(id As Integer) As String
        Return String.Empty
    End Function
    Public Function WA() As String
        Return String.Empty
    End Function
    Public Function WB() As String
        Return String.Empty
    End Function
    Public Function WC() As String
        Return String.Empty
    End Function
    Public Function WH() As String
        Return String.Empty
    End Function
    Public Function WJ() As String
        Return String.Empty
    End Function
    Public Function WP() As String
        Return String.Empty
    End Function
    Public Function WQ() As String
        Return String.Empty
    End Function
    Public Function WR() As String
        Return String.Empty
    End Function
    Public Function FT() As String
        Return String.Empty
    End Function
    Public Function FU() As String
        Return String.Empty
    End Function
    Public Function FX() As String
        Return String.Empty
    End Function
    Public Function FY() As String
        Return String.Empty
    End Function
    Public Function FZ() As String
        Return String.Empty
    End Function
    Public Function Gb() As String
        Return String.Empty
    End Function
    Public Function IJ() As String
        Return String.Empty
    End Function
    Public Function BG() As String
        Return String.Empty
    End Function
    Public Function Gc() As String
        Return String.Empty
    End Function
    Public Function FV() As String
        Return String.Empty
    End Function
    Public Function T() As String
        Return String.Empty
    End Function
End Module
End Namespace

Namespace BelneRex
''' <summary>
''' Hidden keys UpdateCrossarmsUI compares the arm and tower type with (the caller wrote them
''' as key(n), which clashes with the Key enumeration of the input events): hidden texts, String.Empty.
''' </summary>
Friend NotInheritable Class ClearanceKey
    Private Sub New()
    End Sub
    Public Shared Function key(id As Integer) As String
        Return String.Empty
    End Function
End Class
End Namespace

Namespace Global.Configuration
''' <summary>
''' The text table MainWindow.PanelButtons.vb imports as Cash (Configuration.Cash): plain values
''' worked out from the names.
''' </summary>
Friend NotInheritable Class Cash
    Private Sub New()
    End Sub
    Public Const SEmpty As String = ""
    Public Const S0 As String = "0"
    Public Const SSpace As String = " "
    Public Const SLeft As String = "Left"
    Public Const SDataGrid As String = "DataGrid"
    Public Const SFillOutThisPanel As String = "Fill out this panel"
    Public Const SIncompleteInputs As String = "Incomplete inputs"
    Public Const SOPoint As String = "O Point"
    Public Const PBeam As String = "Beam"
    Public Const PBeam4 As String = "Beam4"
    Public Const POBeam As String = "OBeam"
    Public Const PDead As String = "Dead"
    Public Const PDead3 As String = "Dead3"
    Public Const PDead31 As String = "Dead31"
    Public Const PFlying As String = "Flying"
    Public Const PHorizontal As String = "Horizontal"
    Public Const PRibbon As String = "Ribbon"
    Public Const PSub As String = "Sub"
End Class
End Namespace
