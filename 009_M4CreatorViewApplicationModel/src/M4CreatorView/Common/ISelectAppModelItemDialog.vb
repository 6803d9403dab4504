Imports M4CreatorView.ApplicationModel
Imports GALNOTIA.ApplicationModel

Namespace Global.M4CreatorView.Common
''' <summary>
''' Both overloads pick from the given items and return one AppModelItem. One overload takes a
''' single allowed type, the other a list of types.
''' </summary>
Public Interface ISelectAppModelItemDialog
    ''' <summary>
    ''' Shows the select AppModelItem dialog for the given type.
    ''' </summary>
    ''' <param name="itemType">
    ''' Type of AppModelItems being selected.
    ''' </param>
    Function ShowDialog(itemType As Type, items As Collections.ObjectModel.ObservableCollection(Of AppModelItemView)) As AppModelItem

    ''' <summary>
    ''' Shows the select AppModelItem dialog for the given types.
    ''' </summary>
    ''' <param name="itemTypes">
    ''' Types of AppModelItems that can be selected.
    ''' </param>
    Function ShowDialog(itemTypes As Generic.List(Of Type), items As Collections.ObjectModel.ObservableCollection(Of AppModelItemView)) As AppModelItem

    ReadOnly Property Items As Collections.ObjectModel.ObservableCollection(Of AppModelItemView)
End Interface
End Namespace
