' Describes one filter condition on a data field: a column, a comparison operator and a value, or
' a null match when ApplyNullValue is set. The comparison, value and null-flag setters each raise
' a change for Header as well, because GetHeader builds its text from these members and from
' IsEmpty. The FilterValue setter checks each new value against the field's DataProperties before
' storing it. IsEmpty decides whether the filter holds a usable condition, and the header falls
' back to the title or "Undefined Filter" when it does not.
Imports System.ComponentModel
Imports System.Runtime.Serialization


Namespace ApplicationModel

    <DataContract()>
    Public Class DataFilter
        Inherits AppModelItem

        Private _DataField As DataField

        ''' <summary>
        ''' Filters start as equality comparisons unless the value is changed.
        ''' </summary>
        Private _ComparisonType As ComparisonType = GALNOTIA.ApplicationModel.ComparisonType.Equal

        Private _FilterValue As Object

        Private _ApplyNullValue As Boolean


        ''' <summary>
        ''' The field reference is kept so the header can show its column name and FilterValue can
        ''' validate against its data properties.
        ''' </summary>
        Public Sub New(datafield As DataField)
            MyBase.New(datafield)
            Me.DataField = datafield
        End Sub


        ''' <summary>
        ''' Serialized but hidden from the property grid; setting it raises no change notification.
        ''' </summary>
        <DataMember()>
        <Browsable(False)>
        Private Property DataField As DataField
            Get
                Return Me._DataField
            End Get
            Set(value As DataField)
                Me._DataField = value
            End Set
        End Property
        Public Overrides ReadOnly Property Header As String
            Get
                Return GetHeader()
            End Get
        End Property

        ''' <summary>
        ''' Example: ColumnName "Age", BiggerThan and value 30 give "Age &gt; 30"; with Equal, no
        ''' value and ApplyNullValue set, the filter is not empty and gives "Age = [null]".
        ''' </summary>
        Private Function GetHeader() As String

            ' Without a field or a usable condition, no column text can be built, so the title or
            ' a placeholder is shown instead.
            If Me.DataField Is Nothing OrElse Me.IsEmpty = True Then
                If Me.Title <> "" Then
                    Return Title
                Else
                    Return "Undefined Filter"
                End If
            End If

            Dim headerText As String = Me.DataField.ColumnName
            headerText = headerText & " " & GetComparisonSymbol(Me.ComparisonType) & " "
            If Me.FilterValue Is Nothing OrElse Me.FilterValue.ToString = "" Then
                headerText = headerText & "[null]"
            Else
                headerText = headerText & Me.FilterValue.ToString
            End If
            Return headerText

        End Function


        <DataMember()>
        <Browsable(True), Category("DataFilter"), Description("Type of comparison.")>
        Public Property ComparisonType As ComparisonType
            Get
                Return Me._ComparisonType
            End Get
            Set(value As ComparisonType)
                Me._ComparisonType = value
                RaisePropertyChanged("ComparisonType")
                RaisePropertyChanged("Header")
            End Set
        End Property


        ''' <summary>
        ''' Maps each known comparison type to its operator text; any value outside the six cases
        ''' throws instead of returning an empty symbol.
        ''' </summary>
        Public Shared Function GetComparisonSymbol(ByVal comparisonType As GALNOTIA.ApplicationModel.ComparisonType) As String

            Select Case comparisonType
            Case GALNOTIA.ApplicationModel.ComparisonType.Equal
                Return "="
            Case GALNOTIA.ApplicationModel.ComparisonType.Unequal
                Return "<>"
            Case GALNOTIA.ApplicationModel.ComparisonType.BiggerThan
                Return ">"
            Case GALNOTIA.ApplicationModel.ComparisonType.BiggerOrEqualThan
                Return ">="
            Case GALNOTIA.ApplicationModel.ComparisonType.SmallerThan
                Return "<"
            Case GALNOTIA.ApplicationModel.ComparisonType.SmallerOrEqualThan
                Return "<="
            Case Else
                Throw New Exception("DataFilter.GetComparisonSymbol: Unexpected ComparisonType: " & comparisonType.ToString)
            End Select

        End Function


        <DataMember()>
        <Browsable(True), Category("DataFilter"), Description("Value used for filtering.")>
        Public Property FilterValue As Object
            Get
                Return Me._FilterValue
            End Get
            Set(value As Object)
                If Me.DataField IsNot Nothing Then
                    Me.DataField.DataProperties.Test(value, False)
                End If
                Me._FilterValue = value
                RaisePropertyChanged("FilterValue")
                RaisePropertyChanged("Header")
            End Set
        End Property


        ''' <summary>
        ''' Only written when True; the setter also refreshes Header because IsEmpty depends on this
        ''' flag.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True), Category("DataFilter"), Description("Set to true to use null values as filter.")>
        Public Property ApplyNullValue As Boolean
            Get
                Return Me._ApplyNullValue
            End Get
            Set(value As Boolean)
                Me._ApplyNullValue = value
                RaisePropertyChanged("ApplyNullValue")
                RaisePropertyChanged("Header")
            End Set
        End Property

        ''' <summary>
        ''' A null or empty value makes the filter empty unless ApplyNullValue is set and the
        ''' comparison is Equal or Unequal; for example, SmallerThan with no value stays empty even
        ''' with ApplyNullValue set.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                If Me.FilterValue Is Nothing OrElse Me.FilterValue.ToString = "" Then
                    If Me.ApplyNullValue Then
                        Select Case Me.ComparisonType
                        Case GALNOTIA.ApplicationModel.ComparisonType.Equal,
                             GALNOTIA.ApplicationModel.ComparisonType.Unequal
                            Return False
                        End Select
                    End If
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

    End Class

End Namespace
