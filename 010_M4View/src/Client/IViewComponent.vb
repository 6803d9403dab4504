' Contract for a view component that raises property-change notifications, holds a ComponentView,
' and is handed that view through OnLoading.
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel

Namespace Client

    Public Interface IViewComponent
        Inherits INotifyPropertyChanged
        Inherits GALNOTIA.ApplicationModel.IComponent

        Property ComponentView As ComponentView

        Sub OnLoading(ByVal view As ComponentView)

    End Interface
End Namespace
