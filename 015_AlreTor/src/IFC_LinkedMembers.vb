Imports System.Runtime.CompilerServices

''' <summary>
''' Represents an IFC member connection with its associated panel and member identifiers.
''' </summary>
Public Class IFCMemConnect
    Implements IEquatable(Of IFCMemConnect)

    ''' <summary>
    ''' Gets or sets the PanelID.
    ''' </summary>
    Public Property PanelID As String

    ''' <summary>
    ''' Gets or sets the MemberNum.
    ''' </summary>
    Public Property MemberNum As String

    ''' <summary>
    ''' Gets or sets the MClass.
    ''' </summary>
    Public Property MClass As String
    ''' <summary>
    ''' Surface is carried along but takes no part in equality or hashing.
    ''' </summary>
    Public Property Surface As String
    ''' <summary>
    ''' Initializes a new instance of the <see cref="IFCMemConnect"/> class.
    ''' </summary>
    ''' <param name="_PanelID">The PanelID.</param>
    ''' <param name="_MemberNum">The MemberNum.</param>
    ''' <param name="_MClass">The MClass.</param>
    Public Sub New(_PanelID As String, _MemberNum As String, _MClass As String, Optional _Surface As String = Nothing)
        PanelID = _PanelID
        MemberNum = _MemberNum
        MClass = _MClass
        Surface = _Surface
    End Sub

    ''' <summary>
    ''' Creates a clone of the current instance.
    ''' </summary>
    ''' <returns>A new instance of the <see cref="IFCMemConnect"/> class that is a copy of the current instance.</returns>
    Public Function Clone() As IFCMemConnect
        ' This is a shallow copy, but all four properties are immutable strings, so the copy is
        ' independent.
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Determines whether the specified <see cref="IFCMemConnect"/> instance is equal to the current instance.
    ''' </summary>
    ''' <param name="other">The <see cref="IFCMemConnect"/> instance to compare with the current instance.</param>
    ''' <returns><c>true</c> if the specified <see cref="IFCMemConnect"/> instance is equal to the current instance; otherwise, <c>false</c>.</returns>
    Public Overloads Function Equals(ByVal other As IFCMemConnect) As Boolean Implements IEquatable(Of IFCMemConnect).Equals
        If other Is Nothing Then
            Return False
        End If

        ' Ordinal comparison is case-sensitive, and a null field is not equal to an empty string.
        Return String.Equals(Me.PanelID, other.PanelID, StringComparison.Ordinal) AndAlso
           String.Equals(Me.MemberNum, other.MemberNum, StringComparison.Ordinal) AndAlso
           String.Equals(Me.MClass, other.MClass, StringComparison.Ordinal) 'The surface is not part of equality
    End Function

    ''' <summary>
    ''' Determines whether the specified <see cref="Object"/> is equal to the current instance.
    ''' </summary>
    ''' <param name="obj">The <see cref="Object"/> to compare with the current instance.</param>
    ''' <returns><c>true</c> if the specified <see cref="Object"/> is equal to the current instance; otherwise, <c>false</c>.</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, IFCMemConnect))
    End Function

    ''' <summary>
    ''' Returns a hash code for the current instance.
    ''' </summary>
    ''' <returns>A hash code for the current instance.</returns>
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same three fields that Equals compares. A null field hashes like an empty
        ' string. Changing these properties while the instance is in a hash set or used as a
        ' dictionary key makes it unfindable.
        Dim comparer As StringComparer = StringComparer.Ordinal
        Dim hash As Long = 17
        ' Masking to 32 bits after each step keeps the Long product small, and turns a negative
        ' string hash into its unsigned form.
        hash = ((hash * 31) Xor comparer.GetHashCode(If(Me.PanelID, String.Empty))) And &HFFFFFFFFL
        hash = ((hash * 31) Xor comparer.GetHashCode(If(Me.MemberNum, String.Empty))) And &HFFFFFFFFL
        hash = ((hash * 31) Xor comparer.GetHashCode(If(Me.MClass, String.Empty))) And &HFFFFFFFFL
        ' Dropping the sign bit keeps the value within Integer range, so CInt cannot overflow.
        Return CInt(hash And &H7FFFFFFFL)
    End Function
End Class

''' <summary>
''' Represents a canonical member-level connection reference attached directly to a centerline member.
''' </summary>
Public Class IFCMemberConnectionReference
    Public Property PanelID As String
    Public Property MemberNum As String
    Public Property MClass As String
    Public Property Surface As String
    Public Property TargetAnchorID As String

    ''' <summary>
    ''' Initializes an empty connection reference instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a connection reference from the legacy member-connection payload.
    ''' </summary>
    ''' <param name="_Connection">Legacy member connection payload.</param>
    ''' <param name="_TargetAnchorID">Optional target anchor identifier.</param>
    Public Sub New(_Connection As IFCMemConnect, Optional _TargetAnchorID As String = "")
        ' A null connection leaves every property Nothing, including TargetAnchorID.
        If _Connection IsNot Nothing Then
            PanelID = _Connection.PanelID
            MemberNum = _Connection.MemberNum
            MClass = _Connection.MClass
            Surface = _Connection.Surface
            ' A Nothing anchor ID is stored as an empty string.
            TargetAnchorID = If(_TargetAnchorID, "")
        End If
    End Sub

    ''' <summary>
    ''' Creates a memberwise clone of this connection reference.
    ''' </summary>
    ''' <returns>A cloned <see cref="IFCMemberConnectionReference"/> instance.</returns>
    Public Function Clone() As IFCMemberConnectionReference
        ' Strings are immutable, so copying them gives an independent clone.
        Return New IFCMemberConnectionReference() With {
            .PanelID = Me.PanelID,
            .MemberNum = Me.MemberNum,
            .MClass = Me.MClass,
            .Surface = Me.Surface,
            .TargetAnchorID = Me.TargetAnchorID
        }
    End Function

    ''' <summary>
    ''' Converts this connection reference back to the legacy connection payload.
    ''' </summary>
    ''' <returns>Legacy <see cref="IFCMemConnect"/> instance.</returns>
    Public Function ToLegacyConnection() As IFCMemConnect
        ' The legacy payload has no TargetAnchorID, so it is dropped here.
        Return New IFCMemConnect(Me.PanelID, Me.MemberNum, Me.MClass, Me.Surface)
    End Function
End Class

''' <summary>
''' Represents a canonical anchor shared by one or more member-level connections.
''' </summary>
Public Class IFCMemberConnectionAnchor
    Public Property AnchorID As String
    Public Property StationMillimeters As Decimal
    Public Property Point As Point3
    Public Property Connections As List(Of IFCMemberConnectionReference) = New List(Of IFCMemberConnectionReference)()

    ''' <summary>
    ''' Creates a clone of this connection anchor.
    ''' </summary>
    ''' <returns>Cloned <see cref="IFCMemberConnectionAnchor"/> instance.</returns>
    Public Function Clone() As IFCMemberConnectionAnchor
        ' A null Point stays Nothing, and a null Connections list becomes empty. Null entries are
        ' dropped, so the clone can hold fewer connections than the source. Each reference is
        ' cloned, so edits to them do not reach the original.
        Return New IFCMemberConnectionAnchor() With {
            .AnchorID = Me.AnchorID,
            .StationMillimeters = Me.StationMillimeters,
            .Point = If(Me.Point Is Nothing, Nothing, New Point3(Me.Point)),
            .Connections = If(Me.Connections, New List(Of IFCMemberConnectionReference)()) _
                .Where(Function(connection) connection IsNot Nothing) _
                .Select(Function(connection) connection.Clone()) _
                .ToList()
        }
    End Function
