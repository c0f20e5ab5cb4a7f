Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' The requests that the tests hand to the library, as ASP.NET hands them to a page: one
''' application in a site folder of its own, each request with its own context.
''' </summary>
Public Module Site
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "activefile-tests-" & Process.GetCurrentProcess().Id) & "/"
    Private ReadOnly App As New HttpApplication()
    Private mOpened As Boolean

    Private Class Worker
        Inherits SimpleWorkerRequest
        Private ReadOnly mBody As Byte()
        Private ReadOnly mContentType As String

        Public Sub New(query As String, output As TextWriter, body As Byte(), contentType As String)
            MyBase.New("/", Root, "page.aspx", query, output)
            mBody = body
            mContentType = contentType
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            Return If(mBody Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If index = HeaderContentType Then Return mContentType
            If index = HeaderContentLength AndAlso mBody IsNot Nothing Then Return mBody.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return mBody
        End Function
        Public Overrides Function MapPath(virtualPath As String) As String
            Return Path.Combine(Root, virtualPath.TrimStart("/"c))
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>The response text of the current request.</summary>
    Public Output As StringWriter

    ''' <summary>
    ''' Starts a request. The first one meets the trial reminder as a first request does: when it
    ''' shows, the test waits for the minute to pass and refreshes, as the reminder asks.
    ''' </summary>
    Public Function Begin(Optional body As Byte() = Nothing, Optional contentType As String = Nothing) As HttpContext
        If Not mOpened Then
            mOpened = True
            IO.Directory.CreateDirectory(Root)
            AppDomain.CurrentDomain.SetData(".appPath", Root)
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            Do
                Begin()
                Dim probe As New ActiveFile.cFiles()
                HttpContext.Current.Response.Flush()
                If Not Output.ToString().Contains("Trial Edition Reminder") Then Exit Do
                Threading.Thread.Sleep((61 - Now.Second) * 1000)
            Loop
        End If
        Output = New StringWriter()
        Dim context As New HttpContext(New Worker("", Output, body, contentType))
        context.ApplicationInstance = App
        HttpContext.Current = context
        Return context
    End Function

    ''' <summary>A multipart/form-data request with text inputs and files (input, file name, bytes).</summary>
    Public Function BeginPost(fields As (String, String)(), files As (String, String, Byte())()) As HttpContext
        Const boundary As String = "----aftestboundary"
        Dim body As New MemoryStream()
        Dim write = Sub(s As String)
                        Dim b = Encoding.UTF8.GetBytes(s)
                        body.Write(b, 0, b.Length)
                    End Sub
        For Each f In fields
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Item1 & """" & vbCrLf & vbCrLf & f.Item2 & vbCrLf)
        Next
        For Each f In files
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Item1 & """; filename=""" & f.Item2 & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            body.Write(f.Item3, 0, f.Item3.Length)
            write(vbCrLf)
        Next
        write("--" & boundary & "--" & vbCrLf)
        Return Begin(body.ToArray(), "multipart/form-data; boundary=" & boundary)
    End Function

    ''' <summary>The number of the error that the action raises, 0 when none.</summary>
    Public Function ErrorNumber(action As Action) As Integer
        Try
            action()
        Catch ex As Exception
            Return Err.Number
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sets a value of the library's registry key (HKEY_LOCAL_MACHINE\SOFTWARE\Ellebex\ActiveFile) in
    ''' the registry folder of the Windows stand-in; Nothing removes it.
    ''' </summary>
    Public Sub SetRegistryValue(name As String, value As String)
        Dim key = Root & "registry/HKEY_LOCAL_MACHINE/SOFTWARE/Ellebex/ActiveFile"
        Environment.SetEnvironmentVariable("AF_REGISTRY", Root & "registry")
        IO.Directory.CreateDirectory(key)
        If value Is Nothing Then IO.File.Delete(key & "/" & name) Else IO.File.WriteAllText(key & "/" & name, value)
        ActiveFile.Win32.gPathSetting = ActiveFile.Win32.PATH_SETTINGS.PATH_UNKNOWN
    End Sub

    ''' <summary>A new empty folder under the site.</summary>
    Public Function NewFolder(name As String) As String
        Dim sPath = Root & name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        IO.Directory.CreateDirectory(sPath)
        Return sPath
    End Function
End Module
