Imports System.Runtime.Serialization

#Region " DBDefinitionInfo "

Namespace ApplicationModel
''' <summary>
''' Holds a reference to a DB definition of the data model.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Public Class DBDefinitionInfo
    Inherits AppModelItem

#Region " Constructors "

    ''' <summary>
    ''' Keeps the model so DBDefinition can look up the referenced definition.
    ''' </summary>
    Public Sub New(ByVal dataModel As DataModel)
        MyBase.New(dataModel)
        Me.DataModel = dataModel
    End Sub

    Public Sub New(ByVal dataNode As DataNode)
        MyBase.New(dataNode)
        Me.DataModel = dataNode.GetDataModel
    End Sub


#End Region ' Constructors

    ''' <summary>
    ''' Returns the DataModel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember()> 
    <System.ComponentModel.Browsable(False)> 
    Private Property DataModel As DataModel

    ''' <summary>
    ''' True whenever a Guid is set, even if the model holds no definition under it; DBDefinition
    ''' then returns Nothing.
    ''' </summary>
    Public ReadOnly Property HasDefinition As Boolean
        Get
            Return Me.DefinitionGuid.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Changes the value of DefinitionGuid.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <DataMember(EmitDefaultValue:=False)> 
    <System.ComponentModel.Browsable(True)> 
    <System.ComponentModel.CategoryAttribute("DBDefinitionInfo")> 
    <System.ComponentModel.Description("DB definition guid.")> 
    Public Property DefinitionGuid() As Guid?
        Get
            Return Me._DefinitionGuid
        End Get
        Set(ByVal value As Guid?)
            ' Notifies only on a real change: Nothing to a value, a value to Nothing, or one Guid
            ' to a different one. The notification names the derived DBDefinition property, not
            ' DefinitionGuid.
            If value.HasValue <> Me._DefinitionGuid.HasValue OrElse ' exactly one value is nothing
                (value.HasValue AndAlso value.Value <> Me._DefinitionGuid.Value) Then ' both values have a value, and they are different
                Me._DefinitionGuid = value
                Me.RaisePropertyChanged("DBDefinition")
            End If
        End Set
    End Property
    Private _DefinitionGuid As Guid?

    ''' <summary>
    ''' Gets the requested DBDefinition.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <IgnoreDataMember()> 
    <System.ComponentModel.Browsable(True)> 
    <System.ComponentModel.CategoryAttribute("DBDefinitionInfo")> 
    <System.ComponentModel.Description("DB definition for specified DefinitionGuid.")> 
    Public ReadOnly Property DBDefinition() As DBDefinition
        Get
            ' Returns Nothing when no Guid is set or the model has no definition under it.
            ' DataModel must not be Nothing.
            If Not Me.DefinitionGuid.HasValue OrElse Not Me.DataModel.DBDefinitions.ContainsKey(Me.DefinitionGuid.Value) Then Return Nothing
            Return Me.DataModel.DBDefinitions(Me.DefinitionGuid.Value)
        End Get
    End Property


End Class
End Namespace

#End Region ' DBDefinitionInfo
