' Builds the role list for the current Windows user from Active Directory. It looks up the user in
' the current domain and walks its group memberships recursively, including groups of groups. It
' keeps only names that start with Prefix, strips the prefix and upper-cases the rest with the
' invariant culture. GroupDictionary is a separately serialized collection whose change events are
' forwarded as property changes of this object.
Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.Serialization
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Exceptions

Namespace GroupReader

    ''' <summary>
    ''' Queries the ActiveDirectory Groups of the current Windows user.
    ''' </summary>
    <DataContract>
    Public Class ActiveDirectoryGroupReader : Inherits DataObject : Implements IGroupReader

        Private _Prefix As String
        ''' <summary>
        ''' Prefix of ActiveDirectory roles. This Property determines which roles are available as GALNOTIA roles.
        ''' </summary>
        ''' <value></value>
        <DataMember,
         Browsable(True),
         Category("ActiveDirectoryGroupsReader"),
         Description("Only active directory roles, that begin with this prefix will be returned by GetGroups function.
This function will also removed the prefix from the groups returned.")>
        Public Property Prefix As String
            Get
                Return _Prefix
            End Get
            Set(value As String)
                _Prefix = value
                RaisePropertyChanged("Prefix")
            End Set
        End Property

        ''' <summary>
        ''' WithEvents lets OnDictionaryCollectionChanged follow whichever instance is assigned,
        ''' including one created lazily by GroupDictionary.
        ''' </summary>
        Private WithEvents _GroupDictionary As GroupDictionaryItems

        <DataMember,
         Browsable(False)>
        Public Property GroupDictionaryData As GroupDictionaryItems
            Get
                ' do not save empty dictionary
                If _GroupDictionary Is Nothing OrElse _GroupDictionary.Items.Count = 0 Then
                    Return Nothing
                Else
                    Return _GroupDictionary
                End If
            End Get
            Set(value As GroupDictionaryItems)
                _GroupDictionary = value
                RaisePropertyChanged("GroupDictionary")
            End Set
        End Property

        ''' <summary>
        ''' Creates an empty dictionary on first read, so callers never get Nothing even though
        ''' GroupDictionaryData may hold Nothing.
        ''' </summary>
        <IgnoreDataMember,
         Browsable(True),
         Category("ActiveDirectoryGroupsReader")>
        Public ReadOnly Property GroupDictionary As GroupDictionaryItems
            Get
                If _GroupDictionary Is Nothing Then _GroupDictionary = New GroupDictionaryItems
                Return _GroupDictionary
            End Get
        End Property

        ''' <summary>
        ''' Re-raises the change with the dictionary as sender, so listeners on this object see
        ''' edits inside the dictionary.
        ''' </summary>
        Private Sub OnDictionaryCollectionChanged(sender As Object, e As PropertyChangedEventArgs) _
                                                  Handles _GroupDictionary.PropertyChanged

            RaisePropertyChanged(sender, "GroupDictionary")

        End Sub

        ''' <summary>
        ''' The userFullName argument is not used; the user is always the one in
        ''' Environment.UserName, looked up in the current domain.
        ''' </summary>
        Public Function GetRoles(userFullName As String) As List(Of String) Implements IGroupReader.GetRoles

            Dim groups As New List(Of String)

            Try
                Dim user As UserPrincipal
                Using context As PrincipalContext = GetContext()
                    user = GetUserPrincipal(context)

                    ' If no principal matches, an empty list is returned instead of an error.
                    If Not user Is Nothing Then
                        AddGroups(user, groups)
                    End If
                End Using

                Return groups
            Catch ex As Exception
                ' Failures of the context or the lookup are wrapped in a StandardException that
                ' keeps the original as inner exception.
                Throw New StandardException("ActiveDirectoryGroupReader.GetGroups:" & vbNewLine & ex.Message, ex)
            End Try

        End Function


        ''' <summary>
        ''' Adds all groups of a ActiveDirectory Principal to our list of group names.
        ''' </summary>
        ''' <param name="principal">Principal (USer or Computer)</param>
        ''' <remarks></remarks>
        Private Sub AddGroups(principal As Principal, groups As List(Of String))

            Try
                Using principalresults As PrincipalSearchResult(Of Principal) = GetPrincipalSearchResult(principal)

                For Each p As Principal In principalresults
                    Using p
                    If IsValidGroup(p.Name) Then
                        ' Example: with Prefix "gal_", the group "GAL_Admin" is added as "ADMIN".
                        ' Len returns 0 for a Nothing Prefix, so names are then kept whole.
                        groups.Add(p.Name.Substring(Len(Prefix)).ToUpper(M4App.InvariantCulture))
                    End If
                    ' Recursing into each group's own groups makes nested membership count. The
                    ' same name can be added more than once when it is reached through several
                    ' paths.
                    AddGroups(p, groups)
                    End Using
                Next
                End Using
            Catch ex As Exception
                'nop
            End Try


        End Sub


        Private Function IsValidGroup(group As String) As Boolean
            ' A Nothing or empty Prefix compares equal to "", so every group is accepted.
            If Prefix = "" Then
                Return True
            Else
                ' The name must be longer than the prefix, so the stripped role is never empty,
                ' and the comparison ignores case. Example: with Prefix "GAL_", "GAL_" alone is
                ' rejected and "gal_x" is accepted.
                If group.Length > Prefix.Length AndAlso
                 group.Substring(0, Prefix.Length).ToUpper(M4App.InvariantCulture) = Prefix.ToUpper(M4App.InvariantCulture) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Private Function GetContext() As PrincipalContext
            Return New PrincipalContext(ContextType.Domain)
        End Function

        Private Function GetUserPrincipal(context As PrincipalContext) As UserPrincipal
            Return UserPrincipal.FindByIdentity(context, Environment.UserName)
        End Function

        Private Shared Function GetPrincipalSearchResult(user As Principal) As PrincipalSearchResult(Of Principal)
            Return user.GetGroups()
        End Function

    End Class

End Namespace
