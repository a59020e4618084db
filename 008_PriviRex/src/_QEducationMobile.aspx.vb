Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.MobileControls

''' <summary>
''' A multi-form mobile page that lets a user browse a vendor's class schedule by city, view a
''' transcript, and register the phone behind the HTTP_X_UP_SUBNO request header with an email and
''' password. On the first request it clears the session's Validated flag, shows frmMain, fills the
''' vendor and city lists, and tries to match the header to a student. The session values Validated
''' and StudentID are the shared state: FindSubNo and cmdVerify_Click set them, the menu handler
''' reads Validated to choose between registration and transcript, and GetTranscript reads
''' StudentID. Each data step catches its exceptions by switching to frmError with the message in
''' lblError.
''' </summary>
Public Class QEducationMobile
    Inherits System.Web.UI.MobileControls.MobilePage

    Protected WithEvents frmMain As System.Web.UI.MobileControls.Form
    Protected WithEvents lblWelcome As System.Web.UI.MobileControls.Label
    Protected WithEvents frmVendor As System.Web.UI.MobileControls.Form
    Protected WithEvents Label1 As System.Web.UI.MobileControls.Label
    Protected WithEvents lblError As System.Web.UI.MobileControls.Label
    Protected WithEvents cmdVerify As System.Web.UI.MobileControls.Command
    Protected WithEvents Register As System.Web.UI.MobileControls.PhoneCall
    Protected WithEvents cmdNext As System.Web.UI.MobileControls.Command
    Protected WithEvents frmTranscript As System.Web.UI.MobileControls.Form
    Protected WithEvents lstSelections As System.Web.UI.MobileControls.List
    Protected WithEvents cboVendor As System.Web.UI.MobileControls.SelectionList
    Protected WithEvents frmNewUser As System.Web.UI.MobileControls.Form
    Protected WithEvents olTranscript As System.Web.UI.MobileControls.ObjectList
    Protected WithEvents frmError As System.Web.UI.MobileControls.Form
    Protected WithEvents frmCity As System.Web.UI.MobileControls.Form
    Protected WithEvents Label4 As System.Web.UI.MobileControls.Label
    Protected WithEvents frmSchedule As System.Web.UI.MobileControls.Form
    Protected WithEvents cboLocation As System.Web.UI.MobileControls.SelectionList
    Protected WithEvents cmdHome As System.Web.UI.MobileControls.Command
    Protected WithEvents Label5 As System.Web.UI.MobileControls.Label
    Protected WithEvents lblQuery As System.Web.UI.MobileControls.Label
    Protected WithEvents frmRegister As System.Web.UI.MobileControls.Form
    Protected WithEvents Label6 As System.Web.UI.MobileControls.Label
    Protected WithEvents cmdGo As System.Web.UI.MobileControls.Command
    Protected WithEvents Label2 As System.Web.UI.MobileControls.Label
    Protected WithEvents cmdRegister As System.Web.UI.MobileControls.Command
    Protected WithEvents olClasses As System.Web.UI.MobileControls.ObjectList
    Protected WithEvents txtPwd As System.Web.UI.MobileControls.TextBox
    Protected WithEvents cmdCancel As System.Web.UI.MobileControls.Command
    Protected WithEvents txtEmail As System.Web.UI.MobileControls.TextBox

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' With AutoGenerateFields off, the object list shows only the fields added here plus the
        ' hidden myID field added at bind time. Each DataField must match a column name in the
        ' schedule's OfferingsTable, or binding fails.
        olClasses.AutoGenerateFields = False
        Dim c1(6) As ObjectListField

        c1(0) = New ObjectListField
        c1(0).DataField = "Description"
        c1(0).Title = "Class"
        olClasses.Fields.Add(c1(0))

        c1(1) = New ObjectListField
        c1(1).DataField = "ClassDate"
        c1(1).Title = "Date"
        olClasses.Fields.Add(c1(1))

        c1(2) = New ObjectListField
        c1(2).DataField = "CourseNum"
        c1(2).Title = "Course"
        olClasses.Fields.Add(c1(2))

        c1(3) = New ObjectListField
        c1(3).DataField = "Days"
        c1(3).Title = "Days"
        olClasses.Fields.Add(c1(3))

        c1(4) = New ObjectListField
        c1(4).DataField = "StartTime"
        c1(4).Title = "Time"
        olClasses.Fields.Add(c1(4))

        c1(5) = New ObjectListField
        c1(5).DataField = "Product"
        c1(5).Title = "Product"
        olClasses.Fields.Add(c1(5))

        ' The same pattern applies to the transcript list; these DataField names must match
        ' columns of the transcript's ClassTable.
        olTranscript.AutoGenerateFields = False
        Dim c2(4) As ObjectListField

        c2(0) = New ObjectListField
        c2(0).DataField = "CourseDesc"
        c2(0).Title = "Class"
        olTranscript.Fields.Add(c2(0))

        c2(1) = New ObjectListField
        c2(1).DataField = "Date"
        c2(1).Title = "Date"
        olTranscript.Fields.Add(c2(1))

        c2(2) = New ObjectListField
        c2(2).DataField = "CourseNum"
        c2(2).Title = "Course"
        olTranscript.Fields.Add(c2(2))

        c2(3) = New ObjectListField
        c2(3).DataField = "Instructor"
        c2(3).Title = "Instructor"
        olTranscript.Fields.Add(c2(3))

        c2(4) = New ObjectListField
        c2(4).DataField = "City"
        c2(4).Title = "City"
        olTranscript.Fields.Add(c2(4))

    End Sub


