' Keeps one string value, EncryptedText, mirrored between a PasswordBox and a TextBox, and shows
' exactly one of the two inside MainGrid depending on ShowPassword. Edits in either box flow into
' EncryptedText through the change handlers. The property callback then pushes the value back out
' to both boxes, so the hidden box already holds the current text when the view is switched. Each
' hop compares before assigning, which stops an update from bouncing between the boxes forever.
' Which box is shown is set on Loaded and again on every ShowPassword change.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
    Partial Public Class EncryptedPasswordBox
        Public Shared ReadOnly EncryptedTextProperty As DependencyProperty = DependencyProperty.Register("EncryptedText", GetType(String), GetType(EncryptedPasswordBox), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnEncryptedTextChanged)))

        Public Sub New()
            InitializeComponent()
        End Sub

        <Browsable(False)>
        Public Property EncryptedText As String
            Get
                Return GetValue(EncryptedTextProperty)
            End Get
            Set(ByVal Value As String)
                SetValue(EncryptedTextProperty, Value)
            End Set
        End Property

        Private Shared Sub OnEncryptedTextChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim box As EncryptedPasswordBox = CType(d, EncryptedPasswordBox)
            ' VB string equality treats Nothing and an empty string as equal, so setting
            ' EncryptedText to Nothing while a box is empty changes nothing. Otherwise the
            ' assignment raises that box's change event, whose handler finds the values equal and
            ' stops.
            If Not box.PasswordBox.Password = box.EncryptedText Then
                box.PasswordBox.Password = box.EncryptedText
            End If
            If Not box.TextBox.Text = box.EncryptedText Then
                box.TextBox.Text = box.EncryptedText
            End If
        End Sub

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below follow whatever box the PasswordBox
        ''' setter assigns: replacing it unhooks the old box and hooks the new one.
        ''' </summary>
        WithEvents _PasswordBox As PasswordBox

        <Browsable(True), Category("EncryptedPasswordBox"), TypeConverter(GetType(ExpandableObjectConverter))>
        Public Property PasswordBox As PasswordBox
            Get
                ' Created on first read, and again after Nothing is assigned, so the getter never
                ' returns Nothing.
                If _PasswordBox Is Nothing Then
                    _PasswordBox = New PasswordBox()
                End If
                Return _PasswordBox
            End Get
            Set(ByVal Value As PasswordBox)
                _PasswordBox = Value
            End Set
        End Property

        Private Sub _PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles _PasswordBox.PasswordChanged
            If Not EncryptedText = PasswordBox.Password Then
                EncryptedText = PasswordBox.Password
            End If
        End Sub

        WithEvents _TextBox As TextBox

        <Browsable(True), Category("EncryptedPasswordBox"), TypeConverter(GetType(ExpandableObjectConverter))>
        Public Property TextBox As TextBox
            Get
                If _TextBox Is Nothing Then
                    _TextBox = New TextBox()
                End If
                Return _TextBox
            End Get
            Set(ByVal Value As TextBox)
                _TextBox = Value
            End Set
        End Property

        Private Sub _TextBox_TextChanged(sender As Object, e As RoutedEventArgs) Handles _TextBox.TextChanged
            If Not EncryptedText = TextBox.Text Then
                EncryptedText = TextBox.Text
            End If
        End Sub

        Private Sub EncryptedPasswordBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            SetBoxVisibility()
        End Sub

        Public Shared ReadOnly ShowPasswordProperty As DependencyProperty = DependencyProperty.Register("ShowPassword", GetType(Boolean), GetType(EncryptedPasswordBox), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnShowPasswordChanged)))

        <Browsable(False)>
        Public Property ShowPassword As Boolean
            Get
                Return GetValue(ShowPasswordProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetValue(ShowPasswordProperty, Value)
            End Set
        End Property

        Private Shared Sub OnShowPasswordChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box As EncryptedPasswordBox = CType(d, EncryptedPasswordBox)
            box.SetBoxVisibility()
        End Sub

        Private Sub SetBoxVisibility()
            ' A control can have only one visual parent, so the grid is emptied before the chosen
            ' box is added. This also keeps the calls from Loaded and from the ShowPassword
            ' callback from stacking children.
            MainGrid.Children.Clear()
            If ShowPassword Then
                MainGrid.Children.Add(TextBox)
            Else
                MainGrid.Children.Add(PasswordBox)
            End If
        End Sub

    End Class
End Namespace
