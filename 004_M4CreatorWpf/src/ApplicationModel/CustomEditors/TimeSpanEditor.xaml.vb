Option Strict On
Option Explicit On
Option Infer Off

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for TimeSpanEditor.xaml
    ''' </summary>
    Public Partial Class TimeSpanEditor
        Inherits System.Windows.Controls.UserControl

        ''' <summary>
        ''' Holds no editing logic; its XAML binds the parts of the TimeSpanInfo.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.InitializeComponent()
        End Sub

        Private Function GetTimespan() As TimeSpan

        End Function

    End Class

End Namespace
