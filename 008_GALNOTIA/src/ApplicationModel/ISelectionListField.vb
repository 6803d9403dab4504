' Field backed by a settable SelectionList, exposing its SelectionItems and AppModel read-only,
' with property-change notification.
Imports System.ComponentModel

Namespace ApplicationModel
    Public Interface ISelectionListField
        Inherits INotifyPropertyChanged

        Property SelectionList As SelectionList

        ReadOnly Property SelectionItems As EmployModel.SelectionItems

        ReadOnly Property AppModel As AppModel

    End Interface
End Namespace
