' Models one search parameter: a target DataField, a comparison type and a value, plus a flag
' asking to search on null. The value is checked against the field's DataProperties when it is set
' and checked again whenever the field is replaced or raises PropertyChanged. A value that fails
' is reset to Nothing. Checks stay off until isLoaded is set, at the end of construction or after
' deserialization, so members restored in any order are not rejected against a half-built object.
' Header, CreatorHeader and GetEmployInfo turn the parameter into readable text.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<DataContract>
Public Class ParameterField
  Inherits AppModelItem

  ''' <summary>
  ''' False while a DataContract serializer assigns members, because it runs no constructor, and set
  ''' by Intro once construction or deserialization finishes.
  ''' </summary>
  Protected isLoaded As Boolean

  Public Sub New(ByVal accessNode As AccessNode)
    MyBase.New(accessNode)
    ' The node goes to the base constructor and is also kept in this class's own serialized
    ' AccessNode property.
    Me.AccessNode = accessNode
    Intro()
  End Sub

  ''' <summary>
  ''' Needed because deserialization skips the constructor; without it validation would never switch
  ''' on for restored instances.
  ''' </summary>
  <OnDeserialized>
  Private Sub OnDeserialized(ByVal context As StreamingContext)
    Intro()
  End Sub

  Private Sub Intro()
    isLoaded = True
  End Sub

#Region "Serialisable properties"


  <DataMember>
  <Browsable(False)>
  Public Property AccessNode As AccessNode


#End Region 'Serialisable properties

#Region "NonSerialisable Properties"

  <Browsable(False)>
  <IgnoreDataMember>
  Public Overrides ReadOnly Property Header As String
    Get
      ' Prefers Title, then the data field's own Header, then a fixed placeholder when neither is
      ' set.
      If Title <> "" Then
        Return Title
      ElseIf ParameterDataField IsNot Nothing Then
        Return ParameterDataField.Header
      Else
        Return "Undefined Parameter"
      End If
    End Get
  End Property

  <Browsable(False)>
  <IgnoreDataMember>
  Public ReadOnly Property CreatorHeader As String
    Get
      If Title <> "" Then
        Return Title
      ElseIf ParameterDataField IsNot Nothing Then
        ' Example: a field named "Orders.Total" with value 100 gives "Orders.Total", the symbol
        ' from DataFilter.GetComparisonSymbol, then "100", joined by single spaces. A Nothing
        ' value prints as "[null]" whatever ApplyNullValue says.
        Dim Result As String = ParameterDataField.FullFieldName
        Result &= " " & DataFilter.GetComparisonSymbol(ComparisonType) & " "
        If ParameterValue Is Nothing Then
          Result &= "[null]"
        Else
          Result &= ParameterValue.ToString
        End If
        Return Result
      Else
        Return "Undefined Parameter"
      End If
    End Get
  End Property

#End Region 'NonSerialisable Properties

  ''' <summary>
  ''' WithEvents with the Handles clause below moves the PropertyChanged subscription to each newly
  ''' assigned field and drops it from the previous one.
  ''' </summary>
  Private WithEvents _ParameterDataField As DataField
  <DataMember>
  <Browsable(True)>
  <Category("ParameterField")>
  <Description("DataField to which the parameter will be applied.")>
  Public Property ParameterDataField As DataField
    Get
      Return _ParameterDataField
    End Get
    Set(ByVal value As DataField)
      _ParameterDataField = value
      ' The current value is checked against the new field without raising, and a failed check
      ' sets it to Nothing through the ParameterValue setter.
      If isLoaded AndAlso ParameterDataField IsNot Nothing Then
        With ParameterDataField.DataProperties
          Dim Res = .Validate(ParameterValue, False)
          If Not Res.IsValid Then
            ParameterValue = Nothing
          End If
        End With
      End If
      RaisePropertyChanged(NameOf(ParameterDataField))
      RaisePropertyChanged(NameOf(CreatorHeader))
    End Set
  End Property

  ''' <summary>
  ''' Any property change on the field, such as an edited type or constraint, can make the stored
  ''' value invalid, so it is checked again here. This check does not look at isLoaded.
  ''' </summary>
  Private Sub OnParameterDataFieldPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles _ParameterDataField.PropertyChanged
    With ParameterDataField.DataProperties
      Dim res = .Validate(ParameterValue, False)
      If Not res.IsValid Then
        ParameterValue = Nothing
      End If
    End With
    RaisePropertyChanged(NameOf(ParameterDataField))
    RaisePropertyChanged(NameOf(CreatorHeader))
  End Sub

  Private _ComparisonType As ComparisonType = ComparisonType.Equal
  <DataMember>
  <Browsable(True)>
  <Category("ParameterField")>
  <Description("Type of comparison.")>
  Public Property ComparisonType As ComparisonType
    Get
      Return _ComparisonType
    End Get
    Set(ByVal value As ComparisonType)
      _ComparisonType = value
      RaisePropertyChanged(NameOf(ComparisonType))
      RaisePropertyChanged(NameOf(CreatorHeader))
    End Set
  End Property

  Private _ParameterValue As Object
  <DataMember>
  <Browsable(True)>
  <Category("ParameterField")>
  <Description("Value used for search.")>
  Public Property ParameterValue As Object
    Get
      Return _ParameterValue
    End Get
    Set(ByVal value As Object)
      ' The check runs before _ParameterValue is written, so an exception from it leaves the
      ' previous value and raises no events.
      ValidateInput(value)
      _ParameterValue = value
      RaisePropertyChanged(NameOf(ParameterValue))
      RaisePropertyChanged(NameOf(HasValue))
      RaisePropertyChanged(NameOf(CreatorHeader))
    End Set
  End Property

  ''' <summary>
  ''' Skipped while loading or without a field, which lets deserialization restore a value before
  ''' its field.
  ''' </summary>
  Protected Overridable Sub ValidateInput(ByVal value As Object)
    If isLoaded AndAlso ParameterDataField IsNot Nothing Then
      ParameterDataField.DataProperties.Test(value, False)
    End If
  End Sub

  <IgnoreDataMember>
  <Browsable(False)>
  Public ReadOnly Property HasValue As Boolean
    Get
      ' An empty string, or any object whose ToString is empty, counts as no value.
      If ParameterValue Is Nothing OrElse ParameterValue.ToString = "" Then
        Return False
      Else
        Return True
      End If
    End Get
  End Property

  Private _ApplyNullValue As Boolean
  <DataMember(EmitDefaultValue:=False)>
  <Browsable(True)>
  <Category("ParameterField")>
  <Description("Set to true to use null value for search.")>
  Public Property ApplyNullValue As Boolean
    Get
      Return _ApplyNullValue
    End Get
    Set(ByVal value As Boolean)
      _ApplyNullValue = value
      RaisePropertyChanged(NameOf(ApplyNullValue))
      RaisePropertyChanged(NameOf(CreatorHeader))
    End Set
  End Property

  Public Function GetEmployInfo() As String
    ' A missing value yields an empty string unless ApplyNullValue is set, in which case the text
    ' ends in "[null]". Unlike CreatorHeader, this always appends the comparison even when Title
    ' is set. For example, Title "Age" and value 30 give "Age", the comparison symbol and "30".
    If ParameterValue Is Nothing AndAlso Not ApplyNullValue Then
      Return ""
    End If
    Dim Res As String = Me.Header
    Res &= " " & DataFilter.GetComparisonSymbol(ComparisonType) & " "
    If ParameterValue Is Nothing Then
      Res &= "[null]"
    Else
      Res &= ParameterValue.ToString

    End If
    Return Res
  End Function

End Class
End Namespace
