Option Strict On
Option Explicit On
Option Infer Off

Namespace ApplicationModel
    
    ''' <summary>
    ''' Interaction logic for DBReportControl.xaml
    ''' </summary>
    Partial Public Class DBReportControl

        ''' <summary>
        ''' Holds no logic beyond loading its XAML, which lists the DBReport in its DataContext.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.InitializeComponent()
        End Sub

    End Class

End Namespace
