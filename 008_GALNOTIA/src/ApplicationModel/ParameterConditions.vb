' Defines a parameter field that applies only when a condition holds, with a custom condition
' class as an optional part. The header is built from the title, or from the field, comparison and
' value, or from the condition alone. The custom condition follows the lazy-create,
' serialize-when-nonempty pattern: CustomCondition creates the definition on demand,
' CustomConditionData hides it from the serializer when empty, and nested changes refresh Header.
' ConditionParameterFields is the observable, serializable list of these fields.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel

    ''' <summary>
    ''' Search parameter used if a condition is fulfilled. ConditionParameterFields can be added to AccessModelNode or EmployPermit.
    ''' </summary>
    <DataContract()> _
    Public Class ConditionParameterField
        Inherits ParameterField

        ''' <summary>
        ''' The owning access node goes straight to ParameterField; the condition definition is
        ''' created on first read.
        ''' </summary>
        Public Sub New(accessNode As AccessNode)
            MyBase.New(accessNode)
        End Sub

#Region "Properties"

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public Overrides ReadOnly Property Header As String
            Get
                'Title set -> return title
                'ParameterDataField set -> [Field] [Comparison] [ParameterValue]
                'CustomCondition set -> return "Validation"
                'else return "Undefined Parameter"
                If Me.Title <> "" Then
                    ' A nonempty title always wins, even when a data field or condition is set.
                    Return Me.Title
                ElseIf ParameterDataField IsNot Nothing Then
                    ' Built as "FullFieldName symbol value". A Nothing value prints as [null], and
                    ' " (Validation)" is appended when a defined custom condition also applies.
                    Dim headerText As String = Me.ParameterDataField.FullFieldName
                    headerText = headerText + " " + DataFilter.GetComparisonSymbol(Me.ComparisonType) + " "
                    If Me.ParameterValue Is Nothing Then
                        headerText = headerText + "[null]"
                    Else
                        headerText = headerText + Me.ParameterValue.ToString()
                    End If
                    If Me.CustomCondition.IsDefined Then
                        headerText = headerText + " (Validation)"
                    End If
                    Return headerText
                ElseIf Me.CustomCondition.IsEmpty = False Then
                    ' Reached only without a title or data field; any nonempty condition
                    ' definition counts here, even one that is not fully defined.
                    Return "Validation"
                Else
                    Return "Undefined Parameter"
                End If
            End Get
        End Property


        Private WithEvents _CustomCondition As ClassDefinition

        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(False)> _
        Private Property CustomConditionData As ClassDefinition
            Get
                ' Empty or missing definitions serialize as Nothing, so EmitDefaultValue:=False
                ' leaves them out.
                If _CustomCondition Is Nothing OrElse _CustomCondition.IsEmpty Then
                    Return Nothing
                Else
                    Return _CustomCondition
                End If
            End Get
            Set(value As ClassDefinition)
                _CustomCondition = value
                If value IsNot Nothing Then
                    ' The required interface is set again on any incoming definition so it matches
                    ' one created lazily.
                    _CustomCondition.RequiredTypeData = GetType(GALNOTIA.ApplicationModel.ICustomCondition)
                End If
                RaisePropertyChanged("CustomCondition")
            End Set
        End Property

        <IgnoreDataMember()> _
        <Browsable(True)> _
        <Category("ConditionParameterField")> _
        <Description("Custom class to decide if condition is fulfilled or not. Must implement M4.ApplicationModel.ICustomCondition.")> _
        <PropertyGrid.Attributes.ExpandableObject()> _
        Public ReadOnly Property CustomCondition As ClassDefinition
            Get
                If _CustomCondition Is Nothing Then
                    ' Unlike the reader and adapter definitions, this one is created with the
                    ' two-argument constructor.
                    _CustomCondition = New ClassDefinition("CustomCondition", Me)
                    _CustomCondition.RequiredTypeData = GetType(GALNOTIA.ApplicationModel.ICustomCondition)
                End If
                Return _CustomCondition
            End Get
        End Property
        Private Sub OnCustomConditionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _CustomCondition.PropertyChanged
            ' Nested changes are forwarded with a prefix, and Header is raised too because its
            ' text depends on the condition's state.
            RaisePropertyChanged(sender, "CustomCondition." + e.PropertyName)
            RaisePropertyChanged("Header")
        End Sub

        <IgnoreDataMember()> _
       <Browsable(False)> _
       Public ReadOnly Property CustomConditionObject As GALNOTIA.ApplicationModel.ICustomCondition
            Get
                ' Returns Nothing unless the definition is defined; DirectCast throws if the
                ' created object does not implement ICustomCondition.
                If Me.CustomCondition.IsDefined = False Then
                    Return Nothing
                End If
                Return DirectCast(Me.CustomCondition.GetObject(), ICustomCondition)
            End Get
        End Property
#End Region

    End Class

    ''' <summary>
    ''' Observable so that bound views follow adds and removes.
    ''' </summary>
    <CollectionDataContract()> _
    Public Class ConditionParameterFields
        Inherits ObservableCollection(Of ConditionParameterField)

    End Class

End Namespace
