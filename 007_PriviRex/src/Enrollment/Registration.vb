Option Explicit On 

Imports System.EnterpriseServices
Imports PriviRex.Schedule

Namespace PriviRex.Enrollment
    ''' <summary>
    ''' Coordinates one enrollment: it checks capacity, finds or creates the student, prices the
    ''' class and records it. It holds only a connection string and builds Classes and Students from
    ''' it.
    ''' </summary>
    Public Class Registration
        Private strConnect As String

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal connect As String)
            strConnect = connect
        End Sub

        ''' <summary>
        ''' Only the first enrollment row and its first student child row are used. Capacity is
        ''' checked before any student is saved, so a full class never creates a student record.
        ''' </summary>
        Public Function RegisterStudent(ByVal enroll As EnrollmentData) As Integer
            Dim scheduleClasses As New PriviRex.Schedule.Classes(strConnect)
            Dim studentID As Integer
            Dim studentSvc As Students
            Dim studentRows() As DataRow
            Dim contactInfoRows() As DataRow
            Dim newStudentData As StudentData
            Dim drEnroll, drStudent As DataRow
            Dim drNewStudent As DataRow
            Dim email, lname As String
            Dim classID As Integer
            Dim cost As Decimal
            Dim enrollmentID As Integer

            If enroll Is Nothing Then
                Throw New System.ArgumentNullException("No enrollment data found")
            End If

            'Check to make sure the class is not already overbooked
            drEnroll = enroll.EnrollmentTable.Rows(0)
            classID = Convert.ToInt32(drEnroll("ClassID"))
            If classID = 0 Then
                Throw New System.ArgumentOutOfRangeException("Must provide a classID")
            End If

            If scheduleClasses.IsFull(classID) Then
                Throw New System.Exception("Class is already full")
            End If

            'First we need to see if the student has already been created
            'Let's see if we have the student already in our database.
            Try
                ' Any failure in this block is rethrown with the original as the inner exception.
                ' That includes a missing child row, missing contact info or a database error.
                studentRows = drEnroll.GetChildRows("Enrollment_Student")
                drStudent = studentRows(0)
                studentID = Convert.ToInt32(drStudent("StudentID"))

                ' An ID of 0 means the caller did not identify the student, so the student is
                ' matched by email and last name.
                If studentID = 0 Then
                    contactInfoRows = drStudent.GetChildRows("Student_ContactInfo")
                    email = contactInfoRows(0)("Email").ToString
                    lname = drStudent("LName").ToString
                    'Case 1: Student is passed through with a zero for the ID
                    'We need to check if the student already exists...
                    'Does the student already exist?
                    studentSvc = New Students(strConnect)
                    studentID = studentSvc.CheckIfExists(email, lname)

                    'Case 1a: Student already exists.  OK, let's get that studentID
                    'No need to do anything.  StudentID is already returned from check function
                    'Case 1b: Student does not exist.  Need to add this new student
                    'to the database and return the studentID
                    If studentID = 0 Then
                        newStudentData = New StudentData()
                        drNewStudent = newStudentData.StudentTable.NewRow()

                        With drNewStudent
                            .Item("FName") = drStudent("FName")
                            .Item("LName") = lname
                            .Item("Organization") = drStudent("Organization")
                            .Item("Email") = email
                            .Item("Address") = contactInfoRows(0)("Address")
                            .Item("City") = contactInfoRows(0)("City")
                            .Item("State") = contactInfoRows(0)("State")
                            .Item("ZipCode") = contactInfoRows(0)("ZipCode")
                            .Item("Phone") = contactInfoRows(0)("Phone")

                        End With
                        newStudentData.StudentTable.Rows.Add(drNewStudent)

                        'Save the student and get the returned ID
                        studentID = studentSvc.Save(newStudentData)
                    End If

                    ' Written back because AddEnrollment reads StudentID from this same child row.
                    drStudent("StudentID") = studentID
                End If
            Catch e As Exception
                Dim newEx As New System.Exception("Student could not be validated or saved. ", e)
                Throw newEx
            End Try

            'Calculate the cost and pass to the database
            Try
                ' The price is always computed as a Web registration, so every enrollment here
                ' gets the 10% discount. Cost is stored on the row because AddEnrollment reads it
                ' from there.
                cost = Convert.ToDecimal(scheduleClasses.CalcCost(classID, RegistrationType.Web))
                drEnroll("Cost") = cost

                'Add the enrollment to the database
                enrollmentID = scheduleClasses.AddEnrollment(enroll)

                'Return the enrollmentID
                Return enrollmentID
            Catch e As Exception
                ' Failures from AddEnrollment are also wrapped with this message.
                Dim newEx As New System.Exception("Could not calculate the cost.", e)
                Throw newEx
            End Try

        End Function
    End Class

End Namespace
