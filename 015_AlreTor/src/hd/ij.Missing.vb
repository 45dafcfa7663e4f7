' Members of the hidden text table that the code calls (hd.ij, also reached as
' Bkend, erS and strings). The table's text is hidden, so each gives no text.
Namespace Global.hd
Partial Friend Class ij
    Public Shared Function A() As String
        Return String.Empty
    End Function
    Public Shared Function ag() As String
        Return String.Empty
    End Function
    Public Shared Function AJ() As String
        Return String.Empty
    End Function
    Public Shared Function aq() As String
        Return String.Empty
    End Function
    Public Shared Function aR() As String
        Return String.Empty
    End Function
    Public Shared Function [aS]() As String
        Return String.Empty
    End Function
    Public Shared Function at() As String
        Return String.Empty
    End Function
    Public Shared Function av() As String
        Return String.Empty
    End Function
    Public Shared Function aw() As String
        Return String.Empty
    End Function
    Public Shared Function ax() As String
        Return String.Empty
    End Function
    Public Shared Function ay() As String
        Return String.Empty
    End Function
    Public Shared Function b() As String
        Return String.Empty
    End Function
    Public Shared Function BA() As String
        Return String.Empty
    End Function
    Public Shared Function BG() As String
        Return String.Empty
    End Function
    Public Shared Function BH() As String
        Return String.Empty
    End Function
    Public Shared Function Bj() As String
        Return String.Empty
    End Function
    Public Shared Function BK() As String
        Return String.Empty
    End Function
    Public Shared Function BL() As String
        Return String.Empty
    End Function
    Public Shared Function Bm() As String
        Return String.Empty
    End Function
    Public Shared Function BP() As String
        Return String.Empty
    End Function
    Public Shared Function BQ() As String
        Return String.Empty
    End Function
    Public Shared Function BR() As String
        Return String.Empty
    End Function
    Public Shared Function BT() As String
        Return String.Empty
    End Function
    Public Shared Function Bw() As String
        Return String.Empty
    End Function
    Public Shared Function BX() As String
        Return String.Empty
    End Function
    Public Shared Function By() As String
        Return String.Empty
    End Function
    Public Shared Function cc() As String
        Return String.Empty
    End Function
    Public Shared Function ChT() As String
        Return String.Empty
    End Function
    Public Shared Function CI() As String
        Return String.Empty
    End Function
    Public Shared Function co() As String
        Return String.Empty
    End Function
    Public Shared Function cP() As String
        Return String.Empty
    End Function
    Public Shared Function CR() As String
        Return String.Empty
    End Function
    Public Shared Function cW() As String
        Return String.Empty
    End Function
    Public Shared Function cX() As String
        Return String.Empty
    End Function
    Public Shared Function db() As String
        Return String.Empty
    End Function
    Public Shared Function dH() As String
        Return String.Empty
    End Function
    Public Shared Function dp() As String
        Return String.Empty
    End Function
    Public Shared Function dq() As String
        Return String.Empty
    End Function
    Public Shared Function dQ1() As String
        Return String.Empty
    End Function
    Public Shared Function dr() As String
        Return String.Empty
    End Function
    Public Shared Function dS() As String
        Return String.Empty
    End Function
    Public Shared Function eA() As String
        Return String.Empty
    End Function
    Public Shared Function Ei() As String
        Return String.Empty
    End Function
    Public Shared Function eW() As String
        Return String.Empty
    End Function
    Public Shared Function EZ() As String
        Return String.Empty
    End Function
    Public Shared Function fA() As String
        Return String.Empty
    End Function
    Public Shared Function fB() As String
        Return String.Empty
    End Function
    Public Shared Function FC() As String
        Return String.Empty
    End Function
    Public Shared Function fD() As String
        Return String.Empty
    End Function
    Public Shared Function fE() As String
        Return String.Empty
    End Function
    Public Shared Function fF() As String
        Return String.Empty
    End Function
    Public Shared Function FG() As String
        Return String.Empty
    End Function
    Public Shared Function fH() As String
        Return String.Empty
    End Function
    Public Shared Function FI() As String
        Return String.Empty
    End Function
    Public Shared Function Fl() As String
        Return String.Empty
    End Function
    Public Shared Function Fv() As String
        Return String.Empty
    End Function
    Public Shared Function FW() As String
        Return String.Empty
    End Function
    Public Shared Function FX() As String
        Return String.Empty
    End Function
    Public Shared Function FY() As String
        Return String.Empty
    End Function
    Public Shared Function FZ() As String
        Return String.Empty
    End Function
    Public Shared Function Gc() As String
        Return String.Empty
    End Function
    Public Shared Function Gd() As String
        Return String.Empty
    End Function
    Public Shared Function gd1() As String
        Return String.Empty
    End Function
    Public Shared Function GE() As String
        Return String.Empty
    End Function
    Public Shared Function ge1() As String
        Return String.Empty
    End Function
    Public Shared Function Gf() As String
        Return String.Empty
    End Function
    Public Shared Function GG() As String
        Return String.Empty
    End Function
    Public Shared Function GI() As String
        Return String.Empty
    End Function
    Public Shared Function Gj() As String
        Return String.Empty
    End Function
    Public Shared Function Gm() As String
        Return String.Empty
    End Function
    Public Shared Function Gn() As String
        Return String.Empty
    End Function
    Public Shared Function GO() As String
        Return String.Empty
    End Function
    Public Shared Function GP() As String
        Return String.Empty
    End Function
    Public Shared Function GQ() As String
        Return String.Empty
    End Function
    Public Shared Function GR() As String
        Return String.Empty
    End Function
    Public Shared Function GS() As String
        Return String.Empty
    End Function
    Public Shared Function GT() As String
        Return String.Empty
    End Function
    Public Shared Function GU() As String
        Return String.Empty
    End Function
    Public Shared Function GV() As String
        Return String.Empty
    End Function
    Public Shared Function k() As String
        Return String.Empty
    End Function
    Public Shared Function l() As String
        Return String.Empty
    End Function
    Public Shared Function m() As String
        Return String.Empty
    End Function
    Public Shared Function n() As String
        Return String.Empty
    End Function
End Class
End Namespace
