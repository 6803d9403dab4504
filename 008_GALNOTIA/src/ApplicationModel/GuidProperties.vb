' Holds GUID-specific settings for a data field: whether a new GUID is the column's default value,
' and how incoming values are validated as Guid. The three-state setting lets an explicit Yes or
' No override the automatic rule, which otherwise applies only to main-table M4ID columns of nodes
' edited outside GALNOTIA. Validation converts values through the parent node's database adapter
' before the nullable base check.
Imports GALNOTIA.Types
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace ApplicationModel
<DataContract()>
Partial Public Class GuidProperties
    Inherits NullableDataProperties
    Private isLoaded As Boolean
    Public Sub New(dataField As DataField)
        Me.DataField = dataField
        isLoaded = True
    End Sub
    ''' <summary>
    ''' DataContract deserialization does not run the constructor, so this callback sets the flag
    ''' that the constructor sets for new instances.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(context As StreamingContext)
        isLoaded = True
    End Sub

    Private _NewGuidIsDefaultValueSetting As ThreeStateType = ThreeStateType.Undefined
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)> <Category("GuidProperties")>
    <Description("Set to true to use the new guid as default value. Existing null values will be updated with new GUIDs if column is not nullable.")>
    Public Property NewGuidIsDefaultValueSetting As ThreeStateType
        Get
            Return _NewGuidIsDefaultValueSetting
        End Get
        Set(value As ThreeStateType)
            _NewGuidIsDefaultValueSetting = value
            ' Also notifies NewGuidIsDefaultValue, because that read-only value is computed from
            ' this setting.
            RaisePropertyChanged("NewGuidIsDefaultValue")
            RaisePropertyChanged("DataProperties")
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(True)>
    <Category("GuidProperties")>
    <Description("If true new GUID is used as default value. Existing null values will be updated with new GUIDs if column is not nullable. Returns true if NewGuidIsDefaultValueSetting if Yes, false if NewGuidIsDefaultValueSetting is No, " &
                 "true if DataField is an M4ID and DataField.ParentNode.IsEditedOutsideM4, otherwise false.")>
    <[ReadOnly](True)>
    Public ReadOnly Property NewGuidIsDefaultValue As Boolean
        Get
            ' Yes and No override everything. Undefined yields true only for an M4ID column on a
            ' main-table-only StandardDataField whose parent node is edited outside GALNOTIA.
            If _NewGuidIsDefaultValueSetting = ThreeStateType.Yes Then
                Return True
            ElseIf _NewGuidIsDefaultValueSetting = ThreeStateType.No Then
                Return False
            Else
                If DataField.ColumnName = "M4ID" AndAlso TypeOf (DataField) Is StandardDataField AndAlso CType(DataField, StandardDataField).IsMainTableOnly Then
                    Return DataField.ParentNode.IsEditedOutsideM4
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
        Dim g As Guid
        ' If the adapter cannot convert the value, it is left as is and BasicValidation judges it
        ' against the Guid type and the NotNull setting.
        If value IsNot Nothing AndAlso DataField.ParentNode.DBAdapter.TryConvertToGuid(value, g) Then value = g
        Return BasicValidation(value, GetType(Guid), targetIsMandatory)
    End Function

End Class

End Namespace
