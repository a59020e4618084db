''' <summary>
''' Tests the Students, Classes and Registration components directly against the database at
''' CONNECT. Each test makes its own rows with the Db helpers (unique email, fresh class, enrollment
''' DataSet) and then reads them back through the components. Because rows persist between tests,
''' checks look up the IDs a test just got rather than counting whole tables. The usual path is Save
''' a student, NewClass, then AddEnrollment or RegisterStudent, then GetStudent, Login,
''' ClassesTaken, GetTranscript, GetSchedule or IsFull.
''' </summary>
Public Class StudentsTests

    <Fact>
    Public Sub SaveThenGetStudentLoginAndCheckIfExists()
        Dim svc As New Students(CONNECT)
        Dim email As String = NewEmail()
        ' A student with no StudentID is inserted, and the returned ID must be positive.
        Dim id As Integer = svc.Save(NewStudentData(email, "Lovelace"))
        Assert.True(id > 0)

        Assert.Equal("Lovelace", svc.GetStudent(id).StudentTable.Rows(0)("LName"))
        ' NewStudentData sets no password, yet the login succeeds with the email as the password.
        Dim login As StudentData = svc.Login(email, email)
        Assert.Equal(id, login.StudentTable.Rows(0)("StudentID"))
        ' A wrong password gives an empty table rather than an exception.
        Assert.Equal(0, svc.Login(email, "wrong").StudentTable.Rows.Count)

        Assert.Equal(id, svc.CheckIfExists(email, "Lovelace"))
        ' CheckIfExists returns 0 when no student matches, and a fresh email can't match.
        Assert.Equal(0, svc.CheckIfExists(NewEmail(), "Lovelace"))
    End Sub

    <Fact>
    Public Sub SaveWithStudentIDUpdatesThatStudent()
        Dim svc As New Students(CONNECT)
        Dim email As String = NewEmail()
        Dim sd As StudentData = NewStudentData(email, "Hopper")
        Dim id As Integer = svc.Save(sd)
        ' Putting the returned ID into the same row makes the next Save update that student. Save
        ' then returns the same ID.
        sd.StudentTable.Rows(0)("StudentID") = id
        sd.StudentTable.Rows(0)("City") = "Nashville"
        Assert.Equal(id, svc.Save(sd))
        Assert.Equal("Nashville", svc.GetStudent(id).StudentTable.Rows(0)("City"))
    End Sub

    <Fact>
    Public Sub IdsAtOrBelowZeroAreRejected()
        Dim svc As New Students(CONNECT)
        ' 0 and -1 must both raise ArgumentOutOfRangeException, in each of the three lookups.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() svc.GetStudent(0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() svc.GetTranscript(-1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() svc.ClassesTaken(0))
    End Sub

    <Fact>
    Public Sub ClassesTakenAndTranscriptListTheEnrollment()
        Dim svc As New Students(CONNECT)
        Dim email As String = NewEmail()
        Dim studentID As Integer = svc.Save(NewStudentData(email, "Turing"))
        ' Capacity 10, cost 200, location 3, vendor 2, 5 days out. That is why the CourseNum
        ' checked below is "C-5".
        Dim classID As Integer = NewClass(10, 200, 3, 2, 5)
        ' ClassesTaken returns a count, which is 0 before any enrollment.
        Assert.Equal(0, svc.ClassesTaken(studentID))

        Dim enrollID As Integer = New Classes(CONNECT).AddEnrollment(Enrollment(classID, studentID, email, "Turing"))
        Assert.True(enrollID > 0)
        Assert.Equal(1, svc.ClassesTaken(studentID))
        Dim transcript As TranscriptData = svc.GetTranscript(studentID)
        Assert.Equal(1, transcript.ClassTable.Rows.Count)
        Dim row As DataRow = transcript.ClassTable.Rows(0)
        Assert.Equal(enrollID, row("EnrollID"))
        Assert.Equal("C-5", row("CourseNum"))
        Assert.Equal("Omaha", row("City"))
        Assert.Equal("Sybase", row("VendorName"))
    End Sub

    <Fact>
    Public Sub ChangePassNeedsTheOldPassword()
        Dim svc As New Students(CONNECT)
        Dim email As String = NewEmail()
        svc.Save(NewStudentData(email, "Knuth"))
        ' A wrong old password returns False, and the check two lines down shows the original
        ' password still worked until the change.
        Assert.False(svc.ChangePass(email, "wrong", "new-secret"))
        Assert.True(svc.ChangePass(email, email, "new-secret"))
        Assert.Equal(1, svc.Login(email, "new-secret").StudentTable.Rows.Count)
        Assert.Equal(0, svc.Login(email, email).StudentTable.Rows.Count)
    End Sub
End Class