End Class

''' <summary>
''' Represents one traversal of an IFC member segment within a single member.
''' </summary>
Public Class IFCMemberSegmentTraversal
    Public Property Segment As IFCMemberSegment
    Public Property IsReversed As Boolean

    ''' <summary>
    ''' Initializes a new instance of the <see cref="IFCMemberSegmentTraversal"/> class.
    ''' </summary>
    ''' <param name="_Segment">Traversed segment.</param>
    ''' <param name="_IsReversed">Whether traversal is reversed.</param>
    Public Sub New(_Segment As IFCMemberSegment, Optional _IsReversed As Boolean = False)
        Segment = _Segment
        IsReversed = _IsReversed
    End Sub

    ''' <summary>
    ''' Gets the traversal start point.
    ''' </summary>
    ''' <returns>Traversal start point.</returns>
    Public Function GetStartPoint() As Point3
        If Segment Is Nothing Then Return Nothing
        ' A reversed traversal swaps the segment's ends. With no segment, both getters return
        ' Nothing.
        Return If(IsReversed, Segment.EndP, Segment.StartP)
    End Function

    ''' <summary>
    ''' Gets the traversal end point.
    ''' </summary>
    ''' <returns>Traversal end point.</returns>
    Public Function GetEndPoint() As Point3
        If Segment Is Nothing Then Return Nothing
        Return If(IsReversed, Segment.StartP, Segment.EndP)
    End Function
End Class
