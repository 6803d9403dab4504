' Represents one news entry with its display window, text and publishing flags, and tracks whether
' it needs saving. Each setter stores its value and raises PropertyChanged. The class handles its
' own event so that, once IsLoaded is True, any change other than to IsChanged marks the item
' dirty. Save writes a dirty item through NewsDataAdapter and then clears both the dirty and new
' flags. Properties filled before IsLoaded is set therefore leave the item unchanged.
Imports GALNOTIA.exceptions
Imports GALNOTIA.DataAdapter
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Dataprovider
Imports GALNOTIA.M4Reporting
Imports GALNOTIA.Tools

Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json

Imports System.ComponentModel

Namespace News
    Public Class NewsItem
        Implements INotifyPropertyChanged
        Private Const MAX_MESSAGE_LENGTH As Integer = 255


        ''' <summary>
        ''' Generated here only for new items. For an existing item it is not assigned by this
        ''' class.
        ''' </summary>
        Public M4ID As Guid

        Private _M4Date As Date
        Private _M4User As String

        Private _Title As String
        Private _ShowFrom As Date?
        Private _ShowTo As Date?

        Private _Message As String

        Private _ShowMarquee As Boolean
        Private _Publish As Boolean

        Private _NewsGroupID As Guid?
        Private _MessageDate As Nullable(Of Date)

        ''' <summary>
        ''' While False, setters still raise notifications, but nothing marks the item changed or
        ''' restamps MessageDate.
        ''' </summary>
        Public IsLoaded As Boolean
        Private _IsChanged As Boolean
        Private _IsNew As Boolean
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' The fields are written directly, so these defaults raise no events and do not mark the
        ''' item changed. The item shows from today until tomorrow, is published, and is dated now.
        ''' </summary>
        Public Sub New(isNew As Boolean)
            _ShowFrom = Now.Date
            _ShowTo = Now.Date.AddDays(1)
            _Publish = True
            _MessageDate = Now
            _IsNew = isNew
            If isNew Then M4ID = Guid.NewGuid

        End Sub
        Public Property M4Date As Date
            Set(value As Date)
                _M4Date = value
                RaisePropertyChanged("M4Date")
            End Set
            Get
                Return _M4Date
            End Get
        End Property
        Public Property M4User As String
            Set(value As String)
                _M4User = value
                RaisePropertyChanged("M4User")
            End Set
            Get
                Return _M4User
            End Get
        End Property

        Public Property Title As String
            Set(value As String)
                _Title = value
                RaisePropertyChanged("Title")
                RaisePropertyChanged("Header")
            End Set
            Get
                Return _Title
            End Get
        End Property
        Public Property ShowFrom As Nullable(Of Date)
            Set(value As Nullable(Of Date))
                ' Each setter checks the new value against the other stored bound before storing
                ' it, so a rejected value leaves the field unchanged.
                CheckDates(value, Me.ShowTo)
                _ShowFrom = value
                RaisePropertyChanged("ShowFrom")
            End Set
            Get
                Return _ShowFrom
            End Get
        End Property
        Public Property ShowTo As Nullable(Of Date)
            Set(value As Nullable(Of Date))
                CheckDates(Me.ShowFrom, value)
                _ShowTo = value
                RaisePropertyChanged("ShowTo")
            End Set
            Get
                Return _ShowTo
            End Get
        End Property
        Private Shared Sub CheckDates(showFrom As Nullable(Of Date), showTo As Nullable(Of Date))
            ' The check runs only when both bounds are present, and equal values pass. For
            ' example, with ShowTo on day 5, setting ShowFrom to day 6 throws, while day 5 is
            ' accepted.
            If showFrom.HasValue AndAlso showTo.HasValue AndAlso showFrom.Value > showTo.Value Then
                Throw New Exceptions.StandardException("""Show From"" must not be after ""Show To"".")
            End If

        End Sub
        Public Property Message As String
            Set(value As String)
                ' A 256-character message throws, with resource text whose [MaxLength] and
                ' [ActualLength] entries are given 255 and 256. A 255-character message passes.
                If value.Length > MAX_MESSAGE_LENGTH Then
                    Dim msgVariables = New Dictionary(Of String, String)
                    msgVariables.Add("[MaxLength]", MAX_MESSAGE_LENGTH.ToString(M4App.CurrentCulture))
                    msgVariables.Add("[ActualLength]", value.Length.ToString(M4App.CurrentCulture))
                    Throw New Exception(Resources.GetString("ExprMaxLengthExceeded", msgVariables))
                End If

                _Message = value
                RaisePropertyChanged("Message")
                ' Header is derived from Title and Message, so both setters announce it as well.
                RaisePropertyChanged("Header")
            End Set
            Get
                Return _Message
            End Get
        End Property
        Public ReadOnly Property Header As String
            Get
                ' Comparing a string with "" treats Nothing as empty in Visual Basic, so an unset
                ' Title falls through to the Message branches.
                If Me.Title <> "" Then
                    Return Me.Title
                ElseIf Me.Message = "" Then
                    Return "Unnamed"
                Else
                    ' Line breaks become spaces before the text is cut to 15 characters. For
                    ' example, a 20-character message yields its first 15 characters plus "...",
                    ' 18 in all, while 15 characters or fewer are returned whole.
                    Dim headingMsg As String = Me.Message.Replace(vbCrLf, " ")
                    If headingMsg.Length > 15 Then
                        headingMsg = headingMsg.Substring(0, 15) + "..."
                    End If
                    Return headingMsg
                End If
            End Get
        End Property
        Public Property ShowMarquee As Boolean
            Set(value As Boolean)
                _ShowMarquee = value
                RaisePropertyChanged("ShowMarquee")
            End Set
            Get
                Return _ShowMarquee
            End Get
        End Property
        Public Property Publish As Boolean
            Set(value As Boolean)
                _Publish = value
                RaisePropertyChanged("Publish")
            End Set
            Get
                Return _Publish
            End Get
        End Property
        Public Property NewsGroupID As Nullable(Of Guid)
            Set(value As Nullable(Of Guid))
                _NewsGroupID = value
                RaisePropertyChanged("NewsGroupID")
            End Set
            Get
                Return _NewsGroupID
            End Get
        End Property

        Public Property MessageDate As Nullable(Of Date)
            Set(value As Nullable(Of Date))
                _MessageDate = value
                RaisePropertyChanged("MessageDate")
            End Set
            Get
                Return _MessageDate
            End Get
        End Property
        Public Property IsChanged As Boolean
            Set(value As Boolean)
                ' Notifies only on a real change, which also stops OnPropertyChanged from firing
                ' again for a value that did not change.
                If _IsChanged <> value Then
                    _IsChanged = value
                    RaisePropertyChanged("IsChanged")
                End If
            End Set
            Get
                Return _IsChanged
            End Get
        End Property
        Public ReadOnly Property IsNew As Boolean
            Get
                Return _IsNew
            End Get
        End Property


        Private Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
            If Me.IsLoaded Then
                ' Skipping IsChanged stops the flag's own notification from marking the item
                ' again. Without this check, Save resetting the flag to False would immediately be
                ' undone.
                If e.PropertyName <> "IsChanged" Then Me.IsChanged = True
                If e.PropertyName = "Message" Then
                    ' Restamping MessageDate raises its own event, which reenters this handler.
                    ' The item is already marked changed by then, so nothing further happens.
                    Me.MessageDate = Now
                End If

            End If
        End Sub
        ''' <summary>
        ''' Does nothing for an unchanged item. If WriteNewsItem throws, IsNew and IsChanged keep
        ''' their values, so the save can be tried again. _IsNew is written directly because IsNew
        ''' has no setter.
        ''' </summary>
        Public Sub Save()
            If Me.IsChanged Then
                NewsDataAdapter.WriteNewsItem(Me)
                Me._IsNew = False
                Me.IsChanged = False
            End If
        End Sub
    End Class


End Namespace