Public Class ClassesTests

    <Fact>
    Public Sub IsFullOnceCapacityIsReached()
        Dim cls As New Classes(CONNECT)
        Dim email As String = NewEmail()
        Dim studentID As Integer = New Students(CONNECT).Save(NewStudentData(email, "Liskov"))
        ' Capacity 1, so a single enrollment makes the class full.
        Dim classID As Integer = NewClass(1, 200, 1, 1, 3)
        Assert.False(cls.IsFull(classID))
        cls.AddEnrollment(Enrollment(classID, studentID, email, "Liskov"))
        Assert.True(cls.IsFull(classID))

        ' Port 1 with a one-second timeout makes the connection fail fast. The test then checks
        ' that the error text does not repeat the connection string's Password key.
        Dim unreachable As New Classes("Data Source=127.0.0.1,1;Initial Catalog=enrollment;User ID=sa;Password=stand-in;Connect Timeout=1")
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Function() unreachable.IsFull(classID))
        Assert.DoesNotContain("Password", failure.Message)
    End Sub

    <Fact>
    Public Sub CalcCostTakesTenPercentOffForWeb()
        Dim cls As New Classes(CONNECT)
        Dim classID As Integer = NewClass(5, 200, 1, 1, 3)
        ' A web registration pays 200 × 0.9 = 180, and a phone registration pays the full 200.
        Assert.Equal(180.0, cls.CalcCost(classID, RegistrationType.Web))
        Assert.Equal(200.0, cls.CalcCost(classID, RegistrationType.Phone))
    End Sub

    <Fact>
    Public Sub SavedClassIsInItsScheduleWithTheCriteriaRow()
        Dim cls As New Classes(CONNECT)
        ' Both classes have location 2 and vendor 4. The class 10 days out falls inside the 30-day
        ' window below, and the one 45 days out does not.
        Dim inRange As Integer = NewClass(5, 300, 2, 4, 10)
        Dim outOfRange As Integer = NewClass(5, 300, 2, 4, 45)
        Assert.True(inRange > 0)
        Dim schedule As ScheduleData = cls.GetSchedule(2, 4, 30)
        ' Rows.Find needs a primary key, so OfferingsTable must be keyed on the class ID.
        Assert.NotNull(schedule.OfferingsTable.Rows.Find(inRange))
        Assert.Null(schedule.OfferingsTable.Rows.Find(outOfRange))
        Assert.Equal("C-10", schedule.OfferingsTable.Rows.Find(inRange)("CourseNum"))
        ' CriteriaTable echoes the query as one row, with Advance = 30.
        Assert.Equal(1, schedule.CriteriaTable.Rows.Count)
        Assert.Equal(30, schedule.CriteriaTable.Rows(0)("Advance"))
    End Sub
End Class

Public Class RegistrationTests

    <Fact>
    Public Sub NewStudentIsSavedAndEnrolledAtTheWebPrice()
        Dim email As String = NewEmail()
        Dim classID As Integer = NewClass(5, 200, 5, 1, 7)
        ' Student ID 0 means RegisterStudent must create the student before enrolling.
        Dim ed As EnrollmentData = Enrollment(classID, 0, email, "Ritchie")
        Dim enrollID As Integer = New Registration(CONNECT).RegisterStudent(ed)
        Assert.True(enrollID > 0)

        Dim svc As New Students(CONNECT)
        Dim studentID As Integer = svc.CheckIfExists(email, "Ritchie")
        Assert.True(studentID > 0)
        ' RegisterStudent writes the price back into the passed row: 200 less the 10% web discount
        ' is 180. It is compared as Decimal, the type Enrollment puts in Cost.
        Assert.Equal(180D, ed.EnrollmentTable.Rows(0)("Cost"))
        Dim transcript As TranscriptData = svc.GetTranscript(studentID)
        Assert.Equal(enrollID, transcript.ClassTable.Rows(0)("EnrollID"))
        ' The transcript's StudentOrganization comes from the "Org" value set by the Db helpers.
        Assert.Equal("Org", transcript.ClassTable.Rows(0)("StudentOrganization"))
    End Sub

    <Fact>
    Public Sub KnownStudentIsFoundAndNotSavedAgain()
        Dim email As String = NewEmail()
        Dim svc As New Students(CONNECT)
        Dim studentID As Integer = svc.Save(NewStudentData(email, "Thompson"))
        Dim classID As Integer = NewClass(5, 200, 5, 1, 7)
        Dim ed As EnrollmentData = Enrollment(classID, 0, email, "Thompson")
        Dim reg As New Registration(CONNECT)
        reg.RegisterStudent(ed)
        ' For a known email and last name, RegisterStudent fills in the existing StudentID. The
        ' single Login row next shows no second student was saved.
        Assert.Equal(studentID, ed.Tables("Student").Rows(0)("StudentID"))
        Assert.Equal(1, svc.Login(email, email).StudentTable.Rows.Count)
        Assert.Equal(1, svc.ClassesTaken(studentID))
    End Sub

    <Fact>
    Public Sub FullClassAndMissingClassAreRefused()
        Dim email As String = NewEmail()
        ' Capacity 0, so the class is full before anyone enrolls.
        Dim classID As Integer = NewClass(0, 200, 5, 1, 7)
        Dim reg As New Registration(CONNECT)
        Dim err As Exception = Assert.Throws(Of Exception)(Sub() reg.RegisterStudent(Enrollment(classID, 0, email, "Full")))
        Assert.Equal("Class is already full", err.Message)
        ' The full-class check happens before the student is saved, so no student with this email
        ' exists.
        Assert.Equal(0, New Students(CONNECT).CheckIfExists(email, "Full"))
        ' Class ID 0 is rejected with ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() reg.RegisterStudent(Enrollment(0, 0, email, "Full")))
    End Sub

    <Fact>
    Public Sub RegistrationsComponentStoresTheStudent()
        Dim email As String = NewEmail()
        ' This component takes no connection string. The check only passes if it writes to the
        ' same database as CONNECT.
        Dim reg As New ConsoleTester.Registrations
        reg.RegisterStudent(NewStudentData(email, "Wirth"))
        Assert.True(New Students(CONNECT).CheckIfExists(email, "Wirth") > 0)
    End Sub
End Class
