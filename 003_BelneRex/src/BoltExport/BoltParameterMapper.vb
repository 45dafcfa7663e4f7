' Flattens a bolt parameter set into a dictionary of four numbers: pitch, rolled edge distance,
' sheared edge distance and operational distance. Each key is a fixed resource name preceded by
' the optional prefix.
Imports System.Collections.Generic
Imports AlreTor

Namespace BoltExport
    Friend NotInheritable Class BoltParameterMapper

        Friend Shared Function ToDictionary(parameters As AlreTor.BoltParameters, Optional prefix As String = "") As Dictionary(Of String, Double)
            If parameters Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aMj())
            Return New Dictionary(Of String, Double)() From {{prefix & Resources2.ResourceStrings.aMK(), Convert.ToDouble(parameters.Pitch)}, {prefix & Resources2.ResourceStrings.aMk(), Convert.ToDouble(parameters.RolledEdgeDistance)}, {prefix & Resources2.ResourceStrings.aML(), Convert.ToDouble(parameters.ShearEdgeDistance)}, {prefix & Resources2.ResourceStrings.aMl(), Convert.ToDouble(parameters.OperationalDistance)}}
        End Function
    End Class
End Namespace
