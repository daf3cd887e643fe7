''' <summary>
''' Drives the payment voucher, lookup, workflow, image and claim handlers end to end through the
''' shared site fixture. Each test checks both the JSON answers and the files written under the
''' fixture's working directory. An upload returns a folder name that later requests pass as an
''' attachment, so tests upload first and reference that folder afterwards. Some tests change shared
''' state, such as the claims temp directory lookup and the App_Data/Files/102 tree, and other
''' classes in the same collection see those changes.
''' </summary>
<Collection("Site")>
Public Class HandlerTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' An empty pvid inserts a new voucher and an existing one updates it; an unknown one is
    ''' answered 10003. Event, type and project values are fixed.
    ''' </summary>
    Private Function Voucher(ByVal pvid As String, ByVal payTo As String, Optional ByVal attachment As String = "") As JObject
        Return Site.Post("PVJSON.ashx", "InsUpdPaymentVoucherInfo", "{""PVID"":""" & pvid & """,""EventGID"":""E1"",""PVType"":""Cash"",""PayTo"":""" & payTo & """,""ProjectID"":""P1"",""MainRemarks"":"""",""MasterPVID"":"""",""Approve1"":"""",""Approve2"":"""",""PVItems"":""[]"",""Attachment"":""" & attachment & """}")
    End Function

    <Fact>
    Public Sub VoucherWithAttachmentIsListedDownloadedAndUpdated()
        Dim saved As JObject = Voucher("", "Vendor", Site.Upload("PaymentVoucherSettings", "invoice.xlsx", "sheet"))
        Assert.Equal(-1, CInt(saved("RetVal")))
        Dim pvid As Integer = CInt(saved("RetData")("Tbl")(0)("PVID"))
        ' Single() fails the test unless exactly one file is listed for the new voucher.
        Dim file As JToken = Site.Post("PVJSON.ashx", "GetFileListByPVID", "{""LookupCat"":""PaymentVoucherSettings"",""PVID"":" & pvid & "}")("RetData")("Tbl").Single()
        Assert.Equal("invoice.xlsx", CStr(file("Filename")))
        ' Every '../' in the listed URL is removed and a single one is prepended, so the request
        ' climbs exactly one level from the fixture's base address however many the URL held.
        Dim download As HttpResponseMessage = Site.GetUrl("../" & CStr(file("URL")).Replace("../", ""))
        Assert.Equal("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", download.Content.Headers.ContentType.MediaType)
        Assert.Equal("sheet", download.Content.ReadAsStringAsync().Result)

        ' Updating with the same PVID and a new upload of the same file name must return that
        ' PVID. The URL read before the update must then serve the new content, so the attachment
        ' is replaced in place.
        Assert.Equal(pvid, CInt(Voucher(CStr(pvid), "Other vendor", Site.Upload("PaymentVoucherSettings", "invoice.xlsx", "sheet 2"))("RetData")("Tbl")(0)("PVID")))
        Assert.Equal("sheet 2", Site.GetUrl("../" & CStr(file("URL")).Replace("../", "")).Content.ReadAsStringAsync().Result)
        Assert.Equal(10003, CInt(Voucher("99999", "Nobody")("RetVal")))
    End Sub

    <Fact>
    Public Sub ChangedTempFileDirIsWhereTheNextUploadLands()
        ' Points the claims TempFileDir lookup at a directory relative to the working directory;
        ' the change stays in the shared fixture for every later claims upload.
        Dim lookup As String = "{""LookupDetails"":[{""LookupCat"":""ClaimsSettings"",""LookupKey"":""TempFileDir"",""Description"":""App_Data/Claims/Incoming""}]}"
        Assert.Equal(-1, CInt(Site.Post("HRJSON.ashx", "UpdateLookup", lookup, 1)("RetVal")))
        Dim folder As String = Site.Upload("ClaimsSettings", "r.txt", "r")
        ' The upload must land inside its returned folder under the newly configured directory.
        Assert.True(File.Exists(Path.Combine(Site.WorkDir, "App_Data/Claims/Incoming", folder, "r.txt")))
    End Sub

    <Fact>
    Public Sub WorkflowIsAddedOnceUnderItsID()
        Dim workflow As String = "{""WorkflowID"":""WF-T"",""ActiveOn"":""2030-01-01"",""Category"":[""Leave""],""Description"":""Two steps"",""Action"":""add"",""Steps"":[{""StepDescription"":""Manager"",""StepOwnerInfo"":"""",""StepInfo1"":"""",""StepInfo2"":"""",""StepInfo3"":""""},{""stepdescription"":""HR"",""stepownerinfo"":"""",""stepinfo1"":"""",""stepinfo2"":"""",""stepinfo3"":""""}]}"
        Assert.Equal("Workflow updated successfully.", CStr(Site.Post("HRJSON.ashx", "InsUpdWorkflowDetails", workflow, 1)("RetMsg")))
        ' Posting the identical workflow again must give 10000 instead of the success message, so
        ' a WorkflowID can be added only once.
        Assert.Equal(10000, CInt(Site.Post("HRJSON.ashx", "InsUpdWorkflowDetails", workflow, 1)("RetVal")))
    End Sub

    <Fact>
    Public Sub PersonsImageIsServedElseNoImg()
        ' Images requested without C are read from the Temp folder under App_Data/Files/102 for
        ' the default login.
        Dim temp As String = Path.Combine(Site.WorkDir, "App_Data/Files/102/Temp")
        Directory.CreateDirectory(temp)
        File.WriteAllText(Path.Combine(temp, "me.gif"), "GIF89a")
        Dim image As HttpResponseMessage = Site.GetUrl("HRImage.ashx?F=me.gif")
        Assert.Equal("image/gif", image.Content.Headers.ContentType.MediaType)
        Assert.Equal("GIF89a", image.Content.ReadAsStringAsync().Result)

        ' Any file that cannot be served is answered with site/img/noimg.png, compared byte for
        ' byte.
        Dim noimg As Byte() = File.ReadAllBytes(Path.Combine(Site.Root, "site/img/noimg.png"))
        Assert.Equal(noimg, Site.GetUrl("HRImage.ashx?F=other.png").Content.ReadAsByteArrayAsync().Result)

        ' A real leave application supplies the transaction ID that names the TID_ folder.
        Dim tranID As Integer = CInt(Site.Post("LeaveJSON.ashx", "InsUpdLeaveInfo", "{""PID"":"""",""CatID"":1,""TranID"":0,""NoOfDays"":1,""StartDate"":""2033-01-03"",""EndDate"":""2033-01-03"",""Dates"":"""",""Reason"":"""",""CoverPerson"":"""",""CC"":"""",""Category"":""Application"",""UrgentFlag"":""""}")("RetData")("Tbl")(0)("TranID"))
        Directory.CreateDirectory(Path.Combine(Site.WorkDir, "App_Data/Files/102/TID_" & tranID))
        File.WriteAllText(Path.Combine(Site.WorkDir, "App_Data/Files/102/TID_" & tranID, "mc.pdf"), "%PDF")
        Dim tranImage As HttpResponseMessage = Site.GetUrl("HRImage.ashx?F=mc.pdf&C=" & tranID)
        Assert.Equal("application/pdf", tranImage.Content.Headers.ContentType.MediaType)
        Assert.Equal("%PDF", tranImage.Content.ReadAsStringAsync().Result)
        ' Login 1 may also read the transaction's file, while login 3 gets the placeholder.
        Assert.Equal("%PDF", Site.GetUrl("HRImage.ashx?F=mc.pdf&C=" & tranID, 1).Content.ReadAsStringAsync().Result)
        Assert.Equal(noimg, Site.GetUrl("HRImage.ashx?F=mc.pdf&C=" & tranID, 3).Content.ReadAsByteArrayAsync().Result)
        ' A relative name that climbs from the TID_ folder to the Temp file served above must not
        ' be followed, so the placeholder comes back.
        Assert.Equal(noimg, Site.GetUrl("HRImage.ashx?F=../Temp/me.gif&C=" & tranID).Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub ClaimWithReceiptIsSavedAndViewed()
        Dim folder As String = Site.Upload("ClaimsSettings", "receipt.png", "png")
        ' Attachment carries the upload folder name, not a file name.
        Dim claim As String = "{""Date"":""2030-02-03"",""Category"":""Travel"",""ReceiptNo"":""R-1"",""Purpose"":""Taxi"",""Amount"":12.5,""Attachment"":""" & folder & """}"
        Assert.Equal("Claims saved successully.", CStr(Site.Post("ClaimJSON.ashx", "SaveClaims", claim)("RetMsg")))
        Dim viewed As JToken = Site.Post("ClaimJSON.ashx", "ViewClaims", "{""RecID"":""1""}")("RetData")("Tbl").Single()
        Assert.Equal("Taxi", CStr(viewed("Purpose")))
        ' The attached name comes back followed by a '•' character.
        Assert.Equal("receipt.png•", CStr(viewed("FileName")))
        ' An unknown RecID and an attachment folder that was never uploaded are both answered
        ' 10099.
        Assert.Equal(10099, CInt(Site.Post("ClaimJSON.ashx", "ViewClaims", "{""RecID"":""99999""}")("RetVal")))
        Assert.Equal(10099, CInt(Site.Post("ClaimJSON.ashx", "SaveClaims", claim.Replace(folder, "no-such-upload"))("RetVal")))
    End Sub
End Class
