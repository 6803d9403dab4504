Imports System.Runtime.Serialization

Namespace EmployComponents

    ''' <summary>
    ''' Settings and callbacks that a record component shares with the views it opens. The dialog
    ''' types are stored with the component; the callbacks are set by the component at run time.
    ''' </summary>
    <DataContract()>
    Public Class ComponentCommons
        Inherits DataObject

        ''' <summary>
        ''' A copy with the same settings, callbacks and registrations, but without the
        ''' PropertyChanged subscribers of this instance.
        ''' </summary>
        Public Function Clone() As ComponentCommons
            Dim copy As New ComponentCommons
            copy.SetProperties(Me)
            copy.ReadEmploy = ReadEmploy
            Return copy
        End Function

        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property ParentItem As AppModelItem

#Region "Callbacks"

        ''' <summary>Shows an added view below its parent view.</summary>
        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property AddEmploy As Action(Of ComponentView, ComponentView)

        ''' <summary>Closes a record after the checks and dialogs; False when it stays open.</summary>
        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property CloseEmploy As Func(Of EmployView, Boolean)

        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property CloseChildren As Action(Of ComponentView)

        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property SaveEmploy As Action(Of EmployView)

        ''' <summary>
        ''' Opens the record of a search result row below the given view. A field, not a property, so
        ''' that callers can invoke it with its arguments directly.
        ''' </summary>
        <IgnoreDataMember()>
        Public ReadEmploy As Action(Of DataRow, Search, ComponentView)

#End Region

#Region "Registrations"

        Private _EmployControls As EmployControls
        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property EmployControls As EmployControls
            Get
                If _EmployControls Is Nothing Then _EmployControls = New EmployControls
                Return _EmployControls
            End Get
            Set(value As EmployControls)
                _EmployControls = value
            End Set
        End Property

        Private _EmployFieldTemplates As EmployFieldTemplates
        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property EmployFieldTemplates As EmployFieldTemplates
            Get
                If _EmployFieldTemplates Is Nothing Then _EmployFieldTemplates = New EmployFieldTemplates
                Return _EmployFieldTemplates
            End Get
            Set(value As EmployFieldTemplates)
                _EmployFieldTemplates = value
            End Set
        End Property

        Private _SearchFieldTemplates As SearchFieldTemplates
        <IgnoreDataMember(), System.ComponentModel.Browsable(False)>
        Public Property SearchFieldTemplates As SearchFieldTemplates
            Get
                If _SearchFieldTemplates Is Nothing Then _SearchFieldTemplates = New SearchFieldTemplates
                Return _SearchFieldTemplates
            End Get
            Set(value As SearchFieldTemplates)
                _SearchFieldTemplates = value
            End Set
        End Property

#End Region

#Region "Dialog types"

        Private _DeleteDialogType As DeleteDialogType
        <DataMember(EmitDefaultValue:=False), System.ComponentModel.Category("ComponentCommons"),
            System.ComponentModel.Description("Confirmation asked before a record is deleted.")>
        Public Property DeleteDialogType As DeleteDialogType
            Get
                Return _DeleteDialogType
            End Get
            Set(value As DeleteDialogType)
                _DeleteDialogType = value
                RaisePropertyChanged("DeleteDialogType")
            End Set
        End Property

        Private _CloseDialogType As CloseDialogType
        <DataMember(EmitDefaultValue:=False), System.ComponentModel.Category("ComponentCommons"),
            System.ComponentModel.Description("Confirmation asked before an unedited record is closed.")>
        Public Property CloseDialogType As CloseDialogType
            Get
                Return _CloseDialogType
            End Get
            Set(value As CloseDialogType)
                _CloseDialogType = value
                RaisePropertyChanged("CloseDialogType")
            End Set
        End Property

        Private _SaveDialogType As SaveDialogType
        <DataMember(EmitDefaultValue:=False), System.ComponentModel.Category("ComponentCommons"),
            System.ComponentModel.Description("Confirmation asked before a record is saved.")>
        Public Property SaveDialogType As SaveDialogType
            Get
                Return _SaveDialogType
            End Get
            Set(value As SaveDialogType)
                _SaveDialogType = value
                RaisePropertyChanged("SaveDialogType")
            End Set
        End Property

        Private _SaveAndCloseDialogType As SaveAndCloseDialogType
        <DataMember(EmitDefaultValue:=False), System.ComponentModel.Category("ComponentCommons"),
            System.ComponentModel.Description("What happens to unsaved fields when a record is closed.")>
        Public Property SaveAndCloseDialogType As SaveAndCloseDialogType
            Get
                Return _SaveAndCloseDialogType
            End Get
            Set(value As SaveAndCloseDialogType)
                _SaveAndCloseDialogType = value
                RaisePropertyChanged("SaveAndCloseDialogType")
            End Set
        End Property

#End Region

    End Class

    ''' <summary>ShowDialog, the default, asks before deleting.</summary>
    Public Enum DeleteDialogType
        ShowDialog
        NoDialog
    End Enum

    ''' <summary>NoDialog, the default, closes an unedited record silently.</summary>
    Public Enum CloseDialogType
        NoDialog
        ShowDialog
    End Enum

    Public Enum SaveDialogType
        EditedFieldsAsync
        ShowDialog
        NoDialog
    End Enum

    Public Enum SaveAndCloseDialogType
        EditedFieldsAsync
        ShowDialog
        AutoSave
        AutoDiscard
    End Enum

    ''' <summary>A control for the rows of one access node, in place of the generic record form.</summary>
    Public Interface IEmployRowComponent
        Inherits IViewComponent

        Property View As EmployRowView

    End Interface

    ''' <summary>Custom row control types by access node key; each call creates a new control.</summary>
    Public Class EmployControls
        Inherits Dictionary(Of String, Type)

        Public Function GetCustomEmployControl(accessNodeKey As String) As IEmployRowComponent
            Dim controlType As Type = Nothing
            If accessNodeKey IsNot Nothing AndAlso TryGetValue(accessNodeKey, controlType) Then
                Return CType(Activator.CreateInstance(controlType), IEmployRowComponent)
            End If
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Custom field templates, registered under "NodeKey.FieldKey" for one field or under the
    ''' DataType name for every field of that type. The field's own entry wins.
    ''' </summary>
    Public Class EmployFieldTemplates
        Inherits Dictionary(Of String, IEmployFieldTemplate)

        Public Function GetEmployFieldTemplate(accessNodeKey As String, fieldKey As String, dataType As DataType) As IEmployFieldTemplate
            Return FindTemplate(Me, accessNodeKey & "." & fieldKey, dataType)
        End Function

        Friend Shared Function FindTemplate(Of T)(templates As Dictionary(Of String, T), key As String, dataType As DataType) As T
            Dim template As T = Nothing
            If Not templates.TryGetValue(key, template) Then templates.TryGetValue(dataType.ToString, template)
            Return template
        End Function

    End Class

    ''' <summary>Custom search parameter templates, keyed like EmployFieldTemplates by "NodeKey.ColumnName".</summary>
    Public Class SearchFieldTemplates
        Inherits Dictionary(Of String, ISearchFieldTemplate)

        Public Function GetSearchFieldTemplate(accessNodeKey As String, columnName As String, dataType As DataType) As ISearchFieldTemplate
            Return EmployFieldTemplates.FindTemplate(Me, accessNodeKey & "." & columnName, dataType)
        End Function

    End Class

End Namespace
