''' <summary>
''' Abstracts a dialog that shows an UpdateIDFieldView, also exposed as a property.
''' </summary>
Public Interface IUpdateIDFieldDialog
    Sub ShowDialog(view As UpdateIDFieldView)
    Property View As UpdateIDFieldView
End Interface
