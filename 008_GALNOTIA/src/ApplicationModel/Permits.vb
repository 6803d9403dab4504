' Collections of permits and of access fields that serialize as collection data contracts and
' raise change notifications. The Permits queries go through the permits in list order and return
' the first definite answer: a non-Nothing permission, or a defined type or permission type other
' than Undefined or None. Reordering the list can therefore change the outcome.
Imports GALNOTIA.ApplicationModel
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
<System.Runtime.Serialization.CollectionDataContractAttribute()>
Public Class Permits
	Inherits System.Collections.ObjectModel.ObservableCollection(Of Permit)

	Public Function HasPermission(ByVal employRow As EmployRow, ByVal processType As ProcessType) As Boolean?
		For Each element As Permit In Me
			Dim value = element.HasPermission(employRow, processType)
			' Nothing from a permit means it did not apply or had no answer, so the search moves
			' on to the next permit.
			If value.HasValue Then
				Return value
			End If
		Next
		Return Nothing
	End Function

	Public Function HasPermission(ByVal processType As ProcessType) As Boolean?
		For Each element As Permit In Me
			Dim value = element.HasPermission(processType)
			If value.HasValue Then
				Return value
			End If
		Next
		Return Nothing
	End Function

	Public Function HasPermission(ByVal isNewRow As Boolean?, ByVal currentM4User As Boolean?, ByVal processType As ProcessType) As Boolean?
		For Each element As Permit In Me
			Dim value = element.HasPermission(isNewRow, currentM4User, processType)
			If value.HasValue Then
				Return value
			End If
		Next
		Return Nothing
	End Function

	Public Function IsDefinedType(ByVal processType As ProcessType) As ApplicationModel.IsDefinedType
		For Each element In Me
			Dim value = element.IsDefinedType(processType)
			' The first permit whose own first matching permission is defined decides the result.
			If value <> ApplicationModel.IsDefinedType.Undefined Then
				Return value
			End If
		Next
		Return ApplicationModel.IsDefinedType.Undefined
	End Function

	Public Function DefinedPermissionType(ByVal processType As ProcessType) As PermissionType
		For Each element In Me
			Dim value = element.DefinedPermissionType(processType)
			If value <> PermissionType.None Then
				Return value
			End If
		Next
		Return PermissionType.None
	End Function

End Class

<CollectionDataContract()>
Public Class AccessFields
	Inherits System.Collections.ObjectModel.ObservableCollection(Of AccessField)
End Class
End Namespace
