' Serializable application-model node that holds a DataModel, reports no owning AppModel, and
' starts with no parent item.
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public Class AppModelDataNode
        Inherits AppModelItem

        Sub New()
            MyBase.New(Nothing)

        End Sub

        Public Overrides ReadOnly Property AppModel As AppModel
            Get
                Return Nothing
            End Get
        End Property

        <DataMember()>
        <System.ComponentModel.Browsable(False)>
        Public Property AppDataModel As DataModel
            Get
                ' Creates an empty DataModel on first read when none was set or deserialized, so
                ' this getter never returns Nothing, even after Nothing was assigned.
                If _AppDataModel Is Nothing Then
                    _AppDataModel = New DataModel(Nothing)
                End If
                Return _AppDataModel
            End Get
            Set(value As DataModel)
                _AppDataModel = value
            End Set
        End Property
        Private _AppDataModel As DataModel


    End Class
End Namespace
