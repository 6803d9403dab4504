' Contract for a pluggable component that receives the AppModel and its ComponentDefinition,
' exposes an untyped Control and its MenuItems, and can pass a cancel decision back through the
' ByRef flag of OnClosing.
Imports System.Collections.ObjectModel

Namespace ApplicationModel
    Public Interface IComponent

        Property AppModel As AppModel

        Property ComponentDefinition As ComponentDefinition

        ReadOnly Property Control As Object
        ReadOnly Property MenuItems As ObservableCollection(Of MenuData)

        Sub OnClosing(ByRef cancel As Boolean)

    End Interface
End Namespace
