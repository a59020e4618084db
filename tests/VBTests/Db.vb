' Rows the component tests make for themselves, through the components' own Save methods.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share one database whose rows persist, so the assembly setting above runs tests one at
''' a time. Each helper also makes values unique to the test.
''' </summary>
Public Module Db
    Public Const CONNECT As String = "Data Source=127.0.0.1,14330;Initial Catalog=enrollment;User ID=sa;Password=stand-in"

    ''' <summary>
    ''' Saves one class through Classes.Save and returns Save's result, which the tests use as the
    ''' class ID. For daysOut 10 the row gets CourseNum "C-10" and a ClassDate of today plus 10 days
    ''' at 9:00. The random 8-character description keeps each class distinct.
    ''' </summary>
    Public Function NewClass(ByVal capacity As Integer, ByVal cost As Integer, ByVal locID As Integer, _
            ByVal vendorID As Integer, ByVal daysOut As Integer) As Integer
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("Class")
        For Each name As String In New String() {"Description", "CourseNum", "StartTime", "Syllabus", "Product", "Instructor", "InstructorEmail"}
            dt.Columns.Add(name, GetType(String))
        Next
        For Each name As String In New String() {"LocID", "VendorID", "Cost", "Capacity"}
            dt.Columns.Add(name, GetType(Integer))
        Next
        dt.Columns.Add("ClassDate", GetType(DateTime))
        ' Days is a Byte column, so the 3 is converted to match. The page test later shows it as
        ' "3 days".
        dt.Columns.Add("Days", GetType(Byte))
        dt.Rows.Add("Course " & Guid.NewGuid().ToString("N").Substring(0, 8), "C-" & daysOut, "9:00 AM", _
            "http://syllabus.example/c", "Product X", "Ina Structor", "ina@example.test", _
            locID, vendorID, cost, capacity, DateTime.Today.AddDays(daysOut).AddHours(9), CByte(3))
        Return New PriviRex.Schedule.Classes(CONNECT).Save(ds)
    End Function

    ''' <summary>
    ''' Builds one student row with no password. Tests then log in with the email as the password.
    ''' </summary>
    Public Function NewStudentData(ByVal email As String, ByVal lastName As String) As StudentData
        Dim sd As New StudentData
        Dim dr As DataRow = sd.StudentTable.NewRow()
        dr("FName") = "Pat"
        dr("LName") = lastName
        dr("Organization") = "Org"
        dr("Email") = email
        dr("City") = "Omaha"
        sd.StudentTable.Rows.Add(dr)
        Return sd
    End Function

    ''' <summary>
    ''' A new GUID per call keeps emails unique even though rows from earlier runs remain in the
    ''' database.
    ''' </summary>
    Public Function NewEmail() As String
        Return Guid.NewGuid().ToString("N") & "@example.test"
    End Function

    ''' <summary>
    ''' Builds one enrollment row, one Student row and one ContactInfo row. Each child copies its
    ''' parent's Enroll_Id or Student_Id after the parent is added, so the nested rows link. A
    ''' studentID of 0 leaves finding or saving the student to the registration code, and Cost
    ''' starts at 0 for that code to fill.
    ''' </summary>
    Public Function Enrollment(ByVal classID As Integer, ByVal studentID As Integer, ByVal email As String, _
            ByVal lastName As String) As EnrollmentData
        Dim ed As New EnrollmentData
        Dim drEnroll As DataRow = ed.EnrollmentTable.NewRow()
        drEnroll("ClassID") = classID
        drEnroll("WebEnroll") = "Y"
        drEnroll("PaymentType") = "Card"
        drEnroll("Cost") = 0D
        ed.EnrollmentTable.Rows.Add(drEnroll)
        Dim drStudent As DataRow = ed.Tables("Student").NewRow()
        drStudent("Enroll_Id") = drEnroll("Enroll_Id")
        drStudent("StudentID") = studentID
        drStudent("FName") = "Pat"
        drStudent("LName") = lastName
        drStudent("Organization") = "Org"
        ed.Tables("Student").Rows.Add(drStudent)
        Dim drContact As DataRow = ed.Tables("ContactInfo").NewRow()
        drContact("Student_Id") = drStudent("Student_Id")
        drContact("Email") = email
        drContact("City") = "Omaha"
        ed.Tables("ContactInfo").Rows.Add(drContact)
        Return ed
    End Function
End Module
