' Designer of My/ResourcesSystem.resx: a strongly typed accessor for each resource.
Namespace My.Resources
    Friend NotInheritable Class ResourcesSystem
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        Friend Shared ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("AlreTor.My.ResourcesSystem", GetType(ResourcesSystem).Assembly)
                Return resourceMan
            End Get
        End Property
        Friend Shared ReadOnly Property Yes As String
            Get
                Return ResourceManager.GetString("Yes")
            End Get
        End Property
        Friend Shared ReadOnly Property No As String
            Get
                Return ResourceManager.GetString("No")
            End Get
        End Property
    End Class
End Namespace
