Imports System.Web.Security

Public Class studentprofile
    Inherits System.Web.UI.Page

    Protected WithEvents ValidationSummary As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents txtLName As System.Web.UI.WebControls.TextBox
    Protected WithEvents EmailValidator As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFName As System.Web.UI.WebControls.TextBox
    Protected WithEvents EmailAtValidator As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZip As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtState As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtOrg As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMessage As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LNameValidator As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ZipValidator As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents PhoneValidator As System.Web.UI.WebControls.RegularExpressionValidator

    ''' <summary>
    ''' These are set in Page_Load just before DataBind, so the page's binding expressions can read
    ''' them. They are filled only on the first request, not on postbacks.
    ''' </summary>
    Protected mdsStud As StudentData
    Protected mdrStud As DataRow


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    Private Sub InitializeComponent()

    End Sub
    Protected Sub Page_Init(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim stud As Enrollment.Students
        Dim Conn As String
        If Not IsPostBack Then
            ' Edit mode needs both an authenticated user and a StudentID in the session. Otherwise
            ' the page falls back to a blank registration form.
            If Context.User.Identity.IsAuthenticated And Not Session("StudentID") Is Nothing Then
                Conn = System.Configuration.ConfigurationSettings.AppSettings("SQLConnect").ToString
                stud = New Enrollment.Students(Conn)
                mdsStud = stud.GetStudent(CType(Session("StudentID"), Integer))
                ' Assumes GetStudent returned at least one row. Rows(0) throws if the result is
                ' empty.
                mdrStud = mdsStud.StudentTable.Rows(0)
                txtMessage.InnerText = "Profile for " & Session("StudentName")

            Else
                mdsStud = New StudentData()
                ' NewRow gives a detached row with the table's columns. It is never added to the
                ' table and serves only as an empty binding source.
                mdrStud = mdsStud.StudentTable.NewRow()
                txtMessage.InnerText = "To become a registered user enter your info and click Save."

            End If
            ' Binding happens only on the first request. Postbacks therefore do not overwrite what
            ' the user typed.
            Me.DataBind()
        End If
    End Sub

    Protected Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim studDs As StudentData
        Dim newStudDrow As System.Data.DataRow
        Dim saveVal As Integer
        Dim strConn As String
        Dim studentObj As Enrollment.Students

        ' IsValid reflects the page's required-field and regular-expression validators. If any of
        ' them fails, nothing is saved.
        If Not IsValid Then
            Exit Sub
        End If

        'makes a call to the filldataset function to build a dataset
        studDs = FillDs()
        ' FillDs returns Nothing when building the row failed, and it has already shown the error
        ' message.
        If studDs Is Nothing Then Exit Sub
        Try

            strConn = System.Configuration.ConfigurationSettings.AppSettings("SQLConnect").ToString
            studentObj = New Enrollment.Students(strConn)
            saveVal = studentObj.Save(studDs)

            ' A positive result means success, and for a new student that value becomes the
            ' StudentID. A zero or negative result leaves the message unchanged and the Save
            ' button visible.
            If saveVal > 0 Then
                txtMessage.InnerText = "Profile Successfully Saved."
                txtMessage.Style("Color") = "Green"
                ' A missing StudentID means this save was a registration. The session gets the new
                ' ID and a non-persistent forms authentication cookie is issued for the email, so
                ' the next first-request load takes the edit path.
                If Session("StudentID") Is Nothing Then
                    txtMessage.InnerText = txtMessage.InnerText & " Your password has been set to your email address."
                    Session("StudentID") = saveVal
                    FormsAuthentication.SetAuthCookie(txtEmail.Text, False)
                End If
                newStudDrow = studDs.StudentTable.Rows(0)
                ' Stored for the "Profile for" heading shown on later loads.
                Session("StudentName") = newStudDrow("FName").ToString & " " & newStudDrow("LName").ToString
                ' Hiding the button stops a second save from the same page.
                cmdSave.Visible = False
            End If
        Catch ex As Exception
            txtMessage.InnerText = "An error occurred: " & ex.Message
            txtMessage.Style("Color") = "Red"
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row StudentData from the text boxes. If setting a column throws, it shows the
    ''' error and falls off the end, returning Nothing.
    ''' </summary>
    Private Function FillDs() As StudentData
        Dim drStud As System.Data.DataRow
        Dim dsStud As New StudentData()

        Try
            drStud = dsStud.StudentTable.NewRow()
            If Not Session("StudentID") Is Nothing Then
                ' For a logged-in student, the row carries the existing ID. For a registration,
                ' the column keeps the default value of the new row.
                drStud("StudentID") = Session("StudentID")
            End If
            drStud("FName") = txtFName.Text
            drStud("LName") = txtLName.Text
            drStud("Organization") = txtOrg.Text
            drStud("Address") = txtAddress.Text
            drStud("City") = txtCity.Text
            drStud("State") = txtState.Text
            drStud("Email") = txtEmail.Text
            drStud("Phone") = txtPhone.Text
            drStud("ZipCode") = txtZip.Text
            ' The row must be added to the table so that it travels with the dataset passed to
            ' Save.
            dsStud.StudentTable.Rows.Add(drStud)
            Return dsStud
        Catch ex As Exception
            txtMessage.InnerText = "An error occurred: " & ex.Message
            txtMessage.Style("Color") = "Red"
        End Try
    End Function

End Class
