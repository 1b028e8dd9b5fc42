' Stand-in for the licence activation server that JalteVex's TLLInterface posts to (the init
' chunk's APIURL); the real one can't be had here. It listens on http://127.0.0.1:PORT/ (default
' 8095) and answers every request with a refusal, never with a licence: activate-hwid,
' activate-serial, activate-trial, deactivate-license, revocation-check and startup-tracking each
' get their refusal text; any other request gets "Unknown request.".
' Start: mono stubs/ActivationServer/bin/Debug/net48/ActivationServer.exe [port]
Imports System.IO
Imports System.Net
Imports System.Threading

Public Class StandIn

    Public Shared ReadOnly Refusals As New Dictionary(Of String, String) From {
        {"activate-hwid", "No license is issued for this hardware ID."},
        {"activate-serial", "The serial number is not valid."},
        {"activate-trial", "No trial is available for this product."},
        {"deactivate-license", "No license is active for this hardware ID."},
        {"revocation-check", "No customer record was found."},
        {"startup-tracking", "Not recorded."}}

    ''' <summary>
    ''' Raised for each request with its form data and the refusal sent back.
    ''' </summary>
    Public Event Refused(Request As String, Answer As String)

    Private ReadOnly listener As New HttpListener

    Public Sub New(Port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
        th.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim request As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
            Dim qt As String = request.Split("&"c).Where(Function(p) p.StartsWith("qt=")).Select(Function(p) p.Substring(3)).FirstOrDefault()
            Dim answer As String = "Unknown request."
            If qt IsNot Nothing AndAlso Refusals.ContainsKey(qt) Then answer = Refusals(qt)
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(answer)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            RaiseEvent Refused(request, answer)
        Loop
    End Sub

    Public Shared Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8095)
        Dim server As New StandIn(port)
        AddHandler server.Refused, Sub(request, answer) Console.WriteLine(request & " -> " & answer)
        server.Start()
        Console.WriteLine("Activation server stand-in on http://127.0.0.1:" & port & "/, refusing every request.")
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Class
