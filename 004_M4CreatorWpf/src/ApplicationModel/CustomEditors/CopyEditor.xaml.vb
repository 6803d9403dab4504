' Shows a grid item's value as text and offers a command that copies that text to the clipboard.
' The control binds its own Value and CopyCommand, so the text box's DataContext is the control
' itself.
Imports System.Windows
Imports System.ComponentModel
Imports M4View
Imports M4View.Common
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel.CustomEditors
Public Class CopyEditor
    Implements INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf DataContext Is PropertyGrid.PropertyItem Then
            Dim item As PropertyGrid.PropertyItem = DataContext

            If CType(item, PropertyGrid.CustomPropertyItem).Value IsNot Nothing Then
                Me.Value = CType(item, PropertyGrid.CustomPropertyItem).Value.ToString
            End If
            ' This runs after Value is assigned because Value raises no change notification, so
            ' the binding only sees the text when the DataContext is attached.
            Me.ValueBox.DataContext = Me
        End If
    End Sub


    Public Property Value As String
    Public ReadOnly Property CopyCommand As CommandView
        Get
            ' Created once on first access, so every binding reads the same command instance.
            If _copy Is Nothing Then
                _copy = New CommandView(AddressOf OnCopy)
            End If
            Return _copy
        End Get
    End Property
    Private _copy As CommandView
    Private Sub OnCopy(parameter As Object)
        If Value IsNot Nothing Then
            Clipboard.SetText(Value)
        End If
    End Sub

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
End Namespace
