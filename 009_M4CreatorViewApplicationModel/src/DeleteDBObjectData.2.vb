Public Enum DeleteDBObjectType
    Table
    Column
End Enum

Public Enum DeleteDBObjectDialogResult
    DeleteAndDrop
    DeleteOnly
    Cancel
End Enum

Public Interface IDeleteDBObjectDialog
    ''' <summary>
    ''' Callers must handle all three results, including Cancel, before changing anything.
    ''' </summary>
    Function ShowDialog(deleteDBObjectData As DeleteDBObjectData) As DeleteDBObjectDialogResult
End Interface
