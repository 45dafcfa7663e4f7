Option Explicit On
Option Infer On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace Grouping
''' <summary>
''' Node-ID mapping produced by a renumber pass.
'''
''' Key mapping semantics:
'''  - Dictionary key   = old node ID
'''  - Dictionary value = new node ID
''' </summary>
Friend NotInheritable Class NodeRenumbering
    Friend Sub New(nodeMap As Dictionary(Of Integer, Integer), nextNodePrefix As Integer)
        Me.NodeMap = nodeMap
        Me.NextNodePrefix = nextNodePrefix
    End Sub

    ''' <summary>
    ''' Old -> new node-ID mapping that describes what the renumber pass changed.
    ''' </summary>
    Friend ReadOnly Property NodeMap As Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Next free node-ID prefix after the renumber pass completes.
    ''' </summary>
    Friend ReadOnly Property NextNodePrefix As Integer

    ''' <summary>
    ''' True when the operation changed at least one node ID.
    ''' </summary>
    Friend ReadOnly Property HasChanges As Boolean
        Get
            ' An entry that maps an ID to itself is not a change, so an identity pass or an empty
            ' map reports no changes.
            Return NodeMap.Any(Function(entry) entry.Key <> entry.Value)
        End Get
    End Property
End Class
End Namespace