#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setup runs only on the first request, so postbacks neither re-query the lists nor reset
        ' Validated. The order matters: Validated is cleared before FindSubNo so that FindSubNo
        ' can set it true, and frmMain is set first so that LoadControls or FindSubNo can replace
        ' it with frmError or frmRegister.
        If Not IsPostBack Then
            Session("Validated") = False
            ActiveForm = frmMain
            LoadControls()
            FindSubNo()
        End If
    End Sub

    Private Sub LoadControls()

        ' One stored procedure call fills both lists from two result sets read through a single
        ' reader. The first set must hold Name and VendorID, and the second must hold City and
        ' LocID.
        Dim sqlConn As New sqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
        Dim sqlCmd As New SqlClient.sqlCommand("usp_GetSearch", sqlConn)
        Dim dr As SqlClient.SqlDataReader

        Try

            sqlConn.Open()
            sqlCmd.CommandType = CommandType.StoredProcedure

            dr = sqlCmd.ExecuteReader()
            With cboVendor
                .DataSource = dr
                .DataTextField = "Name"
                .DataValueField = "VendorID"
                .DataBind()
            End With
            ' This advances the reader to the second result set; without it the city list would
            ' bind against the vendor rows.
            dr.NextResult()

            With cboLocation
                .DataSource = dr
                .DataTextField = "City"
                .DataValueField = "LocID"
                .DataBind()
            End With

        Catch ex As Exception
            ActiveForm = frmError
            lblError.Text = "An error occurred: " & ex.Message

        Finally
            ' dr is still Nothing if opening or executing failed, so only a reader that was
            ' actually obtained gets closed. It is closed before its connection.
            If Not dr Is Nothing Then
                dr.Close()
            End If
            sqlConn.Close()
        End Try

    End Sub

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' This is the step from vendor choice to city choice; the Go command on the city form then
        ' shows the schedule.
        ActiveForm = frmCity
    End Sub

    Private Sub cmdGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGo.Click
        ' The schedule form is activated before loading, so a failure inside GetSchedule can still
        ' replace it with frmError.
        ActiveForm = frmSchedule
        GetSchedule()
    End Sub

    Private Sub GetSchedule()

        Dim dtm As ScheduleData

        ' The heading joins the two selected display texts, e.g. vendor "VendorA" and city "CityB"
        ' give "VendorA:CityB 30 days out".
        lblQuery.Text = cboVendor.Selection.Text & ":" & cboLocation.Selection.Text & " 30 days out"

        ' These values are the VendorID and LocID bound in LoadControls.
        Dim nVendor As Integer = CInt(cboVendor.Selection.Value)
        Dim nLocation As Integer = CInt(cboLocation.Selection.Value)

        Try
            Dim cl As New PriviRex.Schedule.Classes(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
            ' The arguments are location first, then vendor. The 30 matches the "30 days out"
            ' shown in the heading.
            dtm = cl.GetSchedule(nLocation, nVendor, 30)

            ' The computed column joins course number and date with a space, e.g. CourseNum "2310"
            ' and ClassDate "5/1" give "2310 5/1". Setting LabelField to it makes this the text of
            ' each list item. The field is hidden, so it does not repeat in the item's detail
            ' view.
            dtm.OfferingsTable.Columns.Add(New DataColumn("myID", GetType(String), "CourseNum + ' ' + ClassDate"))
            olClasses.DataSource = dtm.OfferingsTable.DefaultView

            Dim f As New ObjectListField
            f.DataField = "myID"
            f.Title = "ID"
            olClasses.Fields.Add(f)
            f.Visible = False
            olClasses.LabelField = "myID"
            olClasses.DataBind()

        Catch ex As Exception
            ActiveForm = frmError
            lblError.Text = "An error occurred: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' FindSubNo does nothing when the header is absent, leaving the user unvalidated. Otherwise
    ''' the stored procedure returns the full name as the scalar result, the student id as an output
    ''' parameter, and -1 as its return value when no student matches.
    ''' </summary>
    Private Sub FindSubNo()
        Dim subno As String
        Dim fullname As String
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlConn As SqlClient.SqlConnection

        If Not Request.ServerVariables.Get("HTTP_X_UP_SUBNO") Is Nothing Then
            subno = Request.ServerVariables.Get("HTTP_X_UP_SUBNO").toString

            sqlConn = New sqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
            sqlCmd = New sqlClient.sqlCommand("usp_CheckSubNo", sqlConn)

            Try
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@SubNo", SqlDbType.varchar))
                sqlCmd.Parameters(0).Value = subno
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@StudentID", SqlDbType.Int, 4, ParameterDirection.Output, False, 0, 0, Nothing, DataRowVersion.Default, Nothing))
                Dim returnvalue As New System.Data.SqlClient.SqlParameter("RETURN", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, 0, 0, Nothing, DataRowVersion.Default, Nothing)
                sqlCmd.Parameters.Add(returnvalue)

                sqlConn.Open()
                ' Output and return parameters are read only after ExecuteScalar completes, which
                ' is why they are checked after this call rather than before.
                fullname = CStr(sqlCmd.ExecuteScalar)
                sqlConn.Close()

                ' A return of -1 sends the user to the registration prompt. Any other value is
                ' treated as a match.
                If CInt(returnvalue.Value) = -1 Then
                    ActiveForm = frmRegister
                Else
                    lblWelcome.Text = "Welcome " & fullname
                    Session("Validated") = True
                    ' Index 1 is @StudentID because it was the second parameter added.
                    Session("StudentID") = sqlCmd.Parameters(1).Value
                End If

            Catch ex As Exception
                sqlConn.Close()
                lblError.Text = "An error occured: " & ex.Message
                ActiveForm = frmError
            End Try
        End If
    End Sub

    Private Sub lstSelections_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.MobileControls.ListCommandEventArgs) Handles lstSelections.ItemCommand

        ' The list item values "1" and "2" pick the schedule path and the transcript path. Any
        ' other value leaves the current form unchanged.
        Select Case e.ListItem.Value
            Case "1"
                ActiveForm = frmVendor
            Case "2"
                ' Only a validated session reaches the transcript; otherwise the user is asked to
                ' register first.
                If Convert.ToBoolean(Session("Validated")) = False Then
                    ActiveForm = frmRegister
                Else
                    ActiveForm = frmTranscript
                End If

        End Select

    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        ' The new-user form collects the email and password that cmdVerify_Click submits.
        ActiveForm = frmNewUser
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Cancel returns to the main menu without changing session state.
        ActiveForm = frmMain
    End Sub

    ''' <summary>
    ''' This handler links the header value to the entered email and password, using the same name,
    ''' output and return-value contract as usp_CheckSubNo in FindSubNo.
    ''' </summary>
    Private Sub cmdVerify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVerify.Click

        Dim sqlConn As New sqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
        Dim sqlCmd As New sqlClient.SqlCommand("usp_UpdateSubNo", sqlConn)

        Try
            Dim subno As String = Request.ServerVariables.Get("HTTP_X_UP_SUBNO").toString

            sqlCmd.CommandType = CommandType.StoredProcedure

            sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@SubNo", SqlDbType.varchar))
            sqlCmd.Parameters(0).Value = subno
            sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@Email", SqlDbType.varchar))
            sqlCmd.Parameters(1).Value = txtEmail.Text
            sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@Pwd", SqlDbType.varchar))
            sqlCmd.Parameters(2).Value = txtPwd.Text
            sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@StudentID", SqlDbType.Int, 4, ParameterDirection.Output, False, 0, 0, Nothing, DataRowVersion.Default, Nothing))
            Dim returnvalue As New System.Data.SqlClient.SqlParameter("RETURN", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, 0, 0, Nothing, DataRowVersion.Default, Nothing)
            sqlCmd.Parameters.Add(returnvalue)

            sqlConn.Open()
            Dim fullname As String = CStr(sqlCmd.ExecuteScalar)
            sqlConn.Close()

            ' A return of -1 is reported as a failed update. Any other value validates the session
            ' just as a header match does on the first load.
            If CInt(returnvalue.Value) = -1 Then
                lblError.Text = "Could not update database"
                ActiveForm = frmError
            Else
                lblWelcome.Text = "Welcome " & fullname
                Session("Validated") = True
                ' Here @StudentID is at index 3, because three input parameters were added before
                ' it.
                Session("StudentID") = sqlCmd.Parameters(3).Value
                ActiveForm = frmMain
            End If

        Catch ex As Exception
            sqlConn.Close()
            lblError.Text = "An error occured: " & ex.Message
            ActiveForm = frmError
        End Try

    End Sub

    Private Sub cmdHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHome.Click
        ActiveForm = frmMain
    End Sub

    ''' <summary>
    ''' The transcript is looked up by the StudentID stored in session by FindSubNo or
    ''' cmdVerify_Click.
    ''' </summary>
    Private Sub GetTranscript()

        Dim dt As TranscriptData

        Try
            Dim st As New PriviRex.Enrollment.Students(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect").ToString)
            dt = st.GetTranscript(CInt(Session("StudentID")))
            ' The item label joins CourseNum and Date, e.g. "2310 5/1", and is hidden from the
            ' detail fields as on the schedule list.
            dt.ClassTable.Columns.Add(New DataColumn("myID", GetType(String), "CourseNum + ' ' + Date"))

            Dim f As New ObjectListField
            f.DataField = "myID"
            f.Title = "ID"
            olTranscript.Fields.Add(f)
            f.Visible = False
            olTranscript.LabelField = "myID"

            olTranscript.DataSource = dt.ClassTable.DefaultView
            olTranscript.DataBind()
        Catch ex As Exception
            lblError.Text = "An error occurred retrieving the transcript: " & ex.Message
            ActiveForm = frmError
        End Try


    End Sub

    ''' <summary>
    ''' The transcript loads on each activation of its form, so every visit re-queries the data for
    ''' the current StudentID.
    ''' </summary>
    Private Sub frmTranscript_Activate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles frmTranscript.Activate
        GetTranscript()
    End Sub
End Class
