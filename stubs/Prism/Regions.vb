' Stand-in for Prism 4's regions (Microsoft.Practices.Prism.Regions): the types this module
' calls, and RegionManager's attached property.
Imports System.Windows

Namespace Microsoft.Practices.Prism.Regions

    Public Interface IRegion
        ReadOnly Property Name As String
        Sub Add(view As Object)
    End Interface

    Public Interface IRegionManager
        ReadOnly Property Regions As ICollection(Of IRegion)
    End Interface

    Public Interface IRegionViewRegistry
    End Interface

    ''' <summary>
    ''' The registry the host hands to the modules. This module keeps it and calls nothing on it.
    ''' </summary>
    Public Class RegionViewRegistry
        Implements IRegionViewRegistry
    End Class

    Public NotInheritable Class RegionManager
        Public Shared ReadOnly RegionManagerProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegionManager", GetType(IRegionManager), GetType(RegionManager))

        Public Shared Function GetRegionManager(target As DependencyObject) As IRegionManager
            Return DirectCast(target.GetValue(RegionManagerProperty), IRegionManager)
        End Function

        Public Shared Sub SetRegionManager(target As DependencyObject, value As IRegionManager)
            target.SetValue(RegionManagerProperty, value)
        End Sub
    End Class

End Namespace
