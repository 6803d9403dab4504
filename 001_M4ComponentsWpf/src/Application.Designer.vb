Option Strict On
Option Explicit On

Imports System

Friend Class Application
    Inherits Global.System.Windows.Application

    <Global.System.Diagnostics.DebuggerHiddenAttribute()>  _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
