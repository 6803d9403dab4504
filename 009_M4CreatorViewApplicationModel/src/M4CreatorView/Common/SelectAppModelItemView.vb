Imports M4CreatorView.ApplicationModel
Imports System.Collections.ObjectModel
Imports GALNOTIA.ApplicationModel

Namespace Global.M4CreatorView.Common
''' <summary>
''' Statically defined class for selecting items from applications.
''' </summary>
Public Class SelectAppModelItemView


#Region "Public Static Methods"
    ''' <summary>
    ''' Show dialog. Return item or nothing.
    ''' </summary>
    ''' <param name="itemType">Item type (type can implement IAppModelLink)</param>
    ''' <param name="items">Collection of application model item views</param>
    '''<returns>Application model item</returns>
    Public Shared Function ShowDialog(ByVal itemType As Type, ByVal items As ObservableCollection(Of Global.M4CreatorView.ApplicationModel.AppModelItemView)) As Global.GALNOTIA.ApplicationModel.AppModelItem
        ' Every call goes through a new dialog instance created from ImplementationType.
        Return Instance.ShowDialog(itemType, items)
    End Function

    ''' <summary>
    ''' Show dialog. Return item or nothing.
    ''' </summary>
    ''' <param name="itemTypes">Optional list of item types (types can implement IAppModelLink)</param>
    ''' <param name="items">Collection of application model item views</param>
    ''' <returns>Application model item</returns>
    Public Shared Function ShowDialog(ByVal itemTypes As List(Of Type), ByVal items As ObservableCollection(Of Global.M4CreatorView.ApplicationModel.AppModelItemView)) As Global.GALNOTIA.ApplicationModel.AppModelItem
        Return Instance.ShowDialog(itemTypes, items)
    End Function
#End Region

#Region " Instance"
    ''' <summary>
    ''' This must be set before ShowDialog is called. The type needs a public parameterless
    ''' constructor and must implement ISelectAppModelItemDialog. If it is Nothing or lacks these,
    ''' Activator.CreateInstance or CType throws.
    ''' </summary>
    Public Shared Property ImplementationType As Type

    ''' <summary>
    ''' A new instance is created per call, so no dialog state carries over between selections.
    ''' </summary>
    Private Shared Function Instance() As ISelectAppModelItemDialog
        Return CType(Activator.CreateInstance(ImplementationType), ISelectAppModelItemDialog)
    End Function
#End Region

End Class
End Namespace
