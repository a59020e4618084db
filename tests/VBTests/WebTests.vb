''' <summary>
''' Drives the pages and the web service served at Browser.SITE through Browser, which keeps cookies
''' and posts back the hidden fields of the last response. A test usually calls Open, then one or
''' more Posts with the name/value pairs a user's browser would send, checking Html or Status after
''' each step. Postbacks that a control would raise itself are imitated by naming it in
''' __EVENTTARGET and __EVENTARGUMENT. Where data is needed, rows are made first with the Db
''' helpers, and saved results are checked through Students.
''' </summary>
Public Class WebFormTests

    <Fact>
    Public Sub WebForm1ListsTheSpeciesOfTheChosenGenus()
        Dim web As New Browser
        ' Open comes first so the Posts carry the page's view state and other hidden fields.
        web.Open("WebForm1.aspx")
        ' Naming lstGenus in __EVENTTARGET makes the server run its change handler, as if the list
        ' had posted back on its own.
        web.Post("WebForm1.aspx", "__EVENTTARGET", "lstGenus", "lstGenus", "Tyrannosaurus")
        Assert.Contains(">T. rex</option>", web.Html)
        Assert.Contains(">T. lancensis</option>", web.Html)
        Assert.Contains(">Go T.Rex</a>", web.Html)
        ' Going back to "Pick One" clears both the species list and the link, even though
        ' lstSpecies is still sent.
        web.Post("WebForm1.aspx", "__EVENTTARGET", "lstGenus", "lstGenus", "Pick One", "lstSpecies", "T. rex")
        Assert.DoesNotContain("T. rex", web.Html)
        Assert.DoesNotContain("Go T.Rex", web.Html)
    End Sub

    <Fact>
    Public Sub WebForm2ShowsTheTypedComments()
        Dim web As New Browser
        web.Open("WebForm2.aspx")
        ' The textarea's name is taken from the rendered page rather than written here. The test
        ' fails early if none is found.
        Dim box As String = Regex.Match(web.Html, "<textarea name=""([^""]+)""").Groups(1).Value
        Assert.NotEqual("", box)
        ' Sending go=Go counts as a click of that button, and the typed text must come back inside
        ' the msg div.
        web.Post("WebForm2.aspx", box, "Great course", "go", "Go")
        Assert.Matches("<div id=""msg"">Great course</div>", web.Html)
    End Sub

    <Fact>
    Public Sub WebForm3Opens()
        Dim web As New Browser
        web.Open("WebForm3.aspx")
        ' Send turns error responses into a Status too, so 200 means the page rendered without a
        ' server error.
        Assert.Equal(200, web.Status)
    End Sub
End Class

