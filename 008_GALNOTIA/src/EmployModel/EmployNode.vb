' Models one node of a row's hierarchy: its access definition, an optional parent row, and a
' lazily created collection of child rows.
Imports GALNOTIA.Exceptions
Imports GALNOTIA.ApplicationModel


Namespace EmployModel

    Public Class EmployNode
        Inherits ApplicationModel.DataObject


        Public Sub New(accessNode As ApplicationModel.AccessNode, parentRow As EmployRow)
            ' Only the access node is required; parentRow may be Nothing.
            If accessNode Is Nothing Then Throw New StandardException("EmployModel.New: accessNode is null.")
            _AccessNode = accessNode
            _ParentRow = parentRow
        End Sub

        Public ReadOnly Property ParentRow As EmployRow
        Public ReadOnly Property AccessNode As AccessNode

        Public ReadOnly Property Rows As EmployRows
            Get
                If _Rows Is Nothing Then
                    _Rows = New EmployRows()
                End If
                Return _Rows
            End Get
        End Property
        ''' <summary>
        ''' Protected so that derived classes can assign or replace the row collection directly.
        ''' </summary>
        Protected _Rows As EmployRows

    End Class


End Namespace
