' Stand-in for the Xceed WPF toolkit's property grid attributes (not served here): marks for the grid only.
Namespace Xceed.Wpf.Toolkit.PropertyGrid.Attributes

    ''' <summary>The property grid shows the marked property's own properties beneath it.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class)>
    Public Class ExpandableObjectAttribute
        Inherits Attribute
    End Class

    ''' <summary>Position of the property within its category in the property grid.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class PropertyOrderAttribute
        Inherits Attribute

        Public Sub New(order As Integer)
            Me.Order = order
        End Sub

        Public ReadOnly Property Order As Integer
    End Class

End Namespace
