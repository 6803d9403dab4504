''' <summary>
''' Abstracts a dialog whose ShowDialog call returns the chosen DBCreationOptions.
''' </summary>
Public Interface IDBCreationOptionsDialog
    Function ShowDialog() As DBCreationOptions
End Interface
