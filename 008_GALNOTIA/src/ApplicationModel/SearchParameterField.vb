' Defines a search parameter on an access node, with settings for visibility, editing, wildcards,
' use per result type, permissions, a selection list and a custom parameter class. The IsVisible,
' IsEditable and ResetOnSearch setters keep each other consistent, and equality checks stop them
' from calling each other without end. Permission and CustomSearchParameters are stored through
' private ...Data properties that write Nothing for empty values, while the public getters create
' a default object on first read. Changes inside the selection list and the custom class
' definition are raised again under prefixed property names. ValidateInput checks values with the
' custom class if one is defined, otherwise with the parameter's data field.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
  <DataContract()>
  Public Class SearchParameterField
    Inherits ParameterField
    Implements ISelectionListField

    Sub New(ByVal accessNode As AccessNode)
      MyBase.New(accessNode)
    End Sub

    ''' <summary>
    ''' Captured only after deserialization; for a field built in code it stays Nothing, so Reset
    ''' then sets ParameterValue to Nothing.
    ''' </summary>
    Private initialValue As Object
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
      initialValue = Me.ParameterValue
    End Sub

    Sub Reset()
      Me.ParameterValue = Me.initialValue
    End Sub

    Private _ResetOnSearch As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to true if you don't want the user to change the value of the parameter.")>
    Public Property ResetOnSearch() As Boolean
      Get
        Return _ResetOnSearch
      End Get
      Set(ByVal value As Boolean)
        If _ResetOnSearch <> value Then
          _ResetOnSearch = value
          ' Turning ResetOnSearch on makes the field editable, and the IsEditable setter in turn
          ' makes it visible.
          If _ResetOnSearch = True Then
            Me.IsEditable = True
            Me.IsVisible = True
          End If
          RaisePropertyChanged("ResetOnSearch")
        End If
      End Set
    End Property

    Private _CustomKey As String
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set CustomKey to use it as database parameter name. Leave blank to use default key (ParameterDataField.FullColumnName).")>
    Public Property CustomKey() As String
      Get
        Return _CustomKey
      End Get
      Set(ByVal value As String)
        _CustomKey = value
        RaisePropertyChanged("CustomKey")
        ' Key is derived from CustomKey, so listeners of Key are notified too.
        RaisePropertyChanged("Key")
      End Set
    End Property

    <IgnoreDataMember()>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Category("SearchParameterField")>
    <System.ComponentModel.Description("Key to use as database parameter name.")>
    Public ReadOnly Property Key() As String
      Get
        ' An empty or Nothing CustomKey both compare equal to "" in VB, so either falls back to
        ' ParameterDataField.ParameterKey, or "" without a data field.
        If CustomKey = "" Then
          Return If(ParameterDataField Is Nothing, "", ParameterDataField.ParameterKey)
        Else
          Return Me.CustomKey
        End If
      End Get
    End Property

    Private _IsVisible As Boolean = True
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to false if you don't want to show the parameter to the user.")>
    Public Property IsVisible() As Boolean
      Get
        Return _IsVisible
      End Get
      Set(ByVal value As Boolean)
        If _IsVisible <> value Then
          _IsVisible = value
          ' Hiding the field also turns off ResetOnSearch and editing; IsEditable False leaves
          ' visibility alone, so this does not loop back.
          If _IsVisible = False Then
            Me.ResetOnSearch = False
            Me.IsEditable = False
          End If
          RaisePropertyChanged("IsVisible")
        End If
      End Set
    End Property

    Private _ShowDateOnly As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to true to show date picker only for date-time values.")>
    Public Property ShowDateOnly() As Boolean
      Get
        Return _ShowDateOnly
      End Get
      Set(ByVal value As Boolean)
        _ShowDateOnly = value
        RaisePropertyChanged("ShowDateOnly")
      End Set
    End Property

    Private _IsEditable As Boolean = True
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to false if you don't want the user to change the value of the parameter.")>
    Public Property IsEditable() As Boolean
      Get
        Return _IsEditable
      End Get
      Set(ByVal value As Boolean)
        If _IsEditable <> value Then
          _IsEditable = value
          ' An editable field must be visible; IsVisible True does not change IsEditable, so the
          ' chain stops there.
          If _IsEditable = True Then
            Me.IsVisible = True
          End If
          RaisePropertyChanged("IsEditable")
        End If
      End Set
    End Property

    Private _UseWildcardMultiple As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to true to use '*' as wild card for zero, one or more characters.")>
    Public Property UseWildcardMultiple() As Boolean
      Get
        Return _UseWildcardMultiple
      End Get
      Set(ByVal value As Boolean)
        If _UseWildcardMultiple <> value Then
          _UseWildcardMultiple = value
          RaisePropertyChanged("UseWildcardMultiple")
        End If
      End Set
    End Property

    Private _UseWildcardSingle As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to true to use '?' as wild card for one character.")>
    Public Property UseWildcardSingle() As Boolean
      Get
        Return _UseWildcardSingle
      End Get
      Set(ByVal value As Boolean)
        If _UseWildcardSingle <> value Then
          _UseWildcardSingle = value
          RaisePropertyChanged("UseWildcardSingle")
        End If
      End Set
    End Property

    Private _UseForExports As Boolean = True
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to false if you don't want to use this parameter for exports.")>
    Public Property UseForExports() As Boolean
      Get
        Return _UseForExports
      End Get
      Set(ByVal value As Boolean)
        _UseForExports = value
        RaisePropertyChanged("UseForExports")
      End Set
    End Property

    Private _UseForEmployList As Boolean = True
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to false if you don't want to use this parameter for employ list searches.")>
    Public Property UseForEmployList() As Boolean
      Get
        Return _UseForEmployList
      End Get
      Set(ByVal value As Boolean)
        _UseForEmployList = value
        RaisePropertyChanged("UseForEmployList")
      End Set
    End Property

    Public Function IncludeInSearch(ByVal resultType As SearchResultType) As Boolean
      ' EmployList uses UseForEmployList; every other result type uses UseForExports.
      If resultType = ApplicationModel.SearchResultType.EmployList Then
        Return Me.UseForEmployList
      Else
        Return Me.UseForExports
      End If
    End Function

    ' Permission.
    Private _Permission As RootPermission
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property PermissionData() As RootPermission
      Get
        ' A permission of type None is not written, so after loading _Permission stays Nothing and
        ' the Permission getter creates a fresh one.
        If _Permission Is Nothing OrElse _Permission.PermissionType = PermissionType.None Then
          Return Nothing
        Else
          Return Me._Permission
        End If
      End Get
      Set(value As RootPermission)
        _Permission = value
        RaisePropertyChanged("Permission")
      End Set
    End Property
    <IgnoreDataMember()>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Permission for this parameter. Defines if parameter is to be used for all users or for specific roles only.")>
    <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()>
    Public Overridable ReadOnly Property Permission() As RootPermission
      Get
        ' Created on first read, so callers always get a permission object.
        If (_Permission Is Nothing) Then
          _Permission = New RootPermission(Me)
        End If
        Return _Permission
      End Get
    End Property

    ' SelectionList
    Private WithEvents _SelectionList As SelectionList
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("SelectionList for this parameter. Set a selection list to give users a list of values to pick from.")>
    Public Property SelectionList() As SelectionList Implements ISelectionListField.SelectionList
      Get
        Return _SelectionList
      End Get
      Set(value As SelectionList)
        _SelectionList = value
        ' Clearing the buffer makes SelectionItems read the new list from the data source on its
        ' next access.
        _SelectionItems = Nothing
        RaisePropertyChanged("SelectionList")
      End Set
    End Property
    Private Sub OnSelectionListPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectionList.PropertyChanged
      ' The inner property name is prefixed, e.g. a Title change arrives as "SelectionList.Title".
      RaisePropertyChanged(sender, "SelectionList." & e.PropertyName)
    End Sub
    ''' <summary>
    ''' Read from the data source on first access and then kept until another selection list is assigned.
    ''' </summary>
    Private _SelectionItems As EmployModel.SelectionItems ' Buffered values.
    <IgnoreDataMember()>
    <Browsable(False)>
    Public ReadOnly Property SelectionItems() As EmployModel.SelectionItems Implements ISelectionListField.SelectionItems
      Get
        If Me.SelectionList Is Nothing Then
          Return Nothing
        End If
        If _SelectionItems Is Nothing Then
          ' Read once through SelectionListReader and then served from the buffer.
          _SelectionItems = DataAdapter.SelectionListReader.ReadSelectionList(Me.SelectionList)
        End If
        Return _SelectionItems
      End Get
    End Property

    ' AppModel.
    Public Overrides ReadOnly Property AppModel() As AppModel Implements ISelectionListField.AppModel
      Get
        Return MyBase.AppModel
      End Get
    End Property

    ' CustomSearchParameters.
    Private WithEvents _CustomSearchParameters As ClassDefinition
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property CustomSearchParametersData() As ClassDefinition
      Get
        ' An empty definition is not written; after loading, the public getter creates a new one.
        If _CustomSearchParameters Is Nothing OrElse _CustomSearchParameters.IsEmpty Then
          Return Nothing
        Else
          Return Me._CustomSearchParameters
        End If
      End Get
      Set(ByVal value As ClassDefinition)
        _CustomSearchParameters = value
        If Not (value Is Nothing) Then
          ' The required interface is set on every definition that is assigned, including one read
          ' from serialized data.
          _CustomSearchParameters.RequiredTypeData = GetType(ICustomSearchParameters)
        End If
        RaisePropertyChanged("CustomSearchParameters")
      End Set
    End Property
    <IgnoreDataMember()>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Custom class returning parameters to include in search. Must implement GALNOTIA.ApplicationModel.ICustomSearchParameters. Can inherit GALNOTIA.ApplicationModel.CustomSearchParameters which implements ICustomSearchParameters.")>
    <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()>
    Public ReadOnly Property CustomSearchParameters() As ClassDefinition
      Get
        If _CustomSearchParameters Is Nothing Then
          ' A new definition gets the required interface at once, so it matches one that was
          ' assigned.
          _CustomSearchParameters = New ClassDefinition("CustomSearchParameters", Me)
          _CustomSearchParameters.RequiredTypeData = GetType(ICustomSearchParameters)
        End If
        Return _CustomSearchParameters
      End Get
    End Property
    Private Sub OnCustomSearchParametersPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _CustomSearchParameters.PropertyChanged
      RaisePropertyChanged(sender, "CustomSearchParameters." & e.PropertyName)
      ' Header is raised as well on every change of the custom class definition.
      RaisePropertyChanged("Header")
    End Sub
    <IgnoreDataMember()>
    <Browsable(False)>
    Public ReadOnly Property CustomSearchParametersObject() As ICustomSearchParameters
      Get
        ' Returns Nothing while no class is defined; otherwise DirectCast throws
        ' InvalidCastException if the created object does not implement ICustomSearchParameters.
        Return If(Not Me.CustomSearchParameters.IsDefined, Nothing, DirectCast(Me.CustomSearchParameters.GetObject(), ICustomSearchParameters))
      End Get
    End Property

    Private _TemplateDataType As NullableDataType = NullableDataType.None
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("SearchParameterField")>
    <Description("Set to value different than 'None' to use custom parameter template. Set to 'None' to use DataType of ParameterDataField for template selection.")>
    Public Property TemplateDataType() As NullableDataType
      Get
        Return _TemplateDataType
      End Get
      Set(ByVal value As NullableDataType)
        _TemplateDataType = value
        RaisePropertyChanged("TemplateDataType")
      End Set
    End Property


    ' Values.
    Protected Overrides Sub ValidateInput(ByVal value As Object)
      ' Checks only while isLoaded is true; a defined custom class takes precedence over the data
      ' field's test, and with neither, nothing is checked.
      If isLoaded Then
        If Me.CustomSearchParameters.IsDefined Then
          Me.CustomSearchParametersObject.ValidateInput(value, Me)
        ElseIf Not (Me.ParameterDataField Is Nothing) Then
          ' Test value.
          Me.ParameterDataField.DataProperties.Test(value, False)
        End If
      End If
    End Sub

    Public Function GetTemplateDataType() As Nullable(Of DataType)
      ' Return custom parameter DataType if set, else ParameterDataField.DataType.
      If Me.TemplateDataType <> ApplicationModel.NullableDataType.None Then
        ' Maps by member name: the NullableDataType name is parsed as a DataType, and Enum.Parse
        ' throws ArgumentException if DataType has no member of that name.
        Return DirectCast([Enum].Parse(GetType(DataType), Me.TemplateDataType.ToString), DataType)
      ElseIf Not (Me.ParameterDataField Is Nothing) Then
        ' With no custom type and no data field, the result is Nothing.
        Return Me.ParameterDataField.DataType
      Else
        Return Nothing
      End If
    End Function

  End Class

  <CollectionDataContract()>
  Public Class SearchParameterFields
    Inherits ObservableCollection(Of SearchParameterField)

    ''' <summary>
    ''' Builds a new collection from each item's TemplateCopy in the same order; an empty collection
    ''' gives an empty copy.
    ''' </summary>
    Public Function TemplateCopy() As SearchParameterFields
      Dim copy As New SearchParameterFields
      For Each item As SearchParameterField In Me
        copy.Add(item.TemplateCopy)
      Next
      Return copy
    End Function

  End Class

End Namespace
