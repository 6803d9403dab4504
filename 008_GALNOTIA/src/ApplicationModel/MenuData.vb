' Holds an observable, serializable collection of menu items together with a MenuType, which the
' constructor sets to MenuType.Menu.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<CollectionDataContract()>
Public Class MenuData
    Inherits ObservableCollection(Of MenuItemData)

    Public Sub New()
        MenuType = MenuType.Menu
    End Sub

    <DataMember,
     Browsable(True),
     Category("MenuData"),
     Description("Type of Menu.")>
    Public Property MenuType As MenuType

End Class

End Namespace
