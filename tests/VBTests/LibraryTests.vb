Imports System.IO
Imports System.Web.UI
Imports Talrevex.Utils

Public Class ClassDataTests

    ' Read once before any control exists: in the runner's AppDomain, Mono's System.Web would
    ' otherwise take over the configuration and the test's SQLConnect setting would go unseen.
    Public Sub New()
        Assert.NotNull(System.Configuration.ConfigurationSettings.AppSettings("SQLConnect"))
    End Sub

    ' Runs the control's Load and Render as a page does.
    Private Class HostedClassData
        Inherits TallaTix.ClassData

        Public Function Run() As String
            OnLoad(EventArgs.Empty)
            Dim text As New StringWriter
            Render(New HtmlTextWriter(text))
            Return text.ToString
        End Function
    End Class

    <Fact>
    Public Sub ClassInTheDatabaseRendersItsRow()
        Dim control As New HostedClassData
        control.ClassID = NewClass(5, 250, 1, 1, 4)
        Dim html As String = control.Run()
        Assert.Contains("<img src='http://www.training.example/logo/ms-mctec.gif' />", html)
        Assert.Contains("Here are the class details", html)
        Assert.Contains("<b>Course:</b> C-4 Course ", html)
        Assert.Contains("<b>Where?:</b> Kansas City", html)
        Assert.Contains("location=Kansas+City'>Need directions?</a>", html)
        Assert.Contains("9:00 AM on " & DateTime.Today.AddDays(4).AddHours(9).ToString(), html)
        Assert.Contains("<b>How Long?:</b> 3 days", html)
        Assert.Contains("<b>Product:</b> Product X", html)
        Assert.Contains("<b>Retail Price:</b> 250", html)
        Assert.Contains("<b>Vendor:</b> Microsoft", html)
        Assert.Contains("<a href='http://syllabus.example/c'>Course Description</a>", html)
    End Sub

    <Fact>
    Public Sub ZeroOrUnknownClassIDSaysSo()
        Dim control As New HostedClassData
        Assert.Contains("The ClassID was not set properly", control.Run())
        control = New HostedClassData
        control.ClassID = Integer.MaxValue
        Dim html As String = control.Run()
        Assert.True(html.Contains("No class found"), html)
    End Sub
End Class

Public Class TalrevexLogTests
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    <Fact>
    Public Sub EntriesAppendAsInformationAndError()
        Dim file As String = Path.Combine(dir, "app.log")
        IO.File.WriteAllText(file, "earlier" & Environment.NewLine)
        Dim log As New TalrevexLog("TalrevexTests", file, True)
        log.LogText("first", False)
        log.LogText("second", True)
        Dim lines() As String = IO.File.ReadAllLines(file)
        Assert.Equal(3, lines.Length)
        Assert.Equal("earlier", lines(0))
        Assert.Matches("^Log Entry : .+ .+:Information\[first\]$", lines(1))
        Assert.Matches("^Log Entry : .+ .+:Error\[second\]$", lines(2))
    End Sub

    <Fact>
    Public Sub EmptyMessageThrowsAndWritesNothing()
        Dim file As String = Path.Combine(dir, "empty.log")
        Dim log As New TalrevexLog("TalrevexTests", file, True)
        Assert.Throws(Of ArgumentException)(Sub() log.LogText("", False))
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub WithoutFileOnlyTheMessageReachesTheEventLog()
        Dim message As String = "event " & Guid.NewGuid().ToString("N")
        Dim log As New TalrevexLog("TalrevexTests", Path.Combine(dir, "event.log"), False)
        log.LogText(message, True)
        Dim found As Boolean = False
        For Each entry As EventLogEntry In New EventLog("Application").Entries
            If entry.Source = "TalrevexTests" AndAlso entry.Message = message AndAlso entry.EntryType = EventLogEntryType.Error Then found = True
        Next
        Assert.True(found)
    End Sub

    <Fact>
    Public Sub UnwritableFileThrows()
        Dim log As New TalrevexLog("TalrevexTests", Path.Combine(dir, "missing", "app.log"), True)
        Dim err As Exception = Assert.Throws(Of Exception)(Sub() log.LogText("lost", False))
        Assert.StartsWith("Could not create or open " & Path.Combine(dir, "missing", "app.log"), err.Message)
    End Sub
End Class
