' Modal WPF dialog that lists the tables or columns to be deleted, plus any attached items, and
' records whether to drop them. ShowDialog stores the data and binds the window to itself. Each
' read-only text property is derived from DeleteDBObjectData, so that data must be set before the
' bindings read them. The OK and Cancel handlers write the private result field before closing,
' and ShowDialog returns it once the modal loop ends.
Imports System.ComponentModel
Imports System.Windows
Imports M4CreatorView.ApplicationModel
Imports M4View

Namespace ApplicationModel
    ''' <summary>
    ''' Asks whether to drop the listed tables or columns in the database or only remove them from
    ''' the Data Model. ShowDialog returns DeleteAndDrop, DeleteOnly or Cancel.
    ''' </summary>
    Public Class DeleteTableDialog
        Implements IDeleteDBObjectDialog
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' WPF bindings refresh only the property whose name matches the string passed here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        End Sub


        ''' <summary>
        ''' The main window becomes the owner, so the dialog stays above it while open.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.Owner = Application.Current.MainWindow

        End Sub


        ''' <summary>
        ''' Written by the OK and Cancel handlers and read by ShowDialog after the window has
        ''' closed.
        ''' </summary>
        Private result As DeleteDBObjectDialogResult = DeleteDBObjectDialogResult.Cancel

        Public Function ShowDialog(deleteDBObjectData As DeleteDBObjectData) As DeleteDBObjectDialogResult Implements IDeleteDBObjectDialog.ShowDialog
            Me.DeleteDBObjectData = deleteDBObjectData
            ' The derived string properties raise no change notification, so they are read only in
            ' the binding pass that follows this assignment.
            Me.DataContext = Me
            MyBase.ShowDialog()
            ' Returns result after the window closes. If the window is closed without OK or
            ' Cancel, result stays Cancel.
            Return result

        End Function
        Public Property DeleteDBObjectData As DeleteDBObjectData Implements IDeleteDBObjectDialog.DeleteDBObjectData
            Get
                Return _DeleteDBObjectData
            End Get
            Set(value As DeleteDBObjectData)
                _DeleteDBObjectData = value
                RaisePropertyChanged("_DeleteDBObjectData")
            End Set
        End Property
        Private _DeleteDBObjectData As DeleteDBObjectData
        ''' <summary>
        ''' True when at least one attached item exists. Reading it when DeleteDBObjectData is
        ''' Nothing throws a NullReferenceException.
        ''' </summary>
        Public ReadOnly Property HasAttachedItems As Boolean Implements IDeleteDBObjectDialog.HasAttachedItems
            Get
                If DeleteDBObjectData.AttachedItems.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' One item per line. An empty collection gives an empty string.
        ''' </summary>
        Public ReadOnly Property AttachedItems As String Implements IDeleteDBObjectDialog.AttachedItems
            Get
                Return String.Join(Constants.vbNewLine, DeleteDBObjectData.AttachedItems)

            End Get
        End Property
        ''' <summary>
        ''' Produces the same text as ToDeleteItems.
        ''' </summary>
        Public ReadOnly Property DeleteItems As String Implements IDeleteDBObjectDialog.DeleteItems
            Get
                Return String.Join(Constants.vbNewLine, DeleteDBObjectData.ObjectsToDelete)


            End Get
        End Property

        ''' <summary>
        ''' A count of exactly 1 selects the singular wording, and any other count, zero included,
        ''' selects the plural. Example: Table type with two objects gives "Delete Tables".
        ''' </summary>
        Public ReadOnly Property DialogHeader As String Implements IDeleteDBObjectDialog.DialogHeader
            Get
                ' Every ObjectType other than Table is worded as columns.
                If DeleteDBObjectData.ObjectType = DeleteDBObjectType.Table Then
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Delete Table"
                    Else
                        Return "Delete Tables"
                    End If
                Else

                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Delete Column"
                    Else
                        Return "Delete Columns"
                    End If
                End If
            End Get

        End Property

        ''' <summary>
        ''' Follows the same type and count rule as DialogHeader.
        ''' </summary>
        Public ReadOnly Property ObjectsToDeleteGroupHeader As String Implements IDeleteDBObjectDialog.ObjectsToDeleteGroupHeader
            Get
                If DeleteDBObjectData.ObjectType = DeleteDBObjectType.Table Then
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Database Table To Drop"
                    Else
                        Return "Database Tables To Drop"
                    End If
                Else
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Database Column To Drop"
                    Else
                        Return "Database Columns To Drop"
                    End If

                End If
            End Get
        End Property
        ''' <summary>
        ''' Follows the same type and count rule, with "all" added in the plural wording.
        ''' </summary>
        Public ReadOnly Property DropHeader As String Implements IDeleteDBObjectDialog.DropHeader
            Get
                If DeleteDBObjectData.ObjectType = DeleteDBObjectType.Table Then
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Drop table"
                    Else
                        Return "Drop all tables"
                    End If
                Else
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Drop column"
                    Else
                        Return "Drop all columns"
                    End If

                End If


            End Get
        End Property
        ''' <summary>
        ''' Follows the same type and count rule, naming the option that keeps the database objects.
        ''' </summary>
        Public ReadOnly Property RemoveOnlyHeader As String Implements IDeleteDBObjectDialog.RemoveOnlyHeader
            Get
                If DeleteDBObjectData.ObjectType = DeleteDBObjectType.Table Then
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Do not drop table - remove from Data Model only"
                    Else
                        Return "Do not drop tables - remove from Data Model only"
                    End If
                Else
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Do not drop column - remove from Data Model only"
                    Else
                        Return "Do not drop columns - remove from Data Model only"
                    End If

                End If


            End Get
        End Property
        ''' <summary>
        ''' Follows the same type and count rule, with stronger wording when several objects are
        ''' affected.
        ''' </summary>
        Public ReadOnly Property WarningMessage As String Implements IDeleteDBObjectDialog.WarningMessage
            Get
                If DeleteDBObjectData.ObjectType = DeleteDBObjectType.Table Then
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Table data will be deleted permanently!"
                    Else
                        Return "Data of ALL tables will be deleted permanently!"
                    End If
                Else
                    If DeleteDBObjectData.ObjectsToDelete.Count = 1 Then
                        Return "Column data will be deleted permanently!"
                    Else
                        Return "Data of ALL columns will be deleted permanently!"
                    End If

                End If


            End Get
        End Property
        ''' <summary>
        ''' Each object name is placed on its own line.
        ''' </summary>
        Public ReadOnly Property ToDeleteItems As String Implements IDeleteDBObjectDialog.ToDeleteItems
            Get
                Return String.Join(Constants.vbNewLine, DeleteDBObjectData.ObjectsToDelete)


            End Get
        End Property
        ''' <summary>
        ''' Starts False to match the remove-only radio button, which is checked initially. OK
        ''' without changing the choice yields DeleteOnly. The change notification shows or hides the
        ''' warning.
        ''' </summary>
        Public Property DropDBObject As Boolean Implements IDeleteDBObjectDialog.DropDBObject
            Get
                Return _DropDBObject
            End Get
            Set(value As Boolean)
                _DropDBObject = value
                RaisePropertyChanged("DropDBObject")
            End Set
        End Property
        Private _DropDBObject As Boolean

        ''' <summary>
        ''' DropDBObject is read as it stands when OK is pressed: True gives DeleteAndDrop and False
        ''' gives DeleteOnly.
        ''' </summary>
        Private Sub OnOKClick(sender As Object, e As RoutedEventArgs)
            If Me.DropDBObject Then
                result = DeleteDBObjectDialogResult.DeleteAndDrop
            Else
                result = DeleteDBObjectDialogResult.DeleteOnly

            End If
            Me.Close()

        End Sub

        Private Sub OnCancelClick(sender As Object, e As RoutedEventArgs)
            result = DeleteDBObjectDialogResult.Cancel
            Me.Close()

        End Sub

        ''' <summary>
        ''' Raised through RaisePropertyChanged. WPF subscribes to it once the window is its own
        ''' data context.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
