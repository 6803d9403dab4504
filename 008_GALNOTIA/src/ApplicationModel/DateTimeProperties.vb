' Data contract type reusing DateProperties unchanged, with no members of its own.
Imports GALNOTIA.Types
Imports System.Runtime.Serialization

Namespace ApplicationModel

  <DataContract()> _
  Public Class DateTimeProperties
    Inherits DateProperties

  End Class

End Namespace
