' Picks the image key for a data model item's status icon, from its main status alone or from both
' its main and history statuses. In the history case the first matching rule wins, so an error on
' either side hides a success on the other. A null item throws ArgumentNullException.
Imports GALNOTIA.ApplicationModel
Public Class DataViewFunctions

	''' <summary>
	''' The order of the checks sets the priority when writing history. Both NotNeeded or both
	''' Undefined come first, then an error on either side, then warning, added and changed. E.g. main
	''' CreationAborted with history Exception gives the exception icon.
	''' </summary>
	Public Shared Function GetImageKey(dataModelItem As DataModelItem, writeHistory As Boolean) As String
		If dataModelItem Is Nothing Then Throw New ArgumentNullException(NameOf(dataModelItem))
		' For example, main Added with history Changed gives the added icon, because the Added and
		' Created check comes before the Changed check.
		If writeHistory Then
			If dataModelItem.StatusMain.Status = DBStatus.NotNeeded AndAlso
						dataModelItem.StatusHistory.Status = DBStatus.NotNeeded Then
				Return "StatusNotNeededIcon"
			ElseIf dataModelItem.StatusMain.Status = DBStatus.Undefined AndAlso
					  dataModelItem.StatusHistory.Status = DBStatus.Undefined Then
				Return "StatusUnknownIcon"
			ElseIf dataModelItem.StatusMain.Status = DBStatus.Exception OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.Exception Then
				Return "StatusExceptionIcon"
			ElseIf dataModelItem.StatusMain.Status = DBStatus.CreationAborted OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.CreationAborted OrElse
					  dataModelItem.StatusMain.Status = DBStatus.Refuted OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.Refuted Then
				Return "StatusWarningIcon"
			ElseIf dataModelItem.StatusMain.Status = DBStatus.Added OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.Added OrElse
					  dataModelItem.StatusMain.Status = DBStatus.Created OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.Created Then
				Return "StatusAddedIcon"
			ElseIf dataModelItem.StatusMain.Status = DBStatus.Changed OrElse
					  dataModelItem.StatusHistory.Status = DBStatus.Changed Then
				Return "StatusChangedIcon"
			ElseIf dataModelItem.StatusMain.IsStatusOk AndAlso
					  dataModelItem.StatusHistory.IsStatusOk Then
				Return "StatusOkIcon"
			Else
				Return "StatusUnknownIcon"
			End If
		Else
			' Statuses not listed here, such as Verified or Undefined, fall through to the
			' IsStatusOk test below.
			Select Case dataModelItem.StatusMain.Status
				Case DBStatus.NotNeeded
					Return "StatusNotNeededIcon"
				Case DBStatus.Added, DBStatus.Created
					Return "StatusAddedIcon"
				Case DBStatus.Changed
					Return "StatusChangedIcon"
				Case DBStatus.Refuted, DBStatus.CreationAborted
					Return "StatusWarningIcon"
				Case DBStatus.Exception
					Return "StatusExceptionIcon"
			End Select
			If dataModelItem.StatusMain.IsStatusOk Then
				Return "StatusOkIcon"
			Else
				Return "StatusUnknownIcon"
			End If
		End If
	End Function

End Class
