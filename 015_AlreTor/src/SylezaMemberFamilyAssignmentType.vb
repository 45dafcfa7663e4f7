''' <summary>
''' Two member family assignment types, Type1 or Type2; an unset value defaults to Type1.
''' </summary>
Public Enum SylezaMemberFamilyAssignmentType
    Type1
    Type2
End Enum
