' STAND-IN for the host of the portal's assignments service: Mono's System.Web runs the ASMX
' service IncaricoWS.asmx (IncaricoWS.vb) behind an HttpListener bound to 127.0.0.1, since xsp4
' does not start on this Mono. Start: mono stubs/Portale/bin/Portale.exe PORT DATA USER PASSWORD
' It serves http://127.0.0.1:PORT/IncaricoWS.asmx and answers HTTP 401 (Basic) to other credentials.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

Module Portale

    Sub Main(ByVal args() As String)
        Dim strAuth As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(args(2) & ":" & args(3)))
        ' The application is this folder, stubs/Portale with IncaricoWS.asmx, and Portale.exe in its bin.
        Dim strApp As String = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetFullPath(GetType(AspHost).Assembly.Location)))
        Dim host As AspHost = CType(ApplicationHost.CreateApplicationHost(GetType(AspHost), "/", strApp), AspHost)
        host.Configure(Path.GetFullPath(args(1)))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Portale in ascolto su http://127.0.0.1:" & args(0) & "/IncaricoWS.asmx")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                If ctx.Request.Headers("Authorization") <> strAuth Then
                    ctx.Response.StatusCode = 401
                    ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""Portale""")
                Else
                    Dim body As New MemoryStream()
                    ctx.Request.InputStream.CopyTo(body)
                    Dim names() As String = ctx.Request.Headers.AllKeys
                    Dim values(names.Length - 1) As String
                    For i As Integer = 0 To names.Length - 1
                        values(i) = ctx.Request.Headers(names(i))
                    Next
                    Dim intStatus As Integer
                    Dim strType As String = Nothing
                    Dim risposta() As Byte = host.Process(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath.TrimStart("/"c), ctx.Request.Url.Query.TrimStart("?"c), names, values, body.ToArray(), intStatus, strType)
                    ctx.Response.StatusCode = intStatus
                    If strType IsNot Nothing Then ctx.Response.ContentType = strType
                    ctx.Response.OutputStream.Write(risposta, 0, risposta.Length)
                End If
            Catch ex As Exception
                Console.WriteLine(ex)
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.Close()
        Loop
    End Sub

End Module

''' <summary>
''' Lives in the ASP.NET application domain and hands each request to HttpRuntime.
''' </summary>
Public Class AspHost
    Inherits MarshalByRefObject

    Public Sub Configure(ByVal strData As String)
        AppDomain.CurrentDomain.SetData("PortaleData", strData)
    End Sub

    Public Function Process(ByVal strVerb As String, ByVal strPage As String, ByVal strQuery As String, ByVal names() As String, ByVal values() As String, ByVal body() As Byte, ByRef intStatus As Integer, ByRef strType As String) As Byte()
        Dim wr As New Richiesta(strVerb, strPage, strQuery, names, values, body)
        HttpRuntime.ProcessRequest(wr)
        wr.Fine.WaitOne()
        intStatus = wr.Status
        strType = wr.ContentType
        Return wr.Uscita.ToArray()
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' One request already read whole by the listener; the response is kept in memory.
''' </summary>
Public Class Richiesta
    Inherits SimpleWorkerRequest

    Private ReadOnly strVerb As String
    Private ReadOnly headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly body() As Byte
    Public ReadOnly Fine As New ManualResetEvent(False)
    Public ReadOnly Uscita As New MemoryStream()
    Public Status As Integer = 200
    Public ContentType As String

    Public Sub New(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal names() As String, ByVal values() As String, ByVal body() As Byte)
        MyBase.New(page, query, TextWriter.Null)
        strVerb = verb
        For i As Integer = 0 To names.Length - 1
            headers(names(i)) = values(i)
        Next
        Me.body = body
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest always reports GET; returning the listener's verb lets the service
    ''' receive the SOAP POST.
    ''' </summary>
    Public Overrides Function GetHttpVerbName() As String
        Return strVerb
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Dim value As String = Nothing
        headers.TryGetValue(name, value)
        Return value
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim list As New List(Of String())
        For Each h As KeyValuePair(Of String, String) In headers
            If GetKnownRequestHeaderIndex(h.Key) < 0 Then list.Add(New String() {h.Key, h.Value})
        Next
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' The base worker request preloads no body; here the whole body the listener already read is
    ''' handed over at once.
    ''' </summary>
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return body.Length
    End Function

    ''' <summary>
    ''' SimpleWorkerRequest discards the status and the response headers; they are kept here so that
    ''' Process can hand them back to the listener.
    ''' </summary>
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        If index = HeaderContentType Then ContentType = value
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        If String.Compare(name, "Content-Type", True) = 0 Then ContentType = value
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest writes the body to its TextWriter; here the bytes are kept unchanged in
    ''' Uscita, so the base gets TextWriter.Null.
    ''' </summary>
    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Uscita.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Fine.Set()
    End Sub
End Class
