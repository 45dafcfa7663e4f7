' Designer of My/ResourcesIFC.resx: a strongly typed accessor for each resource.
Namespace My.Resources
    Friend NotInheritable Class ResourcesIFC
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        Friend Shared ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("AlreTor.My.ResourcesIFC", GetType(ResourcesIFC).Assembly)
                Return resourceMan
            End Get
        End Property
        Friend Shared ReadOnly Property FlangeDescription As String
            Get
                Return ResourceManager.GetString("FlangeDescription")
            End Get
        End Property
        Friend Shared ReadOnly Property UDAMark As String
            Get
                Return ResourceManager.GetString("UDAMark")
            End Get
        End Property
        Friend Shared ReadOnly Property UDAMemberNum As String
            Get
                Return ResourceManager.GetString("UDAMemberNum")
            End Get
        End Property
        Friend Shared ReadOnly Property UDASConAng As String
            Get
                Return ResourceManager.GetString("UDASConAng")
            End Get
        End Property
        Friend Shared ReadOnly Property UDAEConAng As String
            Get
                Return ResourceManager.GetString("UDAEConAng")
            End Get
        End Property
        Friend Shared ReadOnly Property UDASConName As String
            Get
                Return ResourceManager.GetString("UDASConName")
            End Get
        End Property
        Friend Shared ReadOnly Property UDAEConName As String
            Get
                Return ResourceManager.GetString("UDAEConName")
            End Get
        End Property
    End Class
End Namespace
