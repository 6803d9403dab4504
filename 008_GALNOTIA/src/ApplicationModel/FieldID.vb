Imports System.Runtime.Serialization

#Region " FieldID "

Namespace ApplicationModel
''' <summary>
''' FieldID holds the unique ID of a field by its full field name.
''' </summary>
<DataContract()> _
Public Class FieldID

    ''' <summary>
    ''' Lookups in FieldIDs compare this whole TableName.FieldName string.
    ''' </summary>
    <DataMember()> 
    <System.ComponentModel.Browsable(True)> 
    <System.ComponentModel.CategoryAttribute("FieldID")> 
    <System.ComponentModel.Description("Full field name. Format: TableName.FieldName.")> 
    Public Property FieldName As String


    ''' <summary>
    ''' Returns the unique ID of the field.
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember()> 
    <System.ComponentModel.Browsable(True)> 
    <System.ComponentModel.CategoryAttribute("FieldID")> 
    <System.ComponentModel.Description("Unique field ID.")> 
    Public Property ID As Integer

End Class
End Namespace
#End Region ' FieldID


#Region " FieldIDs "

Namespace ApplicationModel
''' <summary>
''' FieldIDs holds a collection of field IDs.
''' </summary>
<CollectionDataContract()> _
Public Class FieldIDs
    Inherits List(Of FieldID)


    ''' <summary>
    ''' Returns the ID of a particular field by its field name.
    ''' </summary>
    ''' <param name="fieldName">Specifies the full name of the field, TableName.FieldName.</param>
    ''' <returns>ID of the field name, or nothing if the fieldName is not present in the collection.</returns>
    ''' <remarks></remarks>
    Public Function GetFieldID(ByVal fieldName As String) As Integer?
        ' test field name
        For Each currentField As FieldID In Me
            ' The first match wins, so later entries with the same name are never returned. A
            ' missing name gives an Integer? without a value, not 0.
            If currentField.FieldName = fieldName Then Return currentField.ID
        Next

        ' field name not found
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a particular field by its field name.
    ''' </summary>
    ''' <param name="fieldName">Specifies the full name of the field, TableName.FieldName.</param>
    ''' <returns>The field, or nothing if the fieldName is not present in the collection.</returns>
    ''' <remarks></remarks>
    Public Function GetField(ByVal fieldName As String) As FieldID
        ' test field name
        For Each currentField As FieldID In Me
            ' Only the first entry with this name is returned.
            If currentField.FieldName = fieldName Then Return currentField
        Next

        ' field name not found
        Return Nothing
    End Function


    ''' <summary>
    ''' Removes a particular field by its full field name, TableName.FieldName
    ''' </summary>
    ''' <param name="fieldName">Specifies the full name of the field, TableName.FieldName.</param>
    ''' <returns>True if the field has been found and removed, False if not.</returns>
    ''' <remarks></remarks>
    Public Function RemoveFieldID(ByVal fieldName As String) As Boolean
        ' Only the first entry with this name is removed; any duplicates stay in the list.
        Dim removedFieldID As FieldID = Me.GetField(fieldName)
        If removedFieldID Is Nothing Then
            Return False
        Else
            Me.Remove(removedFieldID)
            Return True
        End If
    End Function
End Class
End Namespace

#End Region ' FieldIDs
