' Names of the hidden text table that the code reads. Their text is hidden,
' so each gives no text.
Friend Module HiddenText
    Public ReadOnly Property dH As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fD As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fH As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property b3 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property b7 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property bA As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property bP As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property dZ As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fG As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fI As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fJ As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fK As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fL As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fN As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fp As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fPN As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fQ As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fR As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fS As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property fW As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property ga As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gO As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString10 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString100 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString102 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString11 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString12 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString13 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString146 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString162 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString163 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString164 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString165 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString166 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString167 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString168 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString17 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString170 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString172 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString173 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString174 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString175 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString176 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString177 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString178 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString179 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString18 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString180 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString181 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString182 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString19 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString20 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString21 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString22 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString23 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString24 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString25 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString26 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString27 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString28 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString29 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString30 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString31 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString32 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString33 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString34 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString35 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString36 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString37 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString38 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString39 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString4 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString40 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString41 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString42 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString43 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString44 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString45 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString46 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString47 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString48 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString49 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString50 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString51 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString52 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString53 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString56 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString57 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString6 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString67 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString68 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString7 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString8 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString87 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString88 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString89 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString9 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString94 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString95 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gString99 As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gv As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property gy As String
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property sEd As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Function GetLocalizedText(ByVal id As Integer) As String
        Return String.Empty
    End Function
End Module
