' Pairs a setting key with the name and value shown for it.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class SettingDisplayItem
    Public Property Key As String
    Public Property DisplayName As String
    Public Property DisplayValue As String
End Class
End Namespace
