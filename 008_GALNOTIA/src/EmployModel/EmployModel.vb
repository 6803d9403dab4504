' Defines the supporting types for the employ model: selection references, validation results and
' their collection, and a search description. A Search takes its node and parameters at
' construction. Result fields and ordering are then filled in, and default column headers are
' derived from the result fields on first use.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

Namespace EmployModel

    Public Class SelectionReference
        Public Property SelectionField As String
        Public Property TargetField As String
        Public Property TargetRecord As String
        Public Property TargetTable As String
    End Class

    ''' <summary>
    ''' Represents a single validation message. The three No* flags decide whether it blocks actions
    ''' and whether EmployField also forwards it to the row.
    ''' </summary>
    Public Class ValidationResult
        Inherits ApplicationModel.DataObject

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Only Message raises a change notification, so a Header changed after construction is not
        ''' announced to bindings.
        ''' </summary>
        Public Sub New(header As String, message As String)
            Me.Header = header
            Me.Message = message
        End Sub
        Public Property Header As String

        Public Property Message As String
            Get
                Return _Message
            End Get
            Set(ByVal value As String)
                _Message = value
                RaisePropertyChanged("Message")
            End Set
        End Property
        Private _Message As String


        Public Property NoSaving As Boolean
        Public Property NoClosing As Boolean
        Public Property NoDeleting As Boolean

        Public ReadOnly Property FieldInfoOnly As Boolean
            Get
                ' True only when none of the three flags is set. For example, a result with
                ' NoSaving = True is not FieldInfoOnly.
                Return Not NoSaving AndAlso Not NoClosing AndAlso Not NoDeleting
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Marked as a collection data contract so the list serializes as a plain collection of
    ''' results.
    ''' </summary>
    <System.Runtime.Serialization.CollectionDataContract>
    Public Class ValidationResults
        Inherits List(Of ValidationResult)

        ''' <summary>
        ''' Matches on each result's Guid and returns the first hit, or Nothing.
        ''' </summary>
        Public Function GetResult(ByVal id As Guid) As ValidationResult
            For Each result In Me
                If result.Guid = id Then Return result
            Next

            Return Nothing

        End Function

        Public Function ContainsResult(ByVal id As Guid) As Boolean
            For Each result In Me
                If result.Guid = id Then Return True
            Next

            Return False

        End Function


    End Class

    Public Class Search
        Inherits ApplicationModel.DataObject

        Public Sub New(accessModelNode As ApplicationModel.AccessModelNode, searchParameters As ApplicationModel.SearchParameterFields)
            ' Both arguments are required. The node is also the reference point for
            ' GetDefaultResultFieldHeader.
            If accessModelNode Is Nothing Then Throw New ArgumentNullException("accessModelNode")
            If searchParameters Is Nothing Then Throw New ArgumentNullException("searchParameters")
            _AccessModelNode = accessModelNode
            _SearchParameters = searchParameters

        End Sub

        Public ReadOnly Property AccessModelNode As ApplicationModel.AccessModelNode
        Public ReadOnly Property SearchParameters As ApplicationModel.SearchParameterFields

        Public Property ResultType As ApplicationModel.SearchResultType
        Public Property RefreshOnly As Boolean
        Public Property DBCommand As DBInterface.DBCommand
        Public Property Result As DataTable
        Public Property WasOneByOneSearch As Boolean
        Public Property UseOrForSearchParameters As Boolean

        Public ReadOnly Property ResultFields As ApplicationModel.AccessFields
            Get
                If _ResultFields Is Nothing Then
                    _ResultFields = New ApplicationModel.AccessFields
                End If
                Return _ResultFields
            End Get
        End Property
        Private _ResultFields As ApplicationModel.AccessFields

        ''' <summary>
        ''' Keyed by integer, so the column names enumerate in ascending key order whatever order
        ''' they were added in.
        ''' </summary>
        Public ReadOnly Property OrderByFields As SortedList(Of Integer, String)
            Get
                If _OrderByFields Is Nothing Then
                    _OrderByFields = New SortedList(Of Integer, String)
                End If
                Return _OrderByFields
            End Get
        End Property
        Private _OrderByFields As SortedList(Of Integer, String)

        Public ReadOnly Property DefaultResultFieldHeaders As Dictionary(Of String, ApplicationModel.DataField)
            Get
                If _DefaultResultFieldHeaders Is Nothing Then
                    ' Built once from ResultFields on first read. Result fields added afterwards
                    ' do not appear until the cache is cleared.
                    _DefaultResultFieldHeaders = GetDefaultResultFieldHeaders()
                End If

                Return _DefaultResultFieldHeaders

            End Get
        End Property
        Private _DefaultResultFieldHeaders As Dictionary(Of String, ApplicationModel.DataField)

        Private Function GetDefaultResultFieldHeaders() As Dictionary(Of String, ApplicationModel.DataField)
            Dim defaultResultFieldHeader As String
            Dim defaultSelectionFieldHeader As String

            Dim result As New Dictionary(Of String, ApplicationModel.DataField)

            For Each resultField In ResultFields

                defaultResultFieldHeader = GetDefaultResultFieldHeader(resultField)
                ' A field without selection items contributes one header. A field with selection
                ' items contributes one header per selection-list field instead of its own.
                ' Dictionary.Add throws ArgumentException if two fields produce the same header.
                If resultField.SelectionItems Is Nothing Then
                    result.Add(defaultResultFieldHeader, resultField.DataField)
                Else
                    For Each selectionField In resultField.SelectionList.Fields
                        defaultSelectionFieldHeader = GetDefaultSelectionFieldHeader(defaultResultFieldHeader, selectionField)
                        result.Add(defaultSelectionFieldHeader, selectionField.DataField)
                    Next
                End If

            Next

            Return result

        End Function
        Public Function GetDefaultResultFieldHeader(resultField As ApplicationModel.AccessField) As String
            If resultField Is Nothing Then Throw New ArgumentNullException("resultField")

            ' Compares by reference: fields that belong directly to the search's node keep their
            ' bare header. Others get their parent node's header prefixed, e.g. a "Name" field
            ' under an "Address" node becomes "Address Name".
            If resultField.ParentNode Is AccessModelNode Then
                Return resultField.Header
            Else
                Return resultField.ParentNode.Header & " " & resultField.Header
            End If
        End Function
        Public Function GetDefaultSelectionFieldHeader(resultFieldHeader As String, selectionField As ApplicationModel.SelectionField) As String
            If resultFieldHeader Is Nothing Then Throw New ArgumentNullException("resultFieldHeader")
            If selectionField Is Nothing Then Throw New ArgumentNullException("selectionField")

            ' In Visual Basic, = "" is also true for Nothing. Without a result-list title,
            ' "Address Name" plus a selection field "Code" gives "Address Name Code".
            If selectionField.ResultListTitle = "" Then
                Return resultFieldHeader & " " & selectionField.Header
            Else
                Return selectionField.ResultListTitle
            End If
        End Function
    End Class

End Namespace
