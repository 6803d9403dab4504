Namespace EmployModel

    ''' <summary>The items of a selection list, read by SelectionListReader.</summary>
    Public Class SelectionItems
        Inherits System.Collections.ObjectModel.ObservableCollection(Of SelectionItem)
    End Class

    ''' <summary>A row of another table that points at a record through its ID column.</summary>
    Public Class ChildReference
        Public Property TargetRecord As String
        Public Property TargetTable As String
    End Class

    ''' <summary>What refers to a record: selection fields holding its value and child rows.</summary>
    Public Class ReferenceData

        Public Sub New(employRow As EmployRow)
            Me.EmployRow = employRow
        End Sub

        Public ReadOnly Property EmployRow As EmployRow

        Public Property SelectionReferences As New List(Of SelectionReference)

        Public Property ChildReferences As New List(Of ChildReference)

    End Class

    ''' <summary>One stored value of a field, read from the history table.</summary>
    Public Class HistoryItem
        Public Property M4Date As Date
        Public Property M4User As String
        Public Property Value As Object
        Public Property ValueString As String
        Public Property ValueFormattedString As String
        Public Property DiffersFromCurrent As Boolean
    End Class

    ''' <summary>The edited fields of one row, headed by the row's header.</summary>
    Public Class EditedFieldsNode
        Public Property Header As String
        Public ReadOnly Property Fields As New List(Of EmployField)
    End Class

    ''' <summary>The message a field shows while its record is locked by another session.</summary>
    Public Class LockValidationResult
        Inherits ValidationResult
    End Class

End Namespace
