''' <summary>
''' Exercises the file handler and the JSON handlers through a shared site fixture. A file is
''' uploaded into a per-upload folder, fetched back by query string, deleted by a JSON post, and
''' then checked on disk under the fixture's working directory. Requests whose folder or file name
''' climbs out with '..' must return nothing or be refused, and the file must stay in place. Joining
''' the xUnit "Site" collection makes this class share one SiteFixture with the other test classes
''' and keeps it from running in parallel with them.
''' </summary>
<Collection("Site")>
Public Class FileHandlerTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub UploadedFileIsDownloadedThenDeleted()
        Dim folder As String = Site.Upload("LeaveSettings", "form.pdf", "pdf body")
        ' The folder name returned by Upload is what locates the file; the category picks the base
        ' directory, here App_Data/Leave/Temp.
        Dim download As HttpResponseMessage = Site.GetUrl("FileHandler.ashx?Action=DownloadFileQS&cat=LeaveSettings&fld=" & folder & "&fn=form.pdf")
        Assert.Equal("application/pdf", download.Content.Headers.ContentType.MediaType)
        Assert.Equal("pdf body", download.Content.ReadAsStringAsync().Result)

        Dim delete As String = "{""FileName"":""form.pdf"",""LookupCat"":""LeaveSettings"",""Folder"":""" & folder & """}"
        Assert.Equal(-1, CInt(Site.Post("FileHandler.ashx", "DeleteFile", delete)("RetVal")))
        Assert.False(File.Exists(Path.Combine(Site.WorkDir, "App_Data/Leave/Temp", folder, "form.pdf")))
        ' Deleting the same file a second time must fail with a message rather than return -1.
        Assert.Equal("File does not exists.", CStr(Site.Post("FileHandler.ashx", "DeleteFile", delete)("RetMsg")))
    End Sub

    <Fact>
    Public Sub UnsafeNamesAreRefused()
        Dim folder As String = Site.Upload("LeaveSettings", "keep.txt", "keep")
        ' A '..' folder with the real folder name as the file name must yield an empty body.
        Assert.Equal("", Site.GetUrl("FileHandler.ashx?Action=DownloadFileQS&cat=LeaveSettings&fld=..&fn=" & folder).Content.ReadAsStringAsync().Result)
        Dim delete As String = "{""FileName"":""../" & folder & "/keep.txt"",""LookupCat"":""LeaveSettings"",""Folder"":""" & folder & """}"
        Assert.Equal(10005, CInt(Site.Post("FileHandler.ashx", "DeleteFile", delete)("RetVal")))
        Assert.True(File.Exists(Path.Combine(Site.WorkDir, "App_Data/Leave/Temp", folder, "keep.txt")))
    End Sub

    <Fact>
    Public Sub JsonHandlersAnswerNoAccessWithoutSignIn()
        For Each handler As String In {"LeaveJSON.ashx", "HRJSON.ashx", "PVJSON.ashx", "ClaimJSON.ashx"}
            ' The fourth argument 0 selects the login, and each of the four handlers must answer
            ' 10001 to it.
            Dim answer As JObject = Site.Post(handler, "GetLeaveCategory", "{}", 0)
            Assert.Equal(10001, CInt(answer("RetVal")))
        Next
    End Sub
End Class
