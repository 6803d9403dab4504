Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    ''' <summary>
    ''' Used for 'LibraryInfo' in 'M4Tree'. It is a 'Dictionary' of 'EmployKey' and 'LibraryInfoItem'.
    ''' </summary>
    ''' <seealso cref="LibraryInfoItem.EmployKey">See Also LibraryInfoItem.EmployKey</seealso>
    <System.Runtime.Serialization.CollectionDataContract()>
    Public Class LibraryInfo
        Inherits Dictionary(Of String, LibraryInfoItem)

    End Class
End Namespace
