Option Strict On
Option Explicit On

Imports System.web.services

''' <summary>
''' Exposes three web methods. Login and GetTranscript share the ASP.NET session: Login stores
''' StudentID there, and GetTranscript reads it. Both have EnableSession, so Login must succeed
''' earlier in the same session before GetTranscript will work. GetSchedule does not use the
''' session.
''' </summary>
<WebService(Namespace:="www.talrevex.example/edservice", _
Description:="Talrevex's Education Web Service", _
Name:="PriviRex")> _
Public Class EducationService
    Inherits System.Web.Services.WebService
    Private components As System.ComponentModel.Container

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call
    End Sub

    'Required by the Web Services Designer
    'Do not modify the following procedure
    'The Web Services Designer can be used to modify this procedure.
    'Do not use the code editor to modify it.
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'Clean up any resources being used.
    Public Overloads Sub Dispose()
    End Sub

    <WebMethod(EnableSession:=True, _
    Description:="Retrieves a student's transcript")> _
    Public Function GetTranscript() As TranscriptData
        ' Each call builds its own Students object from the SQLConnect app setting. No data-layer
        ' state is kept between calls.
        Dim studentObj As New PriviRex.Enrollment.Students(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
        Dim transcriptDsObj As TranscriptData

        ' Without a prior successful Login in this session, StudentID is absent. The call then
        ' throws before touching the data layer.
        If Session("StudentID") Is Nothing Then
            Throw New ArgumentNullException("You must login before calling the GetTranscript method")
        End If

        ' Convert.ToInt32 turns the object stored in the session back into the integer key that
        ' GetTranscript expects.
        transcriptDsObj = studentObj.GetTranscript(Convert.ToInt32(Session("StudentID")))

        Return transcriptDsObj

    End Function

    <WebMethod(EnableSession:=True, _
    Description:="Allows a student to login")> _
    Public Function Login(ByVal EmailAddress As String, ByVal Password As String) As Boolean
        Dim studentDataRow As System.Data.DataRow
        Dim studentDsObj As StudentData

        ' If either argument is Nothing, the call throws before any database work.
        If EmailAddress Is Nothing Or Password Is Nothing Then
            Throw New ArgumentNullException("You must supply an email address and password")
        End If

        Dim studentObj As New PriviRex.Enrollment.Students(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))

        studentDsObj = studentObj.Login(EmailAddress, Password)

        ' Only the first matching row is used. An empty result throws instead of returning False,
        ' so this method either returns True or raises an exception.
        If studentDsObj.StudentTable.Rows.Count > 0 Then
            studentDataRow = studentDsObj.StudentTable.Rows(0)
            ' This is the session value that GetTranscript checks.
            Session("StudentID") = studentDataRow("StudentID")
            Return True
        Else
            Throw New Exception("Student is not registered or credentials were incorrect")
        End If

    End Function

    <WebMethod(Description:="Retrieves a course schedule")> _
    Public Function GetSchedule(ByVal Location As String, ByVal Vendor As String, _
    ByVal DaysOut As Byte) As ScheduleData
        Dim classObj As New Schedule.Classes(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
        Dim schedDs As ScheduleData
        Dim locationID As Integer
        Dim vendorid As Integer

        ' Accepts either a full city name or its abbreviation, matched exactly. For example, "KC"
        ' and "Kansas City" both give 1, while any unlisted text gives 0.
        Select Case Location
            Case "St. Louis", "STL"
                locationID = 4
            Case "Kansas City", "KC"
                locationID = 1
            Case "Des Moines", "DSM"
                locationID = 2
            Case "Omaha", "OMA"
                locationID = 3
            Case "Nashville", "NSH"
                locationID = 5
            Case Else
                locationID = 0
        End Select

        ' Oracle is matched only by its full name. Any unrecognised vendor gives 0.
        Select Case Vendor
            Case "Microsoft", "MSFT"
                vendorid = 1
            Case "Oracle"
                vendorid = 4
            Case "Sybase", "SYB"
                vendorid = 2
            Case Else
                vendorid = 0
        End Select

        ' Zero IDs for unmatched names are passed through unchanged to the data layer.
        schedDs = classObj.GetSchedule(locationID, vendorid, DaysOut)

        Return schedDs

    End Function

End Class
