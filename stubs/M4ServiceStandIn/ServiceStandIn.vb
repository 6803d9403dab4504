' Stand-in for the licence and exception web service that Service/M4Adapter.vb calls, which can't be
' had here. A small HTTP service on loopback: it refuses every licence validation and registration,
' keeps the sessions it is told of and records the exception reports it receives.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class ServiceStandIn

    Private ReadOnly listener As New HttpListener

    ''' <summary>Open sessions: SessionID to AddressKey.</summary>
    Public ReadOnly Property Sessions As New Dictionary(Of String, String)

    ''' <summary>The JSON of every exception report received.</summary>
    Public ReadOnly Property ExceptionReports As New List(Of String)

    ''' <summary>address: the listener prefix, e.g. http://127.0.0.1:5080/</summary>
    Public Sub New(address As String)
        listener.Prefixes.Add(address)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim thread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As HttpListenerException
                Return
            Catch ex As ObjectDisposedException
                Return
            End Try
            Dim body As String
            Using reader As New IO.StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim bytes = Text.Encoding.UTF8.GetBytes(Answer(context.Request.Url.AbsolutePath.ToLowerInvariant(), body))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(path As String, body As String) As String
        Dim request As JObject = If(body = "", New JObject, JObject.Parse(body))
        Select Case path
            Case "/api/validatelicense"
                Return "{""RegistrationStatus"":""NotFound"",""Exception"":false}"
            Case "/api/registerlicense"
                Return "{""NotFound"":true,""Exception"":false}"
            Case "/api/setsession"
                ' A request without an AddressKey closes the session.
                SyncLock Sessions
                    If request.Value(Of String)("AddressKey") = "" Then
                        Sessions.Remove(request.Value(Of String)("SessionID"))
                    Else
                        Sessions(request.Value(Of String)("SessionID")) = request.Value(Of String)("AddressKey")
                    End If
                End SyncLock
                Return "{""Exception"":false}"
            Case "/api/sendexception"
                SyncLock ExceptionReports
                    ExceptionReports.Add(body)
                End SyncLock
                Console.WriteLine("Exception report: " & request.Value(Of String)("Message"))
                Return "{""Exception"":false}"
            Case Else
                Return "{""Exception"":true,""ExceptionMessage"":""Unknown call: " & path & """}"
        End Select
    End Function

End Class

Module Program

    ''' <summary>Runs until stopped; the argument is the listener prefix (default http://127.0.0.1:5080/).</summary>
    Sub Main(args As String())
        Dim address = If(args.Length > 0, args(0), "http://127.0.0.1:5080/")
        Dim service As New ServiceStandIn(address)
        service.Start()
        Console.WriteLine("M4 service stand-in listening on " & address)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
