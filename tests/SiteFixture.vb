' Starts the site through start.sh on a free port, in a working folder of its own, and stops it afterwards.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per fixture gives each run its own folder, and Dispose deletes it with start.log
    ''' inside.
    ''' </summary>
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "hr-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly BaseUrl As String
    Public ReadOnly Root As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Server As Process
    Private ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}

    Public Sub New()
        ' Climbs one folder at a time until start.sh appears; TrimEnd makes "/repo/bin/Debug/"
        ' become "/repo/bin/Debug", so GetDirectoryName yields "/repo/bin".
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        ' Port 0 lets the OS choose a free loopback port, and the listener stops at once so the
        ' site can bind that port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & "/HR/"
        Directory.CreateDirectory(WorkDir)
        ' exec replaces bash with start.sh, so Server.Id is the process Dispose signals; output
        ' lands in WorkDir's start.log.
        Dim start As New ProcessStartInfo("bash", "-c ""exec '" & Path.Combine(Root, "start.sh") & "' > start.log 2>&1""") With {.UseShellExecute = False, .WorkingDirectory = WorkDir}
        start.EnvironmentVariables("PORT") = port.ToString()
        Server = Process.Start(start)
        ' Polls LeaveJSON.ashx each second until it returns success; connection failures surface
        ' from .Result as AggregateException and are ignored, and the loop fails with start.log's
        ' text once the server exits or 180 seconds pass.
        Dim deadline As Date = Now.AddSeconds(180)
        Do
            Threading.Thread.Sleep(1000)
            Try
                If Client.GetAsync(BaseUrl & "LeaveJSON.ashx").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
            If Server.HasExited OrElse Now > deadline Then Throw New Exception("The site did not start: " & File.ReadAllText(Path.Combine(WorkDir, "start.log")))
        Loop
    End Sub

    Public Function Send(ByVal request As HttpRequestMessage, ByVal login As Integer) As HttpResponseMessage
        ' A login of zero or less sends no cookie.
        If login > 0 Then request.Headers.Add("Cookie", "LoginID=" & login)
        Return Client.SendAsync(request).Result
    End Function

    ' Posts data=<json> to handler?Action=action, as the portal's pages do, and gives the answer's "d".
    Public Function Post(ByVal handler As String, ByVal action As String, ByVal json As String, Optional ByVal login As Integer = 2) As JObject
        Dim request As New HttpRequestMessage(HttpMethod.Post, BaseUrl & handler & "?Action=" & action) With {
            .Content = New FormUrlEncodedContent({New KeyValuePair(Of String, String)("data", json)})}
        Return CType(JObject.Parse(Send(request, login).Content.ReadAsStringAsync().Result)("d"), JObject)
    End Function

    Public Function GetUrl(ByVal url As String, Optional ByVal login As Integer = 2) As HttpResponseMessage
        ' A relative url resolves under /HR/, so "X.aspx" gives BaseUrl plus X.aspx, while
        ' "/X.aspx" goes to the host root.
        Return Send(New HttpRequestMessage(HttpMethod.Get, New Uri(New Uri(BaseUrl), url)), login)
    End Function

    ' Uploads a file as FileHandler's FileUpload and gives the folder that it answered.
    Public Function Upload(ByVal lookupCat As String, ByVal fileName As String, ByVal content As String) As String
        Dim form As New MultipartFormDataContent From {{New StringContent(lookupCat), "LookupCat"}, {New ByteArrayContent(Text.Encoding.UTF8.GetBytes(content)), "file", fileName}}
        Dim answer As JObject = JObject.Parse(Send(New HttpRequestMessage(HttpMethod.Post, BaseUrl & "FileHandler.ashx?Action=FileUpload") With {.Content = form}, 0).Content.ReadAsStringAsync().Result)
        ' Any RetVal other than -1 fails the calling test here.
        Assert.Equal(-1, CInt(answer("d")("RetVal")))
        Return CStr(answer("d")("RetData"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM, then waits up to 30 seconds before deleting the folder.
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(30000)
        Directory.Delete(WorkDir, True)
    End Sub
End Class

''' <summary>
''' Tests in the "Site" collection share a single SiteFixture, created before them and disposed
''' after all of them.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
