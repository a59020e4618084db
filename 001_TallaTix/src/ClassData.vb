' A web control that looks up one class by its numeric ID through a stored procedure and renders
' the details as HTML. The Load handler runs first in the page lifecycle. It copies the first
' returned row into the string fields and sets a status message. Render then reads those fields to
' write the logo, message, detail lines and links. The ID is kept in view state, so it survives
' postbacks.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

<ToolboxData("<{0}:ClassData1 runat=server></{0}:ClassData1>"), DefaultProperty("ClassID")> _
Public Class ClassData 
    Inherits WebControl

    Protected WithEvents txtMessage As HtmlGenericControl
    ''' <summary>
    ''' The detail fields are filled only by a successful Load. If Load exits early they stay
    ''' Nothing, and Render prints them as empty text.
    ''' </summary>
    Private strCourse As String
    Private strCost As String
    Private strLocation As String
    Private strDays As String
    Private strTime As String
    Private strSyllabus As String
    Private strProduct As String
    Private strVendor As String
    Private strCourseNum As String
    Private strClassDate As String

    Private Sub Control_Load(sender As Object, e As EventArgs) _
            Handles MyBase.Load
        Dim myDR As SqlDataReader

        txtMessage = New HtmlGenericControl("<div>")

        ' An unset view-state entry reads back as 0, so this check treats an ID of 0 the same as a
        ' missing ID.
        If ClassID = Nothing Then
            txtMessage.InnerText = "The ClassID was not set properly"
            Exit Sub
        End If

        ' Now we are about to hit the database.
        Dim myConnection As New SqlConnection _
            (ConfigurationSettings.AppSettings("SQLConnect"))
        Dim myCommand As new SqlCommand("usp_GetClass", myConnection)
        ' Each Exit Sub inside this Try still runs the Finally block, so the reader and connection
        ' are closed on every path.
        Try
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.Parameters.Add(new SqlParameter("@ClassID",SqlDbType.Int))
            ' The single parameter is filled by index, so it must stay the first one added.
            myCommand.Parameters(0).Value = ClassID
            myConnection.Open
            myDR = myCommand.ExecuteReader()

            If myDR.IsClosed Then
                txtMessage.InnerText = "No class found"
                Exit Sub
            End If

            ' Only the first row is used; any further rows the procedure returns are ignored.
            If Not myDR.Read Then
                txtMessage.InnerText = "No class found"
                Exit Sub
            End If
            ' A database null becomes an empty string through ToString, so none of these fields is
            ' Nothing after a successful read.
            strCourse = myDR("Description").ToString
            strCourseNum = myDR("CourseNum").ToString
            strLocation = myDR("City").ToString
            strDays = myDR("Days").ToString
            strTime = myDR("StartTime").ToString
            strSyllabus = myDR("Syllabus").ToString
            strClassDate = myDR("ClassDate").ToString
            strProduct = myDR("Product").ToString
            strVendor = myDR("Vendor").ToString
            strCost = myDR("Cost").ToString

            txtMessage.InnerText = "Here are the class details for the class you selected"
        Catch objException As Exception
            ' The error text replaces the status message, and any fields already copied keep their
            ' values.
            txtMessage.InnerText = "An error occurred: " & objException.Message
        Finally
            If Not (myDR Is Nothing) Then
                myDR.Close
            End If
            myConnection.Close
        End Try
    End Sub

    Protected Overrides Sub Render(output As HtmlTextWriter)
        Dim vendorimg As String
        ' For a vendor outside these three cases, vendorimg stays Nothing and the image is written
        ' with an empty src.
        Select Case strVendor
            Case "Microsoft"
                vendorimg = "http://www.training.example/logo/ms-mctec.gif"

            Case "Oracle"
                vendorimg = "http://www.training.example/images/banners/oracle.gif"

            Case "Sybase"
                vendorimg = "http://www.training.example/logo/sybase-partner.gif"

        End Select
        output.Write ("<img src='" & vendorimg & "' />")
        output.WriteFullBeginTag("div")
        output.Write (txtMessage.InnerHtml)
        output.WriteEndTag("div")
        output.Write ("<hr>")
        output.Write ("<b>Course:</b> " & HttpUtility.HtmlEncode(strCourseNum) & " " & _
            HttpUtility.HtmlEncode(strCourse) & "<br>")

        ' The location is URL-encoded for the query string, then attribute-encoded because the
        ' href is quoted with single quotes.
        output.Write ("<b>Where?:</b> " & HttpUtility.HtmlEncode(strLocation) & _
            "  <a href='http://www.training.example/loc-page.asp?location=" & _
            AttrEncode(HttpUtility.UrlEncode(strLocation)) & "'>Need directions?</a><br>")
        output.Write ("<b>When?:</b> " & HttpUtility.HtmlEncode(strTime) & " on " & _
            HttpUtility.HtmlEncode(strClassDate) & "<br>")
        output.Write ("<b>How Long?:</b> " & HttpUtility.HtmlEncode(strDays) & " days <br>")
        output.Write ("<b>Product:</b> " & HttpUtility.HtmlEncode(strProduct) & "<br>")
        output.Write ("<b>Retail Price:</b> " & HttpUtility.HtmlEncode(strCost) & "<br>")
        output.Write ("<b>Vendor:</b> " & HttpUtility.HtmlEncode(strVendor) & "<br>")
        output.Write ("<hr>")
        ' The syllabus value is written directly as the link target, encoded only for the
        ' attribute.
        output.Write ("<a href='" & AttrEncode(strSyllabus) & "'>Course Description</a>")
    End Sub

    Private Shared Function AttrEncode(value As String) As String
        ' Nothing becomes an empty string, so callers always concatenate a string.
        If value Is Nothing Then
            Return String.Empty
        End If
        ' Encode first, then replace. Doing it the other way round would turn the ampersand of
        ' &#39; into &amp;. The attributes here are quoted with single quotes, so a raw apostrophe
        ' would end the value early.
        Return HttpUtility.HtmlEncode(value).Replace("'", "&#39;")
    End Function

    <Bindable(True)> _
    Public Property ClassID As Integer
        Get
            ' The view-state value is converted to Integer on return, which gives 0 when no ID was
            ' ever set.
            Return Me.ViewState("ClassID")
        End Get
        Set(value As Integer)
            Me.ViewState("ClassID") = value
        End Set
    End Property

End Class
