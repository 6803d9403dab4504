''' <summary>
''' Creates an instance of ImplementationType, which must be set and implement
''' IDeleteDBObjectDialog, and shows it.
''' </summary>
Public Class DeleteDBObjectDialogView

	Public Shared Property ImplementationType As Type

	Public Shared Function ShowDialog(deleteDBObjectData As DeleteDBObjectData) As DeleteDBObjectDialogResult
		Dim view As IDeleteDBObjectDialog = Activator.CreateInstance(ImplementationType)
		Return view.ShowDialog(deleteDBObjectData)
	End Function

End Class
