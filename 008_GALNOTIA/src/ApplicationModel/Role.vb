' Defines a role of the app model, identified by a Key that must be unique among the model's
' roles, with a Header for display.
Imports System.Runtime.Serialization

Namespace ApplicationModel
  <DataContract()>
  Public Class Role
    Inherits AppModelItem

    Public Sub New(ByVal appModel As AppModel)
      MyBase.New(appModel)
    End Sub

    Private _Key As String
    <System.Runtime.Serialization.DataMember()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Category("Role")>
    <System.ComponentModel.Description("Identifies a role. Used for role based permissions.")>
    Public Property Key() As String
      Get
        Return Me._Key
      End Get
      Set(ByVal value As String)
        ' Setting a role's own current key again passes this check; a key already used by another
        ' role throws before anything changes.
        If value <> Me._Key AndAlso Me.AppModel.Roles.RoleKeys.Contains(value) Then
          Throw New System.ApplicationException("Role key """ & value & """ already exists.")
        End If
        Me._Key = value
        Me.RaisePropertyChanged("Key")
      End Set
    End Property

    <System.Runtime.Serialization.IgnoreDataMember()>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property Header() As String
      Get
        ' Header falls back from Title to Key to the type name.
        If Me.Title <> "" Then
          Return Me.Title
        ElseIf Me.Key <> "" Then
          Return Me.Key
        Else
          Return Me.GetType.ToString
        End If
      End Get
    End Property

  End Class

End Namespace
