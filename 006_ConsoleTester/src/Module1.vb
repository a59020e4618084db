Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports PriviRex

Module Module1

    Sub Main()
        Dim sdt As New StudentData
        Dim IRegistration As ITalrevexRegistrations
        ' The "queue:/new:" moniker returns a recorder, not the live object, so the next call is
        ' recorded as a message and runs later on the server. Any failure there is never seen
        ' here.
        IRegistration = Marshal.BindToMoniker("queue:/new:PriviRex.Registrations")
        IRegistration.RegisterStudent(sdt)
        ' Releasing the recorder is what hands the recorded call to the queue, rather than leaving
        ' it until finalization.
        Marshal.ReleaseComObject(IRegistration)
        Dim conStr As String
        Dim cls As Schedule.Classes

        conStr = "data source=dbserver.example;initial catalog=enrollment;user id=sa"
        cls = New Schedule.Classes(conStr)

        Try
            sdt.WriteXml(Console.Out)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Console.ReadLine()

    End Sub

    Sub identity()
        Dim ds As New DataSet
        Dim con As New SqlConnection("database=pubs;server=dbserver.example;uid=sa")
        Dim da As New SqlDataAdapter("select * from Teams", con)
        Dim cmd As New SqlCommand

        cmd.CommandText = "usp_AddTeam"
        cmd.Connection = con
        cmd.CommandType = CommandType.StoredProcedure

        Dim p As SqlParameter
        p = New SqlParameter("@Name", SqlDbType.VarChar)
        p.Size = 100
        p.SourceColumn = "Name"
        cmd.Parameters.Add(p)

        Dim o As SqlParameter
        ' The direction, not the name, makes this the procedure's return value. Through
        ' SourceColumn, Update writes it back into the new row's TeamID.
        o = New SqlParameter("RETURN", SqlDbType.Int)
        o.Direction = ParameterDirection.ReturnValue
        o.SourceColumn = "TeamID"
        cmd.Parameters.Add(o)

        da.InsertCommand = cmd
        ' Fill opens and closes the connection itself and loads the Teams schema, which supplies
        ' the Name column used below.
        da.Fill(ds)

        ds.WriteXml(Console.Out)

        Dim r As DataRow
        r = ds.Tables(0).NewRow
        r("Name") = "Cubs"
        ds.Tables(0).Rows.Add(r)

        Try
            ' Only the added "Cubs" row is pending, so Update runs usp_AddTeam once, binding @Name
            ' from that row.
            da.Update(ds)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ds.WriteXml(Console.Out)
    End Sub

    Sub GetPhoto()
        Dim InstructorId As Integer = 2

        Dim constr As String = "data source=dbserver.example;initial catalog=enrollment;user id=sa"
        Dim con As New SqlConnection(constr)
        Dim cmd As New SqlCommand("usp_GetPhoto", con)
        cmd.Parameters.Add(New SqlParameter("@InsID", SqlDbType.Int))
        cmd.Parameters("@InsID").Value = InstructorId
        cmd.CommandType = CommandType.StoredProcedure
        con.Open()
        Dim rdr As SqlDataReader
        rdr = cmd.ExecuteReader
        Dim photoArray() As Byte
        ' With several rows, the last non-null value wins. With no rows, or only nulls, photoArray
        ' stays Nothing and the routine exits before touching the file.
        While rdr.Read
            If Not rdr.IsDBNull(0) Then photoArray = CType(rdr.GetValue(0), Byte())
        End While
        rdr.Close()
        con.Close()
        If photoArray Is Nothing Then Exit Sub

        ' FileMode.Create overwrites any existing file.
        Dim fs As New FileStream("c:\photo.jpg", FileMode.Create, _
         FileAccess.Write, FileShare.None)
        Dim bws As New BinaryWriter(fs)
        bws.Write(photoArray)
        bws.Close()
        fs.Close()
    End Sub

    Sub PutPhoto()
        Dim InstructorId As Integer = 3
        Dim fs As FileStream
        Dim reader As BinaryReader
        Dim photoArray() As Byte
        Dim constr As String = "data source=dbserver.example;initial catalog=enrollment;user id=sa"
        Dim con As New SqlConnection(constr)
        Try
            fs = New FileStream("c:\instructor.jpg", FileMode.Open, FileAccess.Read, FileShare.None)
            reader = New BinaryReader(fs)
            ' CInt throws an OverflowException for files longer than Integer.MaxValue bytes.
            photoArray = reader.ReadBytes(CInt(fs.Length))
            reader.Close()
            fs.Close()
        Catch ioe As IOException
            If Not fs Is Nothing Then fs.Close()
            ' Only the message survives; the original IOException is not kept as an inner
            ' exception.
            Throw New Exception("Error reading file : " & ioe.Message)
        End Try
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("usp_SavePhoto", con)
            cmd.Parameters.Add(New SqlParameter("@InsID", SqlDbType.Int))
            cmd.Parameters("@InsID").Value = InstructorId
            cmd.Parameters.Add(New SqlParameter("@likeness", SqlDbType.Image))
            cmd.Parameters("@likeness").Value = photoArray
            cmd.CommandType = CommandType.StoredProcedure
            con.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("Database Error: " & ex.Message)
        Finally
            If Not con Is Nothing Then
                con.Close()
            End If
        End Try
    End Sub
End Module

''' <summary>
''' RegisterStudent lets only callers in the Sales role through. It reads the connection string from
''' the SQLConnect app setting and hands the student to Students.Save.
''' </summary>
<EnterpriseServices.SecureMethod()> _
Public Class Registrations
    Inherits EnterpriseServices.ServicedComponent
    Implements ITalrevexRegistrations

    <SecurityRole("Sales"), SecureMethod()> _
    Public Sub RegisterStudent(ByVal student As PriviRex.StudentData) Implements ITalrevexRegistrations.RegisterStudent
        Dim studentSvc As New PriviRex.Enrollment.Students(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
        studentSvc.Save(student)
    End Sub
End Class

''' <summary>
''' A queued interface may only have calls with no return value and ByVal inputs, which is why
''' RegisterStudent is a Sub.
''' </summary>
<InterfaceQueuing(True)> _
Public Interface ITalrevexRegistrations
    Sub RegisterStudent(ByVal student As StudentData)
End Interface
