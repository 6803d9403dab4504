' Keeps ID and the associated DataModel's DataModelID equal in both directions. Assigning
' DataModel copies its DataModelID into ID, which writes the same value back to the model and then
' raises "ID" before "DataModel". Setting ID first therefore needs DataModel to be assigned
' already, because the setter writes through to it.
Imports System.ComponentModel

Namespace ApplicationModel

    ''' <summary>
    ''' Describes DataModelObjects that use DataModel.DataModelID as ID.
    ''' </summary>
    Public Class DataModelIDObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _ID As Integer
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
                Me.DataModel.DataModelID = value
                RaisePropertyChanged("ID")
            End Set
        End Property

        Private _DataModel As DataModel

        Public Property DataModel() As DataModel

            Get
                Return _DataModel
            End Get
            Set(ByVal value As DataModel)
                _DataModel = value
                ' Going through the ID property, not the field, raises the ID notification and
                ' writes the value back to the model.
                ID = Me.DataModel.DataModelID
                RaisePropertyChanged("DataModel")
            End Set
        End Property

    End Class

End Namespace
