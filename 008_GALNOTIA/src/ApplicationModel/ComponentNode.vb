' Represents a titled node in the component tree that owns a list of component definitions and an
' optional icon file. The Definitions collection is created lazily, and both replacing it and
' changing its items raise a Definitions change, so bindings refresh either way. New definitions
' get an indexed title that is unique among all titles in the application's component model,
' gathered by a depth-first walk over definitions. The icon lives in one field exposed twice: a
' serialized property that writes nothing for an empty icon, and a browsable property that creates
' an empty FileData on demand.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace ApplicationModel
''' <summary>
''' Has title and definition. Definition may point to component or other child nodes.
''' </summary>
<DataContract()> Public Class ComponentNode
    Inherits AppModelItem
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Protected overload for subclasses that attach to the application model directly instead of
    ''' to a parent node.
    ''' </summary>
    Protected Sub New(appmodel As AppModel)
        MyBase.New(appmodel)
    End Sub

    Public Sub New(parentNode As ComponentNode)
        MyBase.New(parentNode)
    End Sub

#Region "Definitions"
    ''' <summary>
    ''' WithEvents wires OnDefinitionsCollectionChanged to whichever collection this field holds,
    ''' including one assigned by the setter.
    ''' </summary>
    Private WithEvents _Definitions As ObservableCollection(Of ComponentDefinition)

    <Browsable(False)>
    <DataMember()> Public Property Definitions As ObservableCollection(Of ComponentDefinition)
        Get
            If _Definitions Is Nothing Then
                _Definitions = New ObservableCollection(Of ComponentDefinition)
            End If
            Return _Definitions
        End Get
        Set(value As ObservableCollection(Of ComponentDefinition))
            ' Assigning the same instance does nothing; a new collection has every definition's
            ' ComponentNode pointed back to this node, which also sets the back-reference for
            ' lists restored by deserialization.
            If Me._Definitions IsNot value Then
                If value Is Nothing Then
                    Throw New System.ArgumentNullException("value")
                End If
                Me._Definitions = value
                For Each definition In Me._Definitions
                    definition.ComponentNode = Me
                Next
                RaisePropertyChanged("Definitions")
            End If
        End Set
    End Property
    Private Sub OnDefinitionsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Definitions.CollectionChanged
        RaisePropertyChanged("Definitions")
    End Sub

    Public Function AddNewDefinition() As ComponentDefinition
        ' Titles come from the whole component model, not just this node, so the indexed name does
        ' not clash with any component title elsewhere in the application.
        Dim title As String = Tools.StringFunctions.GetIndexedName("Component ", AppModel.ComponentModel.GetChildTitles)
        Return AddNewDefinition(title)
    End Function

    ''' <summary>
    ''' The node's own title is not included; each definition adds its title and then recurses into
    ''' its own definitions, depth first.
    ''' </summary>
    Public Function GetChildTitles() As List(Of String)
        Dim titles As New List(Of String)
        For Each definition In Definitions
            definition.AddComponentTitles(titles)
        Next
        Return titles
    End Function
    Private Sub AddComponentTitles(titles As List(Of String))
        titles.Add(Title)
        For Each definition In Definitions
            definition.AddComponentTitles(titles)
        Next
    End Sub

    Public Function AddNewDefinition(title As String) As ComponentDefinition
        Dim definition As New ComponentDefinition(Me)
        definition.Title = title
        Definitions.Add(definition)
        Return definition
    End Function

#End Region
    Private WithEvents _IconSource As FileData

    Private Sub OnIconSourcePropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _IconSource.PropertyChanged
        RaisePropertyChanged("IconSource")
        RaisePropertyChanged("HasIconSource")
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property IconSourceData As FileData
        Get
            ' Returning Nothing for an empty icon, together with EmitDefaultValue False, keeps
            ' empty icons out of the serialized data.
            If _IconSource Is Nothing OrElse _IconSource.IsEmpty Then Return Nothing
            Return _IconSource
        End Get
        Set(value As FileData)
            _IconSource = value
            RaisePropertyChanged("IconSource")
            RaisePropertyChanged("HasIconSource")
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(True), Category("ComponentNode")>
    <Description("File name and path of icon showed in component control tree.")>
    <ExpandableObject()>
    Public Property IconSource As FileData
        Get
            ' Creates an empty FileData on first read, so the property grid always has an object
            ' to expand and edit.
            If _IconSource Is Nothing Then _IconSource = New FileData
            Return _IconSource
        End Get
        Set(value As FileData)
            _IconSource = value
            RaisePropertyChanged("IconSource")
            RaisePropertyChanged("HasIconSource")
        End Set
    End Property
    <IgnoreDataMember()>
    <Browsable(True), Category("ComponentNode")>
    <Description("Checks if IconSource is empty.")>
    Public ReadOnly Property HasIconSource As Boolean
        Get
            If IconSource Is Nothing Then Return False
            Return IconSource.HasFileName
        End Get
    End Property


End Class

End Namespace
