' A copy of the built site in a temporary folder, with its own registry, served by the start script on free loopback ports.
Public Class Site
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Key As String = Root & "/registry/LocalMachine/software/syleza/pikaone/values.xml"
    Private ReadOnly _port As Integer = FreePort()
    Private ReadOnly _cookies As New CookieContainer
    Private ReadOnly _script As Process

    ' haka: the trial value of the product's registry key; Nothing leaves the product not installed.
    Public Sub New(ByVal haka As String)
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(repo, "run.sh"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        Loop
        For Each f As String In Directory.GetFiles(Path.Combine(repo, "src"), "*", SearchOption.AllDirectories)
            If f.Contains("/obj/") Then Continue For
            Dim target As String = Root & f.Substring(repo.Length + 4)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        If haka IsNot Nothing Then
            Directory.CreateDirectory(Path.GetDirectoryName(Key))
            File.WriteAllText(Key, "<values><value name=""Haka"" type=""string"">" & haka & "</value></values>")
        End If
        Dim start As New ProcessStartInfo("bash", Path.Combine(repo, "run.sh")) With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = CStr(_port)
        start.EnvironmentVariables("FASTCGI_PORT") = CStr(FreePort())
        start.EnvironmentVariables("SITE_DIR") = Root
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Root & "/registry"
        _script = Process.Start(start)
        ' nginx answers 502 until the page's host is up; the host then answers 404 for a page that does not exist.
        For i As Integer = 1 To 240
            Try
                If Send("ready.aspx").Status = 404 Then Return
            Catch ex As WebException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("the site did not start")
    End Sub

    ' Days from 1900-01-01 to today and n days, as the page counts its trial.
    Public Shared Function Days(ByVal n As Integer) As String
        Return CStr(DateDiff(DateInterval.Day, #1/1/1900#, Today.AddDays(n)))
    End Function

    Private Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' Sends a request as a browser does (Accept-Language, the session's cookies); form: a posted body; cookie: name=value.
    Public Function Send(ByVal query As String, Optional ByVal lang As String = "en", Optional ByVal form As String = Nothing,
                         Optional ByVal referer As String = Nothing, Optional ByVal cookie As String = Nothing) As (Status As Integer, Headers As WebHeaderCollection, Body As String)
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & _port & "/" & query), HttpWebRequest)
        request.Headers("Accept-Language") = lang
        If cookie IsNot Nothing Then _cookies.SetCookies(request.RequestUri, cookie)
        request.CookieContainer = _cookies
        request.Referer = referer
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using w As New StreamWriter(request.GetRequestStream())
                w.Write(form)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using r As New StreamReader(response.GetResponseStream())
            Return (CInt(response.StatusCode), response.Headers, r.ReadToEnd())
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & _script.Id).WaitForExit()
        _script.WaitForExit(10000)
        Directory.Delete(Root, True)
    End Sub
End Class