Public Class StudentProfileTests

    ''' <summary>
    ''' Returns the flattened name/value pairs that Post expects. cmdSave=Save makes the Save button
    ''' the control that submitted.
    ''' </summary>
    Private Shared Function Profile(ByVal lastName As String, ByVal email As String, ByVal zip As String, ByVal phone As String) As String()
        Return New String() {"txtFName", "Grace", "txtLName", lastName, "txtOrg", "Navy", "txtEmail", email, _
            "txtAddress", "1 Main St", "txtCity", "Omaha", "txtState", "NE", "txtZip", zip, "txtPhone", phone, "cmdSave", "Save"}
    End Function

    <Fact>
    Public Sub NewProfileIsSavedAndShownOnTheNextVisit()
        Dim web As New Browser
        Dim email As String = NewEmail()
        web.Open("studentprofile.aspx")
        Assert.Contains("To become a registered user", web.Html)
        web.Post("studentprofile.aspx", Profile("Hopper", email, "68102", "402-555-1234"))
        Assert.Contains("Profile Successfully Saved. Your password has been set to your email address.", web.Html)
        Assert.True(New Students(CONNECT).CheckIfExists(email, "Hopper") > 0)

        ' A second Open with the same cookies shows the saved profile instead of the new-user
        ' form, so saving also signed the user in.
        web.Open("studentprofile.aspx")
        Assert.Contains("Profile for Grace Hopper", web.Html)
        Assert.Contains("value=""" & email & """", web.Html)
        Assert.Contains("value=""68102""", web.Html)

        ' Signed in, but the session has ended: the page offers the new-user form.
        Dim stale As New Browser
        ' Only the .PRIVIREX cookie is copied, leaving out the rest of the first client's cookies.
        stale.cookies.Add(web.cookies.GetCookies(New Uri(Browser.SITE))(".PRIVIREX"))
        stale.Open("studentprofile.aspx")
        Assert.Contains("To become a registered user", stale.Html)
    End Sub

    <Fact>
    Public Sub ValidatorsRefuseMissingOrBadFields()
        Dim web As New Browser
        Dim email As String = NewEmail()
        web.Open("studentprofile.aspx")
        ' Only the last name is bad here, so the required-field message must appear.
        web.Post("studentprofile.aspx", Profile("", email, "68102", "402-555-1234"))
        Assert.Contains("Last name is required.", web.Html)
        ' Email, zip and phone are all bad at once, and each validator must report. Nothing may be
        ' saved, which the last line checks through CheckIfExists.
        web.Post("studentprofile.aspx", Profile("Hopper", "no-at-sign", "6810", "12"))
        Assert.Contains("Email must hold an @.", web.Html)
        Assert.Contains("Zip must be", web.Html)
        Assert.Contains("Phone must be", web.Html)
        Assert.DoesNotContain("Profile Successfully Saved", web.Html)
        Assert.Equal(0, New Students(CONNECT).CheckIfExists(email, "Hopper"))
    End Sub
End Class

