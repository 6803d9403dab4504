' Holds descriptive values for one app model entry: title, key, ID, last change date and user,
' version and the IsLife flag, with no logic of its own.
Namespace DataAdapter
  Public Class AppModelInfo

    Public Property Title As String
    Public Property AppModelKey As String
    Public Property ID As Guid
    Public Property LastDate As Date
    Public Property LastUser As String
    Public Property Version As String
    Public Property IsLife As Boolean

  End Class
End Namespace
