Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

' Does the web server's part: a web app folder (web.config, bin/) with the ASP.NET runtime started
' over it by ApplicationHost, and requests handed to HttpRuntime as a worker request.
Public Class WebHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Lazy builds the app folder and its application domain only once, on the first Host access,
    ''' even when threads race for it.
    ''' </summary>
    Private Shared ReadOnly Lazy As New Lazy(Of WebHost)(AddressOf Create)
    Public Shared AppDir As String

    Public Shared ReadOnly Property Host As WebHost
        Get
            Return Lazy.Value
        End Get
    End Property

    Private Shared Function Create() As WebHost
        AppDir = Path.Combine(Path.GetTempPath(), "tf_web_" & Guid.NewGuid().ToString("N"))
        ' The runtime loads assemblies from the app folder's bin, so both built assemblies are
        ' copied there from the test output folder.
        Dim Bin As String = Path.Combine(AppDir, "bin"), Here As String = Path.GetDirectoryName(New Uri(GetType(WebHost).Assembly.CodeBase).LocalPath)
        Directory.CreateDirectory(Bin)
        For Each Dll As String In {"ToolsFun.dll", "ToolsFun.Tests.dll"}
            File.Copy(Path.Combine(Here, Dll), Path.Combine(Bin, Dll))
        Next
        ' The web app reads the database through the in-process SQL server's connection string,
        ' and job.aspx is mapped straight to JobPage.
        File.WriteAllText(Path.Combine(AppDir, "web.config"),
            "<configuration><appSettings>" &
            "<add key=""SqlDBConnStr"" value=""" & SqlServerHost.ConnStr & """/><add key=""SQLLogFile"" value=""sql.log""/>" &
            "</appSettings><system.web><pages enableEventValidation=""false""/><httpHandlers>" &
            "<add verb=""*"" path=""job.aspx"" type=""ToolsFun.Tests.JobPage, ToolsFun.Tests""/>" &
            "</httpHandlers></system.web></configuration>")
        ' CreateApplicationHost starts a new application domain over AppDir and returns a proxy to
        ' a WebHost made there. That is why the class derives from MarshalByRefObject and why Run
        ' executes inside that domain.
        Return CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", AppDir), WebHost)
    End Function

    ''' <summary>Runs JobPage's method Job in one request (a POST when Form is given) and returns the response.</summary>
    Public Function Run(Job As String, Optional Form As String = Nothing) As String
        Dim Writer As New StringWriter
        Dim Request As New PostRequest("job.aspx", "job=" & Job, Writer, Form)
        ' ProcessRequest can return before the response is finished, so Run waits for EndOfRequest
        ' for up to 20 seconds. On timeout it returns whatever was written.
        HttpRuntime.ProcessRequest(Request)
        Request.Ended.WaitOne(20000)
        Return Writer.ToString()
    End Function

    Private Class PostRequest
        Inherits SimpleWorkerRequest
        ''' <summary>
        ''' Stays Nothing for a GET, and the overrides below check it to choose between GET and
        ''' POST.
        ''' </summary>
        Private ReadOnly Body As Byte()
        Public ReadOnly Ended As New ManualResetEvent(False)

        Public Sub New(Page As String, Query As String, Writer As TextWriter, Form As String)
            MyBase.New(Page, Query, Writer)
            If Form IsNot Nothing Then Body = Encoding.UTF8.GetBytes(Form)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(Body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(Index As Integer) As String
            ' These two headers let the runtime parse the body as form fields.
            If Body IsNot Nothing AndAlso Index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If Body IsNot Nothing AndAlso Index = HeaderContentLength Then Return Body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(Index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function

        ''' <summary>
        ''' The whole body is already in Body, so the runtime never asks to read more.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Ended.Set()
        End Sub
    End Class
End Class
