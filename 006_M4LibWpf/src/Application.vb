''' <summary>
''' Exposes metadata about the running assembly through Info, which builds a fresh AssemblyInfo on
''' every read.
''' </summary>
Friend Class Application
  Inherits Windows.Application
  Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
    <DebuggerHidden()>
    Get
      Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
    End Get
  End Property
End Class
