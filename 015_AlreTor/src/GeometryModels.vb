' Holds a conductor geometry calculation's output either as individually tagged points or as paths
' whose points share one set of tags. A result records whether it resolved, with a reason when it
' did not. GetAllSamples merges both forms into one flat list of tagged samples, so callers can
' treat direct samples and path points alike.
Imports System.Windows.Media.Media3D

Public Class ConductorGeometrySample
    Public Property Position As Vector3D
    Public Property Role As ConductorPointRole
    Public Property BundleIndex As Integer
    Public Property SwingIndex As Integer
    Public Property SwingAngle As Decimal
    Public Property SwingRadius As Decimal
    Public Property Source As ConductorGeometrySource
End Class

''' <summary>
''' Role, bundle, swing and source tags apply to every point in Points.
''' </summary>
Public Class ConductorGeometryPath
    Public Property Points As New List(Of Vector3D)
    Public Property Role As ConductorPointRole
    Public Property BundleIndex As Integer
    Public Property SwingIndex As Integer
    Public Property SwingAngle As Decimal
    Public Property SwingRadius As Decimal
    Public Property Source As ConductorGeometrySource
End Class

Public Class ConductorGeometryResult
    Public Property IsResolved As Boolean
    Public Property FailureReason As String = ""
    Public Property Samples As New List(Of ConductorGeometrySample)
    Public Property Paths As New List(Of ConductorGeometryPath)

    ''' <summary>
    ''' Returns a new list with the direct samples first, then each path's points in path order.
    ''' </summary>
    Public Function GetAllSamples() As List(Of ConductorGeometrySample)
        Dim allSamples As New List(Of ConductorGeometrySample)()

        If Samples IsNot Nothing Then
            allSamples.AddRange(Samples)
        End If

        If Paths Is Nothing Then
            Return allSamples
        End If

        For Each path As ConductorGeometryPath In Paths
            ' The collections are settable properties and may hold Nothing, so empty slots are
            ' skipped.
            If path Is Nothing OrElse path.Points Is Nothing Then
                Continue For
            End If

            For Each point As Vector3D In path.Points
                ' A path with three points yields three samples whose tags are identical and whose
                ' positions differ.
                allSamples.Add(New ConductorGeometrySample() With {
                    .Position = point,
                    .Role = path.Role,
                    .BundleIndex = path.BundleIndex,
                    .SwingIndex = path.SwingIndex,
                    .SwingAngle = path.SwingAngle,
                    .SwingRadius = path.SwingRadius,
                    .Source = path.Source
                })
            Next
        Next

        Return allSamples
    End Function
End Class
