Imports System.Runtime.Serialization
#Region " DefaultValueObject "
Namespace ApplicationModel
''' <summary>
''' Shows a data field's default value as text for editing. Setting the text writes the tested value
''' back to the field.
''' </summary>
<DataContract()> _
Public Class DefaultValueObject
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " INotifyPropertyChanged "

    ''' <summary>
    ''' PropertyChanged raised for property change. Do not raise this event directly.
    ''' Instead please call one of the overloads of RaisePropertyChanged.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Property change notifier. All inheriting classes and classes implementing property change
    ''' notification should call this method when ever a property is changed.
    ''' </summary>
    ''' <param name="propertyName">The property that has changed.</param>
    ''' <remarks>The property changed notification events should always be called from the main
    ''' UI thread.</remarks>
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Property change notifier. All inheriting classes and classes implementing property change
    ''' notification should call this method when ever a property is changed.
    ''' </summary>
    ''' <param name="sender">The object that raised the event.</param>
    ''' <param name="propertyName">The property that has changed.</param>
    ''' <remarks>The property changed notification events should always be called from the main
    ''' UI thread.</remarks>
    Protected Overridable Sub RaisePropertyChanged(ByVal sender As Object, ByVal propertyName As String)
        RaiseEvent PropertyChanged(sender, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

#End Region ' INotifyPropertyChanged

    ''' <summary>
    ''' The field must not be Nothing. The constructor reads its DefaultValue, and later code uses
    ''' its DataType and DataProperties.
    ''' </summary>
    Public Sub New(ByVal datafield As DataField)
        Me.DataField = datafield

        ' set value
        Me.SetValue(datafield.DefaultValue)
    End Sub

    Public Sub SetValue(ByVal value As Object)
        ' set datafield
        If value Is Nothing OrElse value.ToString = "" Then
            Me.DefaultValue = ""
        Else
            Select Case Me.DataField.DataType
                ' The DirectCast calls throw InvalidCastException when the stored value does not
                ' match the field's data type. Time spans use the constant format, which keeps any
                ' days, so a span of 1 day 2 hours shows as 1.02:00:00. Date forms follow the current
                ' culture's short patterns; date-times allow no seconds.
                Case DataType.TimeData : Me.DefaultValue = DirectCast(value, TimeSpan).ToString()
                Case DataType.DateData : Me.DefaultValue = DirectCast(value, DateTime).ToShortDateString
                Case DataType.DateTimeData : Me.DefaultValue = DirectCast(value, DateTime).ToShortDateString & " " & DirectCast(value, DateTime).ToShortTimeString
                Case Else : Me.DefaultValue = value.ToString
            End Select
        End If
    End Sub

    <IgnoreDataMember()> _
    Public Property DataField As DataField
    <IgnoreDataMember()> _
    Public Property DefaultValue As String
        Get
            Return Me._DefaultValue
        End Get
        Set(ByVal value As String)
            ' Unchanged text does nothing. The field receives the object left in test after
            ' TestAndUpdate, not the raw text. If TestAndUpdate throws, neither the text nor the
            ' field changes.
            If GALNOTIA.Tools.ValueTypeFunctions.ValuesAreDifferent(Me._DefaultValue, value) Then
                Dim test As Object = value
                Me.DataField.DataProperties.TestAndUpdate(test)
                Me._DefaultValue = value
                Me.DataField.DefaultValue = test

                Me.RaisePropertyChanged("DefaultValue")
            End If
        End Set
    End Property
    Private _DefaultValue As String
End Class
End Namespace
#End Region ' DefaultValueObject
