Imports System.Runtime.Serialization

Namespace ApplicationModel
    ''' <summary>
    ''' Represents any library that was resolved during loading process.
    ''' </summary>
    <DataContract()>
    Public Class LibraryInfoItem

        ''' <summary>
        ''' User defined name of item or name of assembly.
        ''' </summary>
        <DataMember()>
        Public Property AssemblyLocater As String

        ''' <summary>
        ''' Shows state of library while running. Use InUseTracer to set state manually. 
        ''' </summary>
        <IgnoreDataMember()>
        Public Property InUse As Boolean

    End Class
End Namespace
