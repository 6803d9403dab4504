' Represents one choice in a selection list: a display header, an underlying value, optional image
' paths and arbitrary attached values. The setters raise change notifications for binding, and the
' collections are created on first access.
Namespace EmployModel

    Public Class SelectionItem
        Inherits ApplicationModel.DataObject

        Public Property Header As String
            Get
                ' An empty or Nothing header is shown using the "CharNullValue" resource string
                ' instead of a blank entry.
                If _Header = "" Then
                    Return Tools.Resources.GetString("CharNullValue")
                Else
                    Return _Header
                End If
            End Get
            Set(value As String)
                _Header = value
                RaisePropertyChanged("Header")
            End Set
        End Property
        Private _Header As String


        Public ReadOnly Property ImagePaths As List(Of String)
            Get
                If _ImagePaths Is Nothing Then
                    _ImagePaths = New List(Of String)
                End If
                Return _ImagePaths
            End Get
        End Property
        Private _ImagePaths As List(Of String)

        Default Public ReadOnly Property ImagePath(index As Integer) As String
            Get
                ' An index beyond the list returns Nothing rather than throwing, but a negative
                ' index still throws ArgumentOutOfRangeException. The stored path is resolved
                ' through GetRepositoryOrImportPath before it is returned.
                If ImagePaths.Count < index + 1 Then Return Nothing

                Return ApplicationModel.ImagePathProperties.GetRepositoryOrImportPath(ImagePaths(index), Nothing)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return _Value
            End Get
            Set(ByVal value As Object)
                _Value = value
                RaisePropertyChanged("Value")
            End Set
        End Property
        Private _Value As Object

        Public Property Selectable As Boolean
            Get
                Return _Selectable
            End Get
            Set(ByVal value As Boolean)
                _Selectable = value
                RaisePropertyChanged("Selectable")
            End Set
        End Property
        ''' <summary>
        ''' Items are selectable unless explicitly turned off.
        ''' </summary>
        Private _Selectable As Boolean = True

        ''' <summary>
        ''' Free-form extra data keyed by name. Keys are unique, so writing an existing key through
        ''' the indexer replaces its value.
        ''' </summary>
        Public ReadOnly Property AttachedValues As Dictionary(Of String, Object)
            Get
                If _AttachedValues Is Nothing Then
                    _AttachedValues = New Dictionary(Of String, Object)
                End If
                Return _AttachedValues
            End Get
        End Property
        Private _AttachedValues As Dictionary(Of String, Object)

    End Class

End Namespace
