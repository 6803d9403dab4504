Imports M4.Core
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices

Friend Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info As AssemblyInfo
        Get
            ' A new AssemblyInfo is built on every read, describing this assembly rather than
            ' the entry assembly.
            Return New AssemblyInfo(System.Reflection.[Assembly].GetExecutingAssembly)
        End Get
    End Property

End Class
