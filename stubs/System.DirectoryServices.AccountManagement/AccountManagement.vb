' Stand-in for System.DirectoryServices.AccountManagement, which Mono lacks. It holds only the calls
' that GroupReader.ActiveDirectoryGroupReader makes and answers them from this machine's own users
' and groups (/etc/passwd and /etc/group); there is no directory service behind it.
Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine
        Domain
        ApplicationDirectory
    End Enum

    ''' <summary>The machine's account store; every context type reads the same local files.</summary>
    Public Class PrincipalContext
        Implements IDisposable

        Public Sub New(contextType As ContextType)
            Me.ContextType = contextType
        End Sub

        Public ReadOnly Property ContextType As ContextType

        ''' <summary>Each group of /etc/group: its name, its ID and its listed members.</summary>
        Friend Function ReadGroups() As List(Of String())
            Return ReadLines("/etc/group")
        End Function

        ''' <summary>The /etc/passwd entry of a user, or Nothing.</summary>
        Friend Function ReadUser(name As String) As String()
            Return ReadLines("/etc/passwd").FirstOrDefault(Function(entry) entry(0) = name)
        End Function

        Private Shared Function ReadLines(path As String) As List(Of String())
            If Not IO.File.Exists(path) Then Return New List(Of String())
            Return IO.File.ReadAllLines(path).Where(Function(line) line <> "" AndAlso Not line.StartsWith("#")).
                Select(Function(line) line.Split(":"c)).Where(Function(entry) entry.Length >= 4).ToList()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public MustInherit Class Principal
        Implements IDisposable

        Friend Sub New(context As PrincipalContext, name As String)
            Me.Context = context
            Me.Name = name
        End Sub

        Public ReadOnly Property Context As PrincipalContext

        Public ReadOnly Property Name As String

        ''' <summary>The groups this principal is a direct member of.</summary>
        Public Function GetGroups() As PrincipalSearchResult(Of Principal)
            Return New PrincipalSearchResult(Of Principal)(Context.ReadGroups().
                Where(Function(group) IsMemberOf(group)).
                Select(Function(group) CType(New GroupPrincipal(Context, group(0)), Principal)))
        End Function

        Friend MustOverride Function IsMemberOf(group As String()) As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class UserPrincipal
        Inherits Principal

        Private ReadOnly primaryGroupID As String

        Private Sub New(context As PrincipalContext, entry As String())
            MyBase.New(context, entry(0))
            primaryGroupID = entry(3)
        End Sub

        ''' <summary>The local user of that name, or Nothing.</summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As UserPrincipal
            Dim entry = context.ReadUser(identityValue)
            If entry Is Nothing Then Return Nothing
            Return New UserPrincipal(context, entry)
        End Function

        Friend Overrides Function IsMemberOf(group As String()) As Boolean
            Return group(2) = primaryGroupID OrElse group(3).Split(","c).Contains(Name)
        End Function

    End Class

    ''' <summary>Local groups hold users only, so a group is a member of no group.</summary>
    Public Class GroupPrincipal
        Inherits Principal

        Friend Sub New(context As PrincipalContext, name As String)
            MyBase.New(context, name)
        End Sub

        Friend Overrides Function IsMemberOf(group As String()) As Boolean
            Return False
        End Function

    End Class

    Public Class PrincipalSearchResult(Of T)
        Implements IEnumerable(Of T), IDisposable

        Private ReadOnly items As List(Of T)

        Friend Sub New(items As IEnumerable(Of T))
            Me.items = items.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
