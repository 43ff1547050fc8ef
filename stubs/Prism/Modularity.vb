' Stand-in for Prism 4's module contract (Microsoft.Practices.Prism.Modularity).
Namespace Microsoft.Practices.Prism.Modularity

    Public Interface IModule
        Sub Initialize()
    End Interface

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class ModuleAttribute
        Inherits Attribute

        Public Property ModuleName As String
        Public Property OnDemand As Boolean
    End Class

End Namespace
