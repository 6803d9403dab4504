' Captures a data model item's guid with its main and history status records in one serializable
' pair, copied at construction. A null item is rejected with ArgumentNullException before any
' property is read.
Imports System.Runtime.Serialization

#Region " DBStatusPair "

Namespace ApplicationModel
<DataContract()> _
Public Class DBStatusPair
    Public Sub New(ByVal dataModelItem As DataModelItem)
        If dataModelItem Is Nothing Then Throw New ArgumentNullException("dataModelItem")

        Me.Guid = dataModelItem.Guid
        Me.DBStatusMain = dataModelItem.StatusMain
        Me.DBStatusHistory = dataModelItem.StatusHistory
    End Sub

    <DataMember()> _
    Public Property DBStatusMain As DBStatusData

    <DataMember()> _
    Public Property DBStatusHistory As DBStatusData

    <DataMember()> _
    Public Property Guid As Guid
End Class
End Namespace
#End Region ' DBStatusPair
