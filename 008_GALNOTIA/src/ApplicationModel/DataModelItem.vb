' Base for model items that hang under a DataNode, adding a parent-node link and two lazily
' created database status records, one for the main table and one for the history table. A change
' inside either status record is re-raised as a change of the whole status property.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Namespace ApplicationModel
<DataContract()> Public MustInherit Class DataModelItem
    Inherits AppModelItem

    Public Sub New(parentNode As DataNode)
        MyBase.New(parentNode)
        Me._ParentNode = parentNode
    End Sub

    ' parent node
    Protected WithEvents _ParentNode As DataNode

    <IgnoreDataMember> <Browsable(False)> _
    Public Property ParentNode As DataNode
        Get
            Return Me._ParentNode
        End Get
        Set(value As DataNode)
            ' Always calls OnParentNodeChanged, even for the same node, and raises no property
            ' change; subclasses react through that hook.
            Dim oldParent As DataNode = Me._ParentNode
            Me._ParentNode = value
            OnParentNodeChanged(oldParent, Me._ParentNode)
        End Set
    End Property
    Public Overridable Function GetDataModel() As DataModel
        ' Expects ParentNode to be set, because the data model is reached by walking up through
        ' the parent node.
        Return Me.ParentNode.GetDataModel
    End Function

    Protected Overridable Sub OnParentNodeChanged(oldNode As DataNode, newNode As DataNode)

    End Sub

    Private WithEvents _StatusMain As DBStatusData
    <DataMember(EmitDefaultValue:=False)> <Category("DataModelItem")> <Browsable(True)>
    <Description("DBStatusData with data of last database verification of main table.")>
    <ExpandableObject> _
    Public Property StatusMain As DBStatusData
        Get
            ' Created on first read, so StatusMain is never Nothing to callers; the field is
            ' WithEvents, so the handler below follows each assigned instance.
            If Me._StatusMain Is Nothing Then
                Me._StatusMain = New DBStatusData()
            End If
            Return Me._StatusMain
        End Get
        Set(value As DBStatusData)
            Me._StatusMain = value
            RaisePropertyChanged("StatusMain")
        End Set
    End Property
    Private Sub OnStatusMainPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _StatusMain.PropertyChanged
        ' A nested change is reported under the owning property name, with no prefix, so listeners
        ' refresh the whole record.
        RaisePropertyChanged("StatusMain")
    End Sub
    Private WithEvents _StatusHistory As DBStatusData
    <DataMember(EmitDefaultValue:=False)> <Category("DataModelItem")> <Browsable(True)>
    <Description("DBStatusData with data of last database verification of history table.")>
    <ExpandableObject> _
    Public Property StatusHistory As DBStatusData
        Get
            If Me._StatusHistory Is Nothing Then
                Me._StatusHistory = New DBStatusData()
            End If
            Return Me._StatusHistory
        End Get
        Set(value As DBStatusData)
            Me._StatusHistory = value
            RaisePropertyChanged("StatusHistory")
        End Set
    End Property
    Private Sub OnStatusHistoryPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _StatusHistory.PropertyChanged
        RaisePropertyChanged("StatusHistory")
    End Sub
End Class
End Namespace