Public Class EducationServiceTests

    <Fact>
    Public Sub LoginThenGetTranscriptReturnsTheStudentsClasses()
        Dim email As String = NewEmail()
        Dim studentID As Integer = New Students(CONNECT).Save(NewStudentData(email, "Codd"))
        Dim classID As Integer = NewClass(10, 200, 4, 4, 6)
        Dim cls As New Classes(CONNECT)
        cls.AddEnrollment(Enrollment(classID, studentID, email, "Codd"))

        Dim web As New Browser
        ' Posting form fields to the asmx path plus the method name calls that method. The result
        ' comes back as an XML boolean.
        web.Post("EducationService.asmx/Login", "EmailAddress", email, "Password", email)
        Assert.Contains(">true</boolean>", web.Html)
        ' GetTranscript takes no fields, so it depends on the Login above, carried by this
        ' Browser's cookies.
        web.Post("EducationService.asmx/GetTranscript")
        Assert.Equal(200, web.Status)
        Assert.Contains("<CourseNum>C-6</CourseNum>", web.Html)
        Assert.Contains("<City>St. Louis</City>", web.Html)
    End Sub

    <Fact>
    Public Sub TranscriptNeedsALoginAndLoginTheRightPassword()
        Dim web As New Browser
        ' Without a login the service fails with status 500. The message is read from the body,
        ' which Send keeps for error responses.
        web.Post("EducationService.asmx/GetTranscript")
        Assert.Equal(500, web.Status)
        Assert.Contains("You must login", web.Html)
        Dim email As String = NewEmail()
        Dim svc As New Students(CONNECT)
        svc.Save(NewStudentData(email, "Codd"))
        ' A known email with the wrong password is refused with the same 500 path.
        web.Post("EducationService.asmx/Login", "EmailAddress", email, "Password", "wrong")
        Assert.Equal(500, web.Status)
        Assert.Contains("Student is not registered or credentials were incorrect", web.Html)
    End Sub

    <Fact>
    Public Sub GetScheduleMapsLocationAndVendorNames()
        Dim inKC As Integer = NewClass(10, 200, 1, 1, 8)
        Dim elsewhere As Integer = NewClass(10, 200, 2, 1, 8)
        Dim web As New Browser
        ' The location and vendor are sent as names. The class at location 1 must appear and the
        ' one at location 2 must not, which shows the names are turned into IDs.
        web.Post("EducationService.asmx/GetSchedule", "Location", "KC", "Vendor", "Microsoft", "DaysOut", "30")
        ' ClassID is matched as an attribute inside an Offerings element, not as element text.
        Assert.Matches("<Offerings [^>]*ClassID=""" & inKC & """", web.Html)
        Assert.DoesNotMatch("<Offerings [^>]*ClassID=""" & elsewhere & """", web.Html)
        Assert.Contains("<Criteria ", web.Html)
        Assert.Contains("<Advance>30</Advance>", web.Html)
    End Sub
End Class

Public Class MobilePageTests

    <Fact>
    Public Sub ScheduleByVendorThenCity()
        Dim classID As Integer = NewClass(10, 200, 3, 4, 12)
        Dim web As New Browser
        web.Open("_QEducationMobile.aspx")
        Assert.Contains(">Schedule</a>", web.Html)
        ' Argument 0 selects the first entry of lstSelections, the schedule path.
        web.Post("_QEducationMobile.aspx", "__EVENTTARGET", "lstSelections", "__EVENTARGUMENT", "0")
        Assert.Contains("<option value=""4"">Oracle</option>", web.Html)
        ' Choosing vendor 4 and pressing Next leads to the location list, where location 3 must be
        ' offered.
        web.Post("_QEducationMobile.aspx", "cboVendor", "4", "cmdNext", "Next")
        Assert.Contains("<option value=""3"">Omaha</option>", web.Html)
        web.Post("_QEducationMobile.aspx", "cboLocation", "3", "cmdGo", "Go")
        ' The class made 12 days out falls within the 30 days the label reports, so its course
        ' number is listed.
        Assert.Contains("<div id=""lblQuery"">Oracle:Omaha 30 days out</div>", web.Html)
        Assert.Contains("<td>C-12</td>", web.Html)
        ' Home returns to the menu that also offers the transcript.
        web.Post("_QEducationMobile.aspx", "cmdHome", "Home")
        Assert.Contains(">Transcript</a>", web.Html)
    End Sub

    <Fact>
    Public Sub SubscriberVerifiesThenSeesTranscript()
        Dim email As String = NewEmail()
        Dim studentID As Integer = New Students(CONNECT).Save(NewStudentData(email, "Kay"))
        Dim classID As Integer = NewClass(10, 200, 5, 2, 9)
        Dim cls As New Classes(CONNECT)
        cls.AddEnrollment(Enrollment(classID, studentID, email, "Kay"))
        ' A random subscriber number, sent as X-Up-Subno on every request, identifies this device
        ' to the mobile page.
        Dim subNo As String = Guid.NewGuid().ToString("N")

        Dim web As New Browser With {.SubNo = subNo}
        web.Open("_QEducationMobile.aspx")
        Assert.Contains("value=""Verify""", web.Html)
        web.Post("_QEducationMobile.aspx", "txtEmail", email, "txtPwd", email, "cmdVerify", "Verify")
        Assert.Contains("Welcome Pat Kay", web.Html)

        ' A new Browser has no cookies, yet with the same subscriber number the page still greets
        ' the student. The verification is therefore tied to that number.
        web = New Browser With {.SubNo = subNo}
        web.Open("_QEducationMobile.aspx")
        Assert.Contains("Welcome Pat Kay", web.Html)
        ' Argument 1 selects the second entry of lstSelections, the transcript, which lists the
        ' class made 9 days out.
        web.Post("_QEducationMobile.aspx", "__EVENTTARGET", "lstSelections", "__EVENTARGUMENT", "1")
        Assert.Contains("<td>C-9</td>", web.Html)
        Assert.Contains("<td>Nashville</td>", web.Html)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheErrorForm()
        Dim web As New Browser With {.SubNo = Guid.NewGuid().ToString("N")}
        web.Open("_QEducationMobile.aspx")
        ' An unknown email with a wrong password must lead to the lblError text rather than a
        ' welcome.
        web.Post("_QEducationMobile.aspx", "txtEmail", NewEmail(), "txtPwd", "wrong", "cmdVerify", "Verify")
        Assert.Contains("<div id=""lblError"">Could not update database</div>", web.Html)
    End Sub
End Class
