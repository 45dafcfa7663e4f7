' Designer of My/ResourcesCommon.resx: a strongly typed accessor for each resource.
Namespace My.Resources
    Friend NotInheritable Class ResourcesCommon
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        Friend Shared ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("AlreTor.My.ResourcesCommon", GetType(ResourcesCommon).Assembly)
                Return resourceMan
            End Get
        End Property
        Friend Shared ReadOnly Property Undefined As String
            Get
                Return ResourceManager.GetString("Undefined")
            End Get
        End Property
    End Class
End Namespace
