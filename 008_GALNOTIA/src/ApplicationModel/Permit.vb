' Decides whether one permit applies to a record, or to record traits such as newness and last
' editor, and if it does, what it allows for a given process type. Each Applies overload checks
' the four exclusion flags and the conditions list. HasPermission then asks the permit's
' Permission entries and returns Nothing when the permit does not apply, so the caller can try
' another permit. Conditions and permissions are created lazily, serialized through private
' surrogate properties that leave out empty lists, and both raise PropertyChanged when their
' collection changes.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.EmployModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.Exceptions

Namespace ApplicationModel
<System.Runtime.Serialization.DataContract()>
Public Class Permit
	Inherits AppModelItem

	''' <summary>
	''' The access node goes to the base class and is also kept here, because AddCondition gives it
	''' to every condition it creates.
	''' </summary>
	Sub New(ByVal accessNode As AccessNode)
		MyBase.New(accessNode)
		Me.AccessNode = accessNode
	End Sub

	' ACCESS NODE

	Private _AccessNode As AccessNode
	''' <summary>
	''' Serialized with the permit but hidden from the property grid.
	''' </summary>
	<DataMember>
	<Browsable(False)>
	Public Property AccessNode() As AccessNode
		Get
			Return _AccessNode
		End Get
		Set(ByVal value As AccessNode)
			_AccessNode = value
		End Set
	End Property

	' EXCLUDE NEW RECORDS

	Private _ExcludeNewRecords As Boolean
	''' <summary>
	''' EmitDefaultValue False leaves a False flag out of the serialized data, and all four
	''' exclusion flags work this way.
	''' </summary>
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(True)>
	<Category("Permit")>
	<Description("Check this if you don't want to apply permit to new records.")>
	Public Property ExcludeNewRecords() As Boolean
		Get
			Return _ExcludeNewRecords
		End Get
		Set(ByVal value As Boolean)
			_ExcludeNewRecords = value
			' The property change is raised so that bound editors refresh when the flag is
			' toggled.
			RaisePropertyChanged("ExcludeNewRecords")
		End Set
	End Property

	' EXCLUDE EXISTING RECORDS

	Private _ExcludeExistingRecords As Boolean
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(True)>
	<Category("Permit")>
	<Description("Check this if you don't want to apply permit to existing records.")>
	Public Property ExcludeExistingRecords() As Boolean
		Get
			Return _ExcludeExistingRecords
		End Get
		Set(ByVal value As Boolean)
			_ExcludeExistingRecords = value
			RaisePropertyChanged("ExcludeExistingRecords")
		End Set
	End Property

	' EXCLUDE RECORDS EDITED BY OTHER USERS

	Private _ExcludeOtherUserEditedRecords As Boolean
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(True)>
	<Category("Permit")>
	<Description("Check this if you don't want to apply permit to records edited last time by users different than current user.")>
	Public Property ExcludeOtherUserEditedRecords() As Boolean
		Get
			Return _ExcludeOtherUserEditedRecords
		End Get
		Set(ByVal value As Boolean)
			_ExcludeOtherUserEditedRecords = value
			RaisePropertyChanged("ExcludeOtherUserEditedRecords")
		End Set
	End Property

	' EXCLUDE RECORDS EDITED BY CURRENT USER

	Private _DoNotApplyToRecordsEditedByCurrentUser As Boolean
	''' <summary>
	''' The data member takes the property name, ExcludeCurrentUserEditedRecords, not the name of
	''' the backing field.
	''' </summary>
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(True)>
	<Category("Permit")>
	<Description("Check this if you don't want to apply permit to records edited last time by current user.")>
	Public Property ExcludeCurrentUserEditedRecords() As Boolean
		Get
			Return _DoNotApplyToRecordsEditedByCurrentUser
		End Get
		Set(ByVal value As Boolean)
			_DoNotApplyToRecordsEditedByCurrentUser = value
			RaisePropertyChanged("ExcludeCurrentUserEditedRecords")
		End Set
	End Property

	' CONDITIONS

	Public Function AddCondition() As ConditionParameterField
		' Delegates with a Nothing title.
		Return AddCondition(Nothing)
	End Function

	Public Function AddCondition(ByVal title As String) As ConditionParameterField
		' The new condition shares this permit's access node and is appended, so conditions are
		' evaluated in the order they were added.
		Dim condition As New ConditionParameterField(Me.AccessNode)
		condition.Title = title
		Conditions.Add(condition)
		Return condition
	End Function

	''' <summary>
	''' Serialization surrogate for Conditions, which is itself marked IgnoreDataMember.
	''' </summary>
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(False)>
	Private Property ConditionsData() As ConditionParameterFields
		Get
			' An empty list is returned as Nothing, so with EmitDefaultValue False it is left out
			' of the data.
			If _Conditions Is Nothing OrElse _Conditions.Count = 0 Then
				Return Nothing
			Else
				Return _Conditions
			End If
		End Get
		Set(ByVal value As ConditionParameterFields)
			' Assigning the WithEvents field re-attaches OnConditionsCollectionChanged to the
			' incoming collection.
			_Conditions = value
		End Set
	End Property

	Private WithEvents _Conditions As ConditionParameterFields

	<IgnoreDataMember>
	<Browsable(False)>
	Public ReadOnly Property Conditions() As ConditionParameterFields
		Get
			' Created on first access, because the field stays Nothing when the data member was
			' omitted or was never set.
			If _Conditions Is Nothing Then
				_Conditions = New ConditionParameterFields()
			End If
			Return _Conditions
		End Get
	End Property

	''' <summary>
	''' Any add, remove or reset in the collection is reported as a change of the Conditions
	''' property.
	''' </summary>
	Private Sub OnConditionsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Conditions.CollectionChanged
		RaisePropertyChanged("Conditions")
	End Sub

	' PERMISSIONS

	Public Function AddNewPermission(ByVal processType As ProcessType) As Permission
		Return AddNewPermission(Nothing, processType)
	End Function

	Public Function AddNewPermission(ByVal title As String, ByVal processType As ProcessType) As Permission
		' The permission is created with this permit as its owner and appended to Permissions,
		' whose order GetPermission follows.
		Dim permission As New Permission(Me, processType)
		permission.Title = title
		Permissions.Add(permission)
		Return permission
	End Function

	''' <summary>
	''' Serialization surrogate for Permissions that works like ConditionsData: an empty list is
	''' written as Nothing and left out.
	''' </summary>
	<DataMember(EmitDefaultValue:=False)>
	<Browsable(False)>
	Private Property PermissionsData() As Permissions
		Get
			If _Permissions Is Nothing OrElse _Permissions.Count = 0 Then
				Return Nothing
			Else
				Return _Permissions
			End If
		End Get
		Set(ByVal value As Permissions)
			_Permissions = value
		End Set
	End Property

	Private WithEvents _Permissions As Permissions

	<IgnoreDataMember>
	<Browsable(False)>
	Public ReadOnly Property Permissions() As Permissions
		Get
			' Created lazily for the same reason as Conditions.
			If _Permissions Is Nothing Then
				_Permissions = New Permissions()
			End If
			Return _Permissions
		End Get
	End Property

	Private Sub OnPermissionsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Permissions.CollectionChanged
		RaisePropertyChanged("Permissions")
	End Sub

	' APPLIES

	Public Function Applies(ByVal employRow As EmployRow) As Boolean

		' Full check against a concrete row. Each exclusion flag is tested first, then every
		' condition must pass (logical AND). With ExcludeNewRecords set and a new row, the method
		' returns False before any condition is looked at.
		Dim employField As EmployField = Nothing

		' ExcludeNewRecords
		If Me.ExcludeNewRecords AndAlso employRow.IsNew Then
			Return False
		End If

		' ExcludeExistingRecords
		If Me.ExcludeExistingRecords AndAlso Not employRow.IsNew Then
			Return False
		End If

		' ExcludeCurrentUserEditedRecords
		If Me.ExcludeCurrentUserEditedRecords AndAlso employRow.M4User = M4App.UserFullName Then
			' The comparison is against the row's M4User value and M4App.UserFullName.
			Return False
		End If

		' ExcludeOtherUserEditedRecords
		If Me.ExcludeOtherUserEditedRecords AndAlso employRow.M4User <> M4App.UserFullName Then
			Return False
		End If

		' Conditions
		For Each condition As ConditionParameterField In Conditions
			If employRow Is Nothing Then
				Throw New ArgumentNullException("employRow")
			End If
			' The row's field is looked up by the Guid of the condition's parameter field, and the
			' lookup is reset to Nothing so no value carries over from the previous condition.
			If condition.ParameterDataField IsNot Nothing Then
				employField = employRow.Employ.GetField(condition.ParameterDataField.Guid)
			Else
				employField = Nothing
			End If

			' A custom condition object takes over the whole test for this condition, and the
			' built-in comparison is skipped.
			If condition.CustomConditionObject IsNot Nothing Then
				If Not condition.CustomConditionObject.MeetsCondition(condition, employRow, employField) Then
					Return False
				End If
				Continue For
			End If

			' When no field was found the condition is passed over, so it does not block the
			' permit.
			If employField IsNot Nothing Then
				If Not MeetsCondition(condition, employField) Then
					Return False
				End If
			End If
		Next

		Return True

	End Function

	''' <summary>
	''' Used when only record traits are known. Conditions cannot be evaluated without a row, so any
	''' condition makes the permit not apply. A Nothing argument counts as an exclusion whenever the
	''' matching flag is set.
	''' </summary>
	Public Function Applies(ByVal isNewRow As Boolean?, ByVal currentM4User As Boolean?) As Boolean

		' Conditions
		If Me.Conditions.Count <> 0 Then
			Return False
		End If

		' ExcludeNewRecords
		If Me.ExcludeNewRecords Then
			' With ExcludeNewRecords set, isNewRow of Nothing or True gives False, and only a
			' known False lets the check go on.
			If Not isNewRow.HasValue OrElse isNewRow.Value Then
				Return False
			End If
		End If

		' ExcludeExistingRecords
		If Me.ExcludeExistingRecords Then
			If Not isNewRow.HasValue OrElse Not isNewRow.Value Then
				Return False
			End If
		End If

		' ExcludeCurrentUserEditedRecords
		If Me.ExcludeCurrentUserEditedRecords() Then
			' With ExcludeCurrentUserEditedRecords set, currentM4User of Nothing or True gives
			' False.
			If Not currentM4User.HasValue OrElse currentM4User.Value Then
				Return False
			End If
		End If

		' ExcludeOtherUserEditedRecords
		If Me.ExcludeOtherUserEditedRecords() Then
			If Not currentM4User.HasValue OrElse Not currentM4User.Value Then
				Return False
			End If
		End If

		Return True

	End Function

	''' <summary>
	''' Used with no record information, so the permit applies only when it has no conditions and no
	''' exclusion flag set.
	''' </summary>
	Public Function Applies() As Boolean

		' Conditions
		If Me.Conditions.Count <> 0 Then
			Return False
		End If

		' ExcludeNewRecords
		If Me.ExcludeNewRecords Then
			Return False
		End If

		' ExcludeExistingRecords
		If Me.ExcludeExistingRecords Then
			Return False
		End If

		' ExcludeCurrentUserEditedRecords
		If Me.ExcludeCurrentUserEditedRecords() Then
			Return False
		End If

		' ExcludeOtherUserEditedRecords
		If Me.ExcludeOtherUserEditedRecords() Then
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' Compares the field's StartValue on the left with the condition's ParameterValue on the
	''' right. Equal and Unequal compare the ToString forms of the two values, and the ordering
	''' comparisons convert both values to the parameter field's data type.
	''' </summary>
	Private Shared Function MeetsCondition(ByVal condition As ConditionParameterField, ByVal employField As EmployField) As Boolean

		' If either side is Nothing, the condition fails unless ApplyNullValue is set. Then Equal
		' holds only when both sides are Nothing, Unequal holds when exactly one side is Nothing,
		' and any ordering comparison fails.
		If condition.ParameterValue Is Nothing OrElse employField.FieldValue.StartValue Is Nothing Then
			If Not condition.ApplyNullValue Then
				Return False
			End If
			Select Case condition.ComparisonType
				Case ComparisonType.Equal
					If condition.ParameterValue Is Nothing AndAlso employField.FieldValue.StartValue Is Nothing Then
						Return True
					Else : Return False
					End If
				Case ComparisonType.Unequal
					If condition.ParameterValue Is Nothing AndAlso employField.FieldValue.StartValue Is Nothing Then
						Return False
					Else : Return True
					End If
				Case Else
					Return False
			End Select

		Else
			Select Case condition.ComparisonType
				Case ComparisonType.Equal
					' String comparison, so an integer 5 equals a parameter stored as "5".
					If condition.ParameterValue.ToString() = employField.FieldValue.StartValue.ToString() Then
						Return True
					Else : Return False
					End If
				Case ComparisonType.Unequal
					If condition.ParameterValue.ToString() <> employField.FieldValue.StartValue.ToString() Then
						Return True
					Else : Return False
					End If
				Case Else
					' Ordering comparisons depend on the parameter field's DataType, and data
					' types not listed here raise a StandardException.
					Select Case condition.ParameterDataField.DataType
						Case DataType.AutoIncrementData, DataType.IntegerData

							' Convert.ToInt64 also accepts numeric strings, so a parameter of "10"
							' against a value of 12 with BiggerThan returns True.
							Dim leftValue As Long = Convert.ToInt64(employField.FieldValue.StartValue)
							Dim rightValue As Long = Convert.ToInt64(condition.ParameterValue)
							Select Case condition.ComparisonType
								Case ComparisonType.BiggerThan
									If leftValue > rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.BiggerOrEqualThan
									If leftValue >= rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerThan
									If leftValue < rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerOrEqualThan
									If leftValue <= rightValue Then
										Return True
									Else : Return False
									End If
							End Select

						Case DataType.BooleanData

							Dim leftValue As Boolean = CType(employField.FieldValue.StartValue, Boolean)
							Dim rightValue As Boolean = CType(condition.ParameterValue, Boolean)
							Select Case condition.ComparisonType
								Case ComparisonType.BiggerThan
									If leftValue > rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.BiggerOrEqualThan
									If leftValue >= rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerThan
									If leftValue < rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerOrEqualThan
									If leftValue <= rightValue Then
										Return True
									Else : Return False
									End If
							End Select

						Case DataType.DateTimeData, DataType.DateData

							Dim leftValue As DateTime = CType(employField.FieldValue.StartValue, DateTime)
							Dim rightValue As DateTime = CType(condition.ParameterValue, DateTime)
							Select Case condition.ComparisonType
								Case ComparisonType.BiggerThan
									If leftValue > rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.BiggerOrEqualThan
									If leftValue >= rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerThan
									If leftValue < rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerOrEqualThan
									If leftValue <= rightValue Then
										Return True
									Else : Return False
									End If
							End Select

						Case DataType.DecimalData

							Dim leftValue As Decimal = CType(employField.FieldValue.StartValue, Decimal)
							Dim rightValue As Decimal = CType(condition.ParameterValue, Decimal)
							Select Case condition.ComparisonType
								Case ComparisonType.BiggerThan
									If leftValue > rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.BiggerOrEqualThan
									If leftValue >= rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerThan
									If leftValue < rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerOrEqualThan
									If leftValue <= rightValue Then
										Return True
									Else : Return False
									End If
							End Select

						Case DataType.StringData

							' The relational operators on these strings follow the project's
							' Option Compare setting.
							Dim leftValue As String = employField.FieldValue.StartValue.ToString()
							Dim rightValue As String = condition.ParameterValue.ToString()
							Select Case condition.ComparisonType
								Case ComparisonType.BiggerThan
									If leftValue > rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.BiggerOrEqualThan
									If leftValue >= rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerThan
									If leftValue < rightValue Then
										Return True
									Else : Return False
									End If
								Case ComparisonType.SmallerOrEqualThan
									If leftValue <= rightValue Then
										Return True
									Else : Return False
									End If
							End Select

						Case Else
							Throw New StandardException("DataType " & condition.ParameterDataField.DataType.ToString() & " is not valid for ComparisonTypes different than Equal or Unequal.")
					End Select
			End Select
		End If

		' Reached only when the comparison type is an ordering one that the inner Select Case does
		' not list.
		Throw New StandardException("Unexpected comparison. DataType: " & condition.ParameterDataField.DataType.ToString() & " ComparisonType: " & condition.ComparisonType.ToString())

	End Function

	' HAS PERMISSION AND APPLIES

	Public Function HasPermission(ByVal employRow As EmployRow, ByVal processType As ProcessType) As Boolean?
		' Nothing means the permit does not apply, as opposed to False, which means a matching
		' permission denies.
		If Applies(employRow) Then
			Return GetPermission(processType)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Same as the row overload, but it is based on record traits.
	''' </summary>
	Public Function HasPermission(ByVal isNewRow As Boolean?, ByVal currentM4User As Boolean?, ByVal processType As ProcessType) As Boolean?
		If Applies(isNewRow, currentM4User) Then
			Return GetPermission(processType)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Same, for when no record is known.
	''' </summary>
	Public Function HasPermission(ByVal processType As ProcessType) As Boolean?
		If Applies() Then
			Return GetPermission(processType)
		Else
			Return Nothing
		End If
	End Function

	' IS DEFINED AND PERMISSION TYPE

	Public Function IsDefinedType(ByVal processType As ProcessType) As IsDefinedType
		' The first permission for the process type decides the result, and any later entries are
		' ignored.
		For Each element In Permissions
			If element.ProcessType = processType Then
				' A matching permission whose type is None counts as undefined.
				If element.PermissionType = PermissionType.None Then
					Return ApplicationModel.IsDefinedType.Undefined
				End If
				' Conditions or exclusion flags make the outcome depend on the record.
				If Conditions.Count <> 0 OrElse ExcludesRecords() Then
					Return ApplicationModel.IsDefinedType.DefinedWithConditions
				End If
				If element.PermissionType = PermissionType.Roles Then
					' A role permission counts as fully defined only when both the match outcome
					' and the no-match outcome are set.
					If element.PermissionTypeOnRoleMatch = RolePermissionType.None OrElse element.PermissionTypeOnNoRoleMatch = RolePermissionType.None Then
						Return ApplicationModel.IsDefinedType.DefinedWithConditions
					Else
						Return ApplicationModel.IsDefinedType.Defined
					End If
				Else
					Return ApplicationModel.IsDefinedType.Defined
				End If
			End If
		Next
		Return ApplicationModel.IsDefinedType.Undefined
	End Function

	' PERMISSION TYPE

	Public Function DefinedPermissionType(ByVal processType As ProcessType) As PermissionType
		' Returns the type of the first permission for the process type, or None when there is
		' none.
		For Each element In Permissions
			If element.ProcessType = processType Then
				Return element.PermissionType
			End If
		Next
		Return PermissionType.None
	End Function

	' PERMIT EXCLUSION

	Public Function ExcludesRecords() As Boolean
		' True when any of the four exclusion flags is set.
		If ExcludeExistingRecords OrElse ExcludeNewRecords OrElse ExcludeCurrentUserEditedRecords OrElse ExcludeOtherUserEditedRecords() Then
			Return True
		End If
		Return False
	End Function

	' GET PERMISSION

	Private Function GetPermission(ByVal processType As ProcessType) As Boolean?
		' Asks each permission for the process type in list order, and the first one that gives a
		' definite answer wins.
		Dim value As Boolean?
		For Each element As Permission In Permissions
			If element.ProcessType = processType Then
				value = element.HasPermission()
				If value.HasValue Then
					Return value
				End If
			End If
		Next
		' Nothing when no permission for this process type gives a value.
		Return Nothing
	End Function

End Class
End Namespace
