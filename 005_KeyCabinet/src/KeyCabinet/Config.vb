' Declares an empty Config class in the KeyCabinet namespace, with Serilog imports.
Imports Serilog
Imports Serilog.Events

Namespace KeyCabinet
Public Class Config

End Class
End Namespace
