''' <summary>
''' Covers the leave handler end to end: applying, listing, editing and cancelling applications,
''' plus categories, credits, the movement chart, the approver view and the employee list. Every
''' request is a JSON post to LeaveJSON.ashx through the shared site fixture. Tests create their
''' data through a posting helper, read it back through a listing helper, and then pick out their
''' own rows by TranID. They search by TranID because earlier tests in the shared collection leave
''' other rows behind. Dates far in the future keep each test's applications apart from the others.
''' </summary>
<Collection("Site")>
Public Class LeaveTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' A tranID of 0 creates an application in category 1; a nonzero one edits that application,
    ''' which cancels the old record and returns a new TranID. The apostrophe in Reason must be read
    ''' back unchanged.
    ''' </summary>
    Private Function Apply(ByVal startDate As String, ByVal endDate As String, ByVal noOfDays As Integer, Optional ByVal attachment As String = "", Optional ByVal tranID As Integer = 0) As JObject
        Return Site.Post("LeaveJSON.ashx", "InsUpdLeaveInfo", "{""PID"":"""",""CatID"":1,""TranID"":" & tranID & ",""NoOfDays"":" & noOfDays & ",""StartDate"":""" & startDate & """,""EndDate"":""" & endDate &
                         """,""Dates"":"""",""Reason"":""Family's trip"",""CoverPerson"":"""",""CC"":"""",""Category"":""Application"",""UrgentFlag"":"""",""OutcomeDetails"":""changed"",""Attachment"":""" & attachment & """}")
    End Function

    ''' <summary>
    ''' filter is appended after GetCurrent and must start with a comma, e.g. ',"CatID":2' yields
    ''' {"PID":"","GetCurrent":0,"CatID":2}. login defaults to 2.
    ''' </summary>
    Private Function Applications(ByVal filter As String, Optional ByVal login As Integer = 2, Optional ByVal pid As String = "") As JArray
        Return CType(Site.Post("LeaveJSON.ashx", "GetLeaveApplications", "{""PID"":""" & pid & """,""GetCurrent"":0" & filter & "}", login)("RetData")("Tbl"), JArray)
    End Function

    ''' <summary>
    ''' Returns Nothing when the transaction is absent, which the narrowing test relies on through
    ''' Assert.Null.
    ''' </summary>
    Private Function Row(ByVal rows As JArray, ByVal tranID As Integer) As JToken
        Return rows.FirstOrDefault(Function(r) CInt(r("TranID")) = tranID)
    End Function

    <Fact>
    Public Sub LeaveWithAttachmentIsListedDownloadedAndCancelled()
        Dim folder As String = Site.Upload("LeaveSettings", "mc.jpg", "jpeg body")
        Dim applied As JObject = Apply("2030-03-02", "2030-03-03", 2, folder)
        Assert.Equal(-1, CInt(applied("RetVal")))
        Dim tranID As Integer = CInt(applied("RetData")("Tbl")(0)("TranID"))
        Dim listed As JToken = Row(Applications(""), tranID)
        Assert.Equal("Family's trip", CStr(listed("Reason")))
        Assert.Equal("Annual Leave", CStr(listed("Name")))

        ' The category must match the one used for the upload, or the attachment is not found.
        Dim files As JToken = Site.Post("LeaveJSON.ashx", "GetFileListByTranID", "{""LookupCat"":""LeaveSettings"",""TranID"":" & tranID & "}")("RetData")("Tbl")(0)
        Assert.Equal("mc.jpg", CStr(files("Filename")))
        ' Unlike the voucher URL, every '../' is removed with none put back, so the link resolves
        ' at the fixture's base address.
        Dim download As HttpResponseMessage = Site.GetUrl(CStr(files("URL")).Replace("../", ""))
        Assert.Equal("image/jpeg", download.Content.Headers.ContentType.MediaType)
        Assert.Equal("jpeg body", download.Content.ReadAsStringAsync().Result)

        ' A successful cancel reports Success 1, and the row is then found as EndCancel with
        ' ShowCancelled set. An unknown TranID gives Success 0 rather than an error code.
        Assert.Equal(1, CInt(Site.Post("LeaveJSON.ashx", "CancelLeave", "{""TranID"":" & tranID & ",""OutcomeDetails"":""plans changed""}")("RetData")("Tbl")(0)("Success")))
        Assert.Equal("EndCancel", CStr(Row(Applications(",""ShowCancelled"":""1"""), tranID)("CaseStatus")))
        Assert.Equal(0, CInt(Site.Post("LeaveJSON.ashx", "CancelLeave", "{""TranID"":99999,""OutcomeDetails"":""""}")("RetData")("Tbl")(0)("Success")))
    End Sub

    <Fact>
    Public Sub FailingPreCheckIsAnsweredErrorNotify()
        ' An end date before the start date is answered 10006 with the pre-check's message in
        ' RetMsg. Zero days with valid dates gets the same code.
        Dim answer As JObject = Apply("2030-04-05", "2030-04-01", 2)
        Assert.Equal(10006, CInt(answer("RetVal")))
        Assert.Equal("The end date is before the start date.", CStr(answer("RetMsg")))
        Assert.Equal(10006, CInt(Apply("2030-04-01", "2030-04-05", 0)("RetVal")))
    End Sub

    <Fact>
    Public Sub EditCancelsTheOldApplication()
        Dim oldID As Integer = CInt(Apply("2030-05-04", "2030-05-04", 1)("RetData")("Tbl")(0)("TranID"))
        ' Passing oldID as TranID edits it: the new TranID is listed as Active while the old one
        ' becomes EndCancel.
        Dim newID As Integer = CInt(Apply("2030-05-05", "2030-05-06", 2, "", oldID)("RetData")("Tbl")(0)("TranID"))
        Dim rows As JArray = Applications("")
        Assert.Equal("EndCancel", CStr(Row(rows, oldID)("CaseStatus")))
        Assert.Equal("Active", CStr(Row(rows, newID)("CaseStatus")))
    End Sub

    <Fact>
    Public Sub ShowFlagsAndCatIDNarrowTheList()
        Dim tranID As Integer = CInt(Apply("2030-06-01", "2030-06-01", 1)("RetData")("Tbl")(0)("TranID"))
        ' A fresh application matches ShowApplications, ShowPending and CatID 1 together, but not
        ' ShowCredit, ShowApproved or CatID 2.
        Assert.NotNull(Row(Applications(",""ShowApplications"":""1"",""ShowPending"":""1"",""CatID"":1"), tranID))
        Assert.Null(Row(Applications(",""ShowCredit"":""1"""), tranID))
        Assert.Null(Row(Applications(",""ShowApproved"":""1"""), tranID))
        Assert.Null(Row(Applications(",""CatID"":2"), tranID))
        ' Login 1 with an empty PID gets an empty list. With PID 102 it sees the application made
        ' here, while login 3 sees nothing for that PID.
        Assert.Empty(Applications(",""ShowApplications"":""1""", 1))
        Assert.NotNull(Row(Applications("", 1, "102"), tranID))
        Assert.Empty(Applications("", 3, "102"))
    End Sub

    <Fact>
    Public Sub MovementChartShowsTheMonthsLeave()
        ' Leave from 30 July to 2 August 2031 gives one row in July with key AL, one in August and
        ' none in September.
        Apply("2031-07-30", "2031-08-02", 4)
        Dim july As JArray = CType(Site.Post("LeaveJSON.ashx", "GetMovementChartInfo", "{""Month"":7,""Year"":2031}")("RetData")("Tbl"), JArray)
        Assert.Equal("Sam Staff", CStr(july.Single()("DisplayName")))
        Assert.Equal("AL", CStr(july.Single()("LookupKey")))
        Assert.Single(Site.Post("LeaveJSON.ashx", "GetMovementChartInfo", "{""Month"":8,""Year"":2031}")("RetData")("Tbl"))
        Assert.Empty(Site.Post("LeaveJSON.ashx", "GetMovementChartInfo", "{""Month"":9,""Year"":2031}")("RetData")("Tbl"))
        ' A span from 30 October to 2 December covers all of November, so a month strictly inside
        ' the span also shows the leave.
        Apply("2031-10-30", "2031-12-02", 34)
        Assert.Single(Site.Post("LeaveJSON.ashx", "GetMovementChartInfo", "{""Month"":11,""Year"":2031}")("RetData")("Tbl"))
        ' Leave from 30 December 2032 to 2 January 2033 gives no row for December 2033, so the
        ' year must match as well as the month.
        Apply("2032-12-30", "2033-01-02", 4)
        Assert.Empty(Site.Post("LeaveJSON.ashx", "GetMovementChartInfo", "{""Month"":12,""Year"":2033}")("RetData")("Tbl"))
    End Sub

    <Fact>
    Public Sub LeaveCategoriesAreAddedUpdatedAndListed()
        ' One field list serves insert, duplicate insert and update. Replacing the quoted "Study"
        ' changes only Description, because the quotes keep the Name "Study Leave" from matching.
        Dim fields As String = """Description"":""Study"",""BaseTimeAmtDays"":5,""MaxTimeAmtDays"":"""",""CFTimeAmtDays"":"""",""CFExpiryDefault"":"""",""Duration"":""Yearly"",""EmpGroup"":""Staff"",""ProrateEnter"":"""",""ProrateLeave"":"""",""Others"":"""",""AdvanceTimeAmtDays"":"""",""WorkflowID"":""WF"",""Instruction"":"""",""ApplicableGender"":"""",""ServingNS"":0,""ChildAgeFrom"":"""",""ChildAgeTo"":"""",""ChildNationality"":"""",""PerTransMinTimeAmtDays"":"""",""PerTransMaxTimeAmtDays"":"""""
        Dim added As JToken = Site.Post("LeaveJSON.ashx", "InsUpdLeaveCategory", "{""Name"":""Study Leave""," & fields & "}", 1)("RetData")("Tbl")(0)
        Assert.Equal(1, CInt(added("Success")))
        Dim catID As Integer = CInt(added("CatID"))
        Dim listed As JToken = Site.Post("LeaveJSON.ashx", "GetLeaveCategory", "{}")("RetData")("Tbl").Single(Function(c) CInt(c("CatID")) = catID)
        Assert.Equal("Study Leave", CStr(listed("Name")))
        ' BaseTimeAmtDays 5 is listed as BaseTimeAmt 2400, five times 480.
        Assert.Equal(5 * 480, CInt(listed("BaseTimeAmt")))

        ' Inserting the same name again yields a FailMsg instead of a second category.
        Dim duplicate As JToken = Site.Post("LeaveJSON.ashx", "InsUpdLeaveCategory", "{""Name"":""Study Leave""," & fields & "}", 1)("RetData")("Tbl")(0)
        Assert.Equal("There is already an existing leave category in the system.", CStr(duplicate("FailMsg")))

        Dim updated As JToken = Site.Post("LeaveJSON.ashx", "InsUpdLeaveCategory", "{""CatID"":" & catID & ",""Name"":""Study Leave""," & fields.Replace("""Study""", """Exams""") & "}", 1)("RetData")("Tbl")(0)
        Assert.Equal(1, CInt(updated("Success")))
        Assert.Equal("Exams", CStr(Site.Post("LeaveJSON.ashx", "GetLeaveCategory", "{}")("RetData")("Tbl").Single(Function(c) CInt(c("CatID")) = catID)("Description")))
        ' Updating an unknown CatID gives Success 0.
        Assert.Equal(0, CInt(Site.Post("LeaveJSON.ashx", "InsUpdLeaveCategory", "{""CatID"":9999,""Name"":""X""," & fields & "}", 1)("RetData")("Tbl")(0)("Success")))
    End Sub

    <Fact>
    Public Sub CreditReachesTheEmployeesNamed()
        ' Crediting employees 101, 102 and 999 names the two known ones in SuccessMsg joined by
        ' '<br />' and lists 999 in FailMsg. The default login then finds the credit under
        ' ShowCredit by its OutcomeDetails.
        Dim answer As JToken = Site.Post("LeaveJSON.ashx", "CreditDebitLeave", "{""TimeAmt"":480,""LeaveCategory"":1,""Category"":""Credit"",""ApplyTo"":""Selected"",""Employees"":""101,102,999"",""EffectiveDate"":""2030-01-01"",""ExpiryDate"":"""",""By"":""Days"",""OutcomeDetails"":""bonus""}", 1)("RetData")("Tbl")(0)
        Assert.Equal("Ann Admin<br />Sam Staff", CStr(answer("SuccessMsg")))
        Assert.Contains("999", CStr(answer("FailMsg")))
        Assert.Contains(Applications(",""ShowCredit"":""1"""), Function(r) CStr(r("OutcomeDetails")) = "bonus")
    End Sub

    <Fact>
    Public Sub ApproverSeesApplicationsNarrowedByStatusAndPerson()
        Dim tranID As Integer = CInt(Apply("2032-01-10", "2032-01-10", 1)("RetData")("Tbl")(0)("TranID"))
        ' Login 1 and login 2 must each see exactly the one Active application for PID 102 in
        ' January 2032 with ShowOnBehalf set.
        For Each login As Integer In {1, 2}
            Dim rows As JToken = Site.Post("LeaveJSON.ashx", "GetAllApplicationsForApprover", "{""ShowOnBehalf"":""1"",""CaseStatus"":""Active"",""PID"":102,""DateFrom"":""2032-01-01"",""DateTo"":""2032-01-31""}", login)("RetData")("Tbl")
            Assert.Equal(tranID, CInt(rows.Single()("TranID")))
        Next
        ' No EndFail application exists for PID 102 from that date, so the list is empty.
        Assert.Empty(Site.Post("LeaveJSON.ashx", "GetAllApplicationsForApprover", "{""CaseStatus"":""EndFail"",""PID"":102,""DateFrom"":""2032-01-01""}", 1)("RetData")("Tbl"))
    End Sub

    <Fact>
    Public Sub EmployeesDifferForAdminAndStaff()
        ' Returns display names in result order for a login, a PID and an optional Type field
        ' appended after the PID.
        Dim names = Function(login As Integer, pid As String, type As String) Site.Post("LeaveJSON.ashx", "GetEmployees", "{""PID"":""" & pid & """" & type & "}", login)("RetData")("Tbl").Select(Function(p) CStr(p("DisplayName"))).ToArray()
        ' Login 1 sees all three employees; login 2 sees two, even when it passes PID 101. Type
        ' Existing drops Lee Left, and Past keeps only that employee.
        Assert.Equal({"Ann Admin", "Sam Staff", "Lee Left"}, names(1, "", ""))
        Assert.Equal({"Sam Staff", "Lee Left"}, names(2, "", ""))
        Assert.Equal({"Sam Staff", "Lee Left"}, names(2, "101", ""))
        Assert.Equal({"Ann Admin", "Sam Staff"}, names(1, "", ",""Type"":""Existing"""))
        Assert.Equal({"Lee Left"}, names(2, "", ",""Type"":""Past"""))
    End Sub

    <Fact>
    Public Sub UnknownActionIsAnsweredNoAction()
        ' An action name the handler does not know is answered 10002.
        Assert.Equal(10002, CInt(Site.Post("LeaveJSON.ashx", "Nothing", "{}")("RetVal")))
    End Sub
End Class
