' Reads and writes student records through SQL Server stored procedures, all over one
' SqlConnection built from the connection string given to a constructor. Lookups fill typed
' DataSets through SqlDataAdapter. Commands that return a status or an ID open the shared
' connection, run, and close it in a Finally block. Registration calls CheckIfExists and then Save
' to find or create a student before an enrollment is added. Only the constructors that take a
' connection string create cnSQL.
Option Explicit On 

Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports PriviRex.Schedule

Namespace PriviRex.Enrollment
    ''' <summary>
    ''' AutoDual exposes the public members to COM clients through a generated dual interface, so
    ''' changing or reordering public members changes that interface.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)> Public Class Students
        ''' <summary>
        ''' Every method shares this connection and leaves it closed, because SqlConnection.Open
        ''' throws on a connection that is already open.
        ''' </summary>
        Private cnSQL As SqlConnection
        Private strConnect As String

        Public Sub New()
            MyBase.New()

        End Sub

        ''' <summary>
        ''' Leaves cnSQL as Nothing, and the debug flag is not stored.
        ''' </summary>
        Public Sub New(ByVal debug As Boolean)

        End Sub

        Public Sub New(ByVal connect As String)
            strConnect = connect
            cnSQL = New SqlConnection(strConnect)
        End Sub

        Public Sub New(ByVal connect As String, ByVal debug As Boolean)
            strConnect = connect
            cnSQL = New SqlConnection(strConnect)

        End Sub

        ''' <summary>
        ''' Loads the rows that usp_GetTranscript returns into ClassTable. Fill opens and closes a
        ''' closed connection itself, so no explicit Open is needed.
        ''' </summary>
        Public Function GetTranscript(ByVal studentID As Integer) As TranscriptData
            Dim transcript As New TranscriptData
            Dim daCourse As SqlDataAdapter
            Dim param As SqlParameter

            If studentID <= 0 Then
                Throw New System.ArgumentOutOfRangeException("StudentID cannot be less than or equal to 0")
            End If

            'Select All the classes the student has taken
            daCourse = New SqlDataAdapter("usp_GetTranscript", cnSQL)
            daCourse.SelectCommand.CommandType = CommandType.StoredProcedure

            'Set up the parameters
            param = daCourse.SelectCommand.Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
            param.Value = studentID

            ' AddWithKey adds result columns the typed table lacks, together with primary key
            ' information, instead of dropping them.
            daCourse.MissingSchemaAction = MissingSchemaAction.AddWithKey
            daCourse.Fill(transcript, transcript.ClassTable.TableName)

            GetTranscript = transcript
        End Function
        ''' <summary>
        ''' An email and password pair with no match leaves StudentTable empty rather than throwing,
        ''' so callers must check the row count.
        ''' </summary>
        Public Function Login(ByVal email As String, ByVal pwd As String) As StudentData
            Dim studentInfo As New StudentData
            Dim adp As SqlDataAdapter
            Dim param As SqlParameter

            ' Or evaluates both sides, so a Nothing argument throws NullReferenceException here,
            ' and only an empty string reaches the ArgumentNullException.
            If email.Length = 0 Or pwd.Length = 0 Then
                Throw New System.ArgumentNullException("Must supply email address and password")
            End If

            adp = New SqlDataAdapter("usp_LoginStudent", cnSQL)
            adp.SelectCommand.CommandType = CommandType.StoredProcedure

            'Set up the parameters
            param = adp.SelectCommand.Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar))
            param.Value = email

            param = adp.SelectCommand.Parameters.Add(New SqlParameter("@Pwd", SqlDbType.NVarChar))
            param.Value = pwd

            adp.MissingSchemaAction = MissingSchemaAction.AddWithKey
            adp.Fill(studentInfo, studentInfo.StudentTable.TableName)

            Return studentInfo
        End Function

        ''' <summary>
        ''' True when usp_ChangePass found the student with this email and old password and set the
        ''' new one.
        ''' </summary>
        Public Function ChangePass(ByVal email As String, ByVal oldPwd As String, ByVal newPwd As String) As Boolean
            Dim cmdPass As SqlCommand
            Dim retVal As SqlParameter

            cmdPass = New SqlCommand("usp_ChangePass", cnSQL)
            With cmdPass
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar))
                .Parameters("@Email").Value = email
                .Parameters.Add(New SqlParameter("@OldPwd", SqlDbType.NVarChar))
                .Parameters("@OldPwd").Value = oldPwd
                .Parameters.Add(New SqlParameter("@NewPwd", SqlDbType.NVarChar))
                .Parameters("@NewPwd").Value = newPwd
            End With

            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdPass.Parameters.Add(retVal)

            ' Opened just before Try so that Finally closes it even when ExecuteNonQuery throws.
            cnSQL.Open()
            Try
                cmdPass.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            ' The ReturnValue parameter is filled only after execution, and any code other than 1,
            ' for example 0, gives False.
            Return CInt(retVal.Value) = 1
        End Function
        ''' <summary>
        ''' Loads one student through usp_GetStudent. An unknown ID gives an empty table, and IDs of
        ''' 0 or less are refused before any database call.
        ''' </summary>
        Public Function GetStudent(ByVal studentID As Integer) As StudentData
            Dim studentInfo As New StudentData
            Dim daStudent As SqlDataAdapter
            Dim param As SqlParameter

            If studentID <= 0 Then
                Throw New System.ArgumentOutOfRangeException("StudentID cannot be less than or equal to 0")
            End If

            daStudent = New SqlDataAdapter("usp_GetStudent", cnSQL)
            daStudent.SelectCommand.CommandType = CommandType.StoredProcedure

            'Set up the parameters
            param = daStudent.SelectCommand.Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
            param.Value = studentID

            daStudent.MissingSchemaAction = MissingSchemaAction.AddWithKey
            daStudent.Fill(studentInfo, studentInfo.StudentTable.TableName)

            GetStudent = studentInfo
        End Function

        ''' <summary>
        ''' Sends only the first StudentTable row to usp_SaveStudent and returns the procedure's
        ''' return code, which Registration takes as a new student's ID. A table with no rows throws
        ''' when Rows(0) is read.
        ''' </summary>
        Public Function Save(ByVal student As StudentData) As Integer
            Dim retVal As SqlParameter
            Dim cmdUpdate As SqlCommand

            If student Is Nothing Then
                Throw New System.ArgumentNullException("No data found!")
            End If

            cmdUpdate = New SqlCommand("usp_SaveStudent", cnSQL)
            With cmdUpdate
                .CommandType = CommandType.StoredProcedure
                'Add the @StudentID parameter
                .Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
                .Parameters("@StudentID").Value = student.StudentTable.Rows(0)("StudentID")

                'Add the @FName parameter
                .Parameters.Add(New SqlParameter("@FName", SqlDbType.NVarChar))
                .Parameters("@FName").Value = student.StudentTable.Rows(0)("FName")

                'Add the @LName parameter
                .Parameters.Add(New SqlParameter("@LName", SqlDbType.NVarChar))
                .Parameters("@LName").Value = student.StudentTable.Rows(0)("LName")

                'Add the @Company parameter
                .Parameters.Add(New SqlParameter("@Company", SqlDbType.NVarChar))
                ' The procedure names this field @Company, while the column is Organization.
                .Parameters("@Company").Value = student.StudentTable.Rows(0)("Organization")

                'Add the @Email parameter
                .Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar))
                .Parameters("@Email").Value = student.StudentTable.Rows(0)("Email")

                'Add the @Address parameter
                .Parameters.Add(New SqlParameter("@Address", SqlDbType.NVarChar))
                .Parameters("@Address").Value = student.StudentTable.Rows(0)("Address")

                'Add the @City parameter
                .Parameters.Add(New SqlParameter("@City", SqlDbType.NVarChar))
                .Parameters("@City").Value = student.StudentTable.Rows(0)("City")

                'Add the @State parameter
                .Parameters.Add(New SqlParameter("@State", SqlDbType.NVarChar))
                .Parameters("@State").Value = student.StudentTable.Rows(0)("State")

                'Add the @ZipCode parameter
                .Parameters.Add(New SqlParameter("@ZipCode", SqlDbType.NVarChar))
                .Parameters("@ZipCode").Value = student.StudentTable.Rows(0)("ZipCode")

                'Add the @Phone parameter
                .Parameters.Add(New SqlParameter("@Phone", SqlDbType.NVarChar))
                .Parameters("@Phone").Value = student.StudentTable.Rows(0)("Phone")


            End With

            'Return the @ID parameter
            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdUpdate.Parameters.Add(retVal)

            cnSQL.Open()
            Try
                cmdUpdate.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            Return retVal.Value

        End Function

        Public Function CheckIfExists(ByVal email As String, ByVal lastName As String) As Integer

            If email.Length = 0 Or lastName.Length = 0 Then
                Throw New System.ArgumentNullException("Must supply email address and last name")
            End If

            Dim cmdExists As New SqlCommand("usp_StudentExists", cnSQL)
            With cmdExists
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@LName", SqlDbType.NVarChar))
                .Parameters("@LName").Value = lastName
                .Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar))
                .Parameters("@Email").Value = email
                .Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
                ' This parameter is output only, so no value is set here. After execution it holds
                ' DBNull when nothing matched.
                .Parameters("@StudentID").Direction = ParameterDirection.Output
            End With

            cnSQL.Open()
            Try
                cmdExists.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            If cmdExists.Parameters("@StudentID").Value Is DBNull.Value Then
                Return 0
            Else
                Return CInt(cmdExists.Parameters("@StudentID").Value)
            End If
        End Function

        Public Function ClassesTaken(ByVal studentID As Integer) As Integer
            Dim totClasses As Integer
            Dim cmdClasses As SqlCommand

            If studentID <= 0 Then
                Throw New System.ArgumentOutOfRangeException("StudentID must be greater than 0")
            End If

            cmdClasses = New SqlCommand("usp_GetClasses", cnSQL)
            With cmdClasses
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
                .Parameters("@StudentID").Value = studentID
            End With

            cnSQL.Open()
            Try
                ' ExecuteScalar gives Nothing for an empty result, which CType turns into 0. A
                ' DBNull value cannot convert and throws InvalidCastException.
                totClasses = CType(cmdClasses.ExecuteScalar(), Integer)
            Finally
                cnSQL.Close()
            End Try

            Return totClasses
        End Function
    End Class
End Namespace
