' Manages class offerings through SQL Server stored procedures over one shared SqlConnection. It
' saves a class and announces it through the OfferingsEvents COM+ event class, checks capacity,
' prices a registration, records an enrollment and reads a schedule. Registration calls IsFull and
' then CalcCost, writes the cost into the enrollment row, and only then calls AddEnrollment, which
' reads that cost back. Only the connection-string constructors create cnSQL.
Option Explicit On 

Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Namespace PriviRex.Schedule
    <ClassInterface(ClassInterfaceType.AutoDual)> Public Class Classes
        ''' <summary>
        ''' Every method leaves this connection closed, because SqlConnection.Open throws on a
        ''' connection that is already open.
        ''' </summary>
        Private cnSQL As SqlConnection
        Private strConnect As String

        Public Sub New()
            MyBase.New()

        End Sub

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
        ''' Stores the first row of the first table as a class through usp_SaveClass, one parameter
        ''' for each of the row's columns, and publishes NewClass with the new ClassID.
        ''' </summary>
        Public Function Save(ByVal courseData As System.Data.DataSet) As Integer
            Dim classID As Integer
            Dim location As Integer
            Dim cmdSave As SqlCommand
            Dim drClass As DataRow
            Dim col As DataColumn
            Dim retVal As SqlParameter

            If courseData Is Nothing Then
                Throw New System.ArgumentNullException("No data found!")
            End If

            drClass = courseData.Tables(0).Rows(0)
            cmdSave = New SqlCommand("usp_SaveClass", cnSQL)
            cmdSave.CommandType = CommandType.StoredProcedure
            ' Each column becomes a parameter named "@" plus the column name, with its type
            ' inferred from the row value; for example, LocID becomes @LocID. usp_SaveClass must
            ' declare a parameter for every column.
            For Each col In courseData.Tables(0).Columns
                cmdSave.Parameters.Add(New SqlParameter("@" & col.ColumnName, drClass(col)))
            Next

            'Return the new ClassID
            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdSave.Parameters.Add(retVal)

            cnSQL.Open()
            Try
                cmdSave.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            classID = CInt(retVal.Value)
            ' A LocID column is required, and the event carries it as the location.
            location = CInt(drClass("LocID"))
            ' Calling NewClass on the COM+ event class delivers the call to its subscribers, after
            ' the save has finished and the connection is closed.
            Dim te As New OfferingsEvents()
            te.NewClass(classID, location)

            Return classID
        End Function
        ''' <summary>
        ''' True only when usp_IsFull returns 1; any other code means the class can still take
        ''' students.
        ''' </summary>
        Public Function IsFull(ByVal classID As Integer) As Boolean
            Dim cmdFull As SqlCommand
            Dim retVal As SqlParameter

            cmdFull = New SqlCommand("usp_IsFull", cnSQL)
            With cmdFull
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@ClassID", SqlDbType.Int))
                .Parameters("@ClassID").Value = classID

            End With

            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdFull.Parameters.Add(retVal)

            ' Open sits inside Try, so a failed Open is wrapped too. The Catch closes the
            ' connection and rethrows with the same message and the original exception as inner.
            Try
                cnSQL.Open()
                cmdFull.ExecuteNonQuery()
                cnSQL.Close()
            Catch e As Exception
                cnSQL.Close()
                Throw New Exception(e.Message, e)
            End Try

            If CInt(retVal.Value) = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Applies a 10% discount only for Web; Phone and any other value pay the full price.
        ''' </summary>
        Public Function CalcCost(ByVal classID As Integer, ByVal regType As RegistrationType) As Double

            Dim cmdCalcCost As SqlCommand
            Dim retVal As SqlParameter
            Dim cost As Double
            Dim discount As Double

            If regType = PriviRex.Schedule.RegistrationType.Web Then
                discount = 0.1
            Else
                discount = 0
            End If

            cmdCalcCost = New SqlCommand("usp_CalcCost", cnSQL)
            With cmdCalcCost
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlParameter("@ClassID", SqlDbType.Int))
                .Parameters("@ClassID").Value = classID

            End With

            ' The price arrives as an integer return code, so it has no fractional part before the
            ' discount.
            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdCalcCost.Parameters.Add(retVal)

            cnSQL.Open()
            Try
                cmdCalcCost.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            cost = CType(retVal.Value, Double)

            ' Example: a price of 500 for Web gives a discount of 50 and a cost of 450; for Phone
            ' it stays 500.
            discount = discount * cost

            cost = cost - discount

            Return cost
        End Function

        ''' <summary>
        ''' Uses the first EnrollmentTable row and its first Enrollment_Student child, and returns
        ''' usp_AddEnrollment's return code as the enrollment ID.
        ''' </summary>
        Public Function AddEnrollment(ByVal enroll As EnrollmentData) As Integer
            Dim cmdEnroll As SqlCommand
            Dim drStudents() As DataRow
            Dim drEnroll As DataRow
            Dim retVal As SqlParameter
            Dim cost As Decimal
            Dim webEnroll As Boolean = False
            Dim classID, studentID As Integer

            If enroll Is Nothing Then
                Throw New System.ArgumentNullException("No data found!")
            End If

            drEnroll = enroll.EnrollmentTable.Rows(0)
            classID = CType(drEnroll("ClassID"), Integer)

            If drEnroll("WebEnroll") = "Y" Then
                webEnroll = True
            End If

            ' Cost must already be in the row; Registration writes it from CalcCost just before
            ' calling here.
            cost = CType(drEnroll("Cost"), Decimal)

            'Get the studentID from the StudentTable
            drStudents = drEnroll.GetChildRows("Enrollment_Student")
            ' By this point the StudentID must be a real ID; Registration first replaces a 0 with
            ' the found or newly saved ID.
            studentID = CType(drStudents(0)("StudentID"), Integer)

            'Call the sproc to add the student
            'Set up the sproc
            cmdEnroll = New SqlCommand("usp_AddEnrollment", cnSQL)
            With cmdEnroll
                .CommandType = CommandType.StoredProcedure

                'Add the @Cost parameter
                .Parameters.Add(New SqlParameter("@Cost", SqlDbType.Money))
                .Parameters("@Cost").Value = cost

                'Add the @ClassID parameter
                .Parameters.Add(New SqlParameter("@ClassID", SqlDbType.Int))
                .Parameters("@ClassID").Value = classID

                'Add the @StudentID parameter
                .Parameters.Add(New SqlParameter("@StudentID", SqlDbType.Int))
                .Parameters("@StudentID").Value = studentID

                'Add the @WebEnroll parameter
                .Parameters.Add(New SqlParameter("@WebEnroll", SqlDbType.Bit))
                .Parameters("@WebEnroll").Value = webEnroll

            End With

            'Return the @ID parameter
            retVal = New SqlParameter("RETURN", SqlDbType.Int)
            retVal.Direction = ParameterDirection.ReturnValue
            cmdEnroll.Parameters.Add(retVal)

            cnSQL.Open()
            Try
                cmdEnroll.ExecuteNonQuery()
            Finally
                cnSQL.Close()
            End Try

            Return retVal.Value
        End Function

        Public Function GetSchedule(ByVal locID As Integer, ByVal vendorID As Integer, Optional ByVal daysOut As Byte = 30) As ScheduleData
            Dim schedule As New ScheduleData
            Dim daCalendar As SqlDataAdapter
            Dim drCriteria As DataRow
            Dim param As SqlParameter
            Dim location, vendor As String

            'We need to set up the stored procadure.  Import the SqlDb to get this to work
            daCalendar = New SqlDataAdapter("usp_GetSchedule", cnSQL)
            daCalendar.SelectCommand.CommandType = CommandType.StoredProcedure

            'Set the parameters.  Location, Vendor and when the schedule should refresh
            'Location
            param = daCalendar.SelectCommand.Parameters.Add(New SqlParameter("@LocID", SqlDbType.Int))
            param.Value = locID
            'Vendor
            param = daCalendar.SelectCommand.Parameters.Add(New SqlParameter("@VendorID", SqlDbType.Int))
            param.Value = vendorID
            'When the schedule should be retrieved by
            param = daCalendar.SelectCommand.Parameters.Add(New SqlParameter("@Advance", SqlDbType.Int))
            param.Value = daysOut
            daCalendar.MissingSchemaAction = MissingSchemaAction.AddWithKey
            daCalendar.Fill(schedule, schedule.OfferingsTable.TableName)

            'Adjust the criterea table with all we know about this schedule
            drCriteria = schedule.CriteriaTable.NewRow
            location = CStr(locID)
            vendor = CStr(vendorID)

            ' Example: locID 3, vendorID 7 and the default give QLocation "3", QVendor "7" and
            ' Advance 30.
            drCriteria("QLocation") = location
            drCriteria("QVendor") = vendor
            drCriteria("Advance") = daysOut
            schedule.CriteriaTable.Rows.Add(drCriteria)

            Return schedule
        End Function

    End Class

End Namespace
