' An observable, data-contract-serializable list of Permission objects with no members of its own.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
	<CollectionDataContract()>
	Public Class Permissions
		Inherits ObservableCollection(Of Permission)

	End Class
End Namespace
