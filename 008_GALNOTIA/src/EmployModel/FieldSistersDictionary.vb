Namespace EmployModel

    ''' <summary>
    ''' Keeps the open copies of one stored field (same DataField, same record M4ID) in step: a
    ''' start value or validated value set on one is handed to the others, but not to the sender.
    ''' </summary>
    Public Class FieldSistersDictionary

        Private Shared ReadOnly sisters As New Dictionary(Of String, List(Of EmployField))
        Private Shared updating As Boolean

        Private Shared Function GetKey(field As EmployField) As String
            Return field.AccessField.DataField.Guid.ToString() & "|" & field.Row.M4ID.ToString()
        End Function

        Public Shared Sub AddEmployField(field As EmployField)
            Dim key = GetKey(field)
            If Not sisters.ContainsKey(key) Then sisters.Add(key, New List(Of EmployField))
            If Not sisters(key).Contains(field) Then sisters(key).Add(field)
        End Sub

        Public Shared Sub RemoveEmployField(field As EmployField)
            Dim key = GetKey(field)
            If Not sisters.ContainsKey(key) Then Return
            sisters(key).Remove(field)
            If sisters(key).Count = 0 Then sisters.Remove(key)
        End Sub

        ''' <summary>Hands a change to every other open copy; a change made by that handing is not handed on again.</summary>
        Private Shared Sub UpdateSisters(field As EmployField, sender As Object, update As Action(Of EmployField))
            Dim list As List(Of EmployField) = Nothing
            If updating OrElse field Is Nothing OrElse field.Row Is Nothing OrElse Not sisters.TryGetValue(GetKey(field), list) Then Return
            updating = True
            Try
                For Each sister In list.ToList()
                    If sister IsNot field AndAlso sister IsNot sender AndAlso sister.FieldValue IsNot sender Then update(sister)
                Next
            Finally
                updating = False
            End Try
        End Sub

        Public Shared Sub OnStartValueChanged(field As EmployField, sender As Object)
            UpdateSisters(field, sender, Sub(sister) sister.FieldValue.SetStartValue(field.FieldValue.StartValue, sender))
        End Sub

        Public Shared Sub OnValidatedValueChanged(field As EmployField, sender As Object)
            UpdateSisters(field, sender, Sub(sister) sister.FieldValue.SetValue(field.FieldValue.ValidatedValue, sender, False))
        End Sub

    End Class

End Namespace
