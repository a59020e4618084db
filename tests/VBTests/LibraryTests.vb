Imports System.Web
Imports Talrevex.Utils

' Serves the example page (001_TallaTix/example) with Mono's ASP.NET in this process, the tag's
' ClassID set to the class under test.
Public Class PageHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Runs one request inside the hosted application and returns the response text written to the
    ''' StringWriter. The class inherits MarshalByRefObject so the instance made by
    ''' CreateApplicationHost in the other app domain is called through a proxy.
    ''' </summary>
    Public Function Run(ByVal page As String) As String
        Dim text As New StringWriter
        HttpRuntime.ProcessRequest(New Hosting.SimpleWorkerRequest(page, "", text))
        Return text.ToString
    End Function

    ''' <summary>
    ''' Builds a throwaway site folder under the temp path with bin assemblies, web.config and a
    ''' Default.aspx whose ClassID="1" is replaced. For example, classID 42 gives ClassID="42". The
    ''' example folder is found by climbing five folders up from the test's base directory.
    ''' </summary>
    Public Shared Function Render(ByVal classID As Integer) As String
        Dim site As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim example As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "001_TallaTix", "example")
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        ' CreateApplicationHost loads PageHost from the new site's bin folder, so the test
        ' assembly and the xunit assembly it references must be copied there.
        For Each name As String In New String() {"TallaTix.dll", "VBTests.dll", "xunit.core.dll"}
            IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(site, "bin", name))
        Next
        IO.File.Copy(Path.Combine(example, "web.config"), Path.Combine(site, "web.config"))
        ' The replacement only happens if the example holds exactly ClassID="1". Otherwise the
        ' page renders with its own ID.
        IO.File.WriteAllText(Path.Combine(site, "Default.aspx"), _
            IO.File.ReadAllText(Path.Combine(example, "Default.aspx")).Replace("ClassID=""1""", "ClassID=""" & classID & """"))
        Dim host As PageHost = CType(Hosting.ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", site), PageHost)
        Return host.Run("Default.aspx")
    End Function
End Class

Public Class ClassDataTests

    <Fact>
    Public Sub ClassInTheDatabaseRendersItsRow()
        ' Capacity 5, price 250, location 1, vendor 1, 4 days out. That gives the "C-4" course,
        ' the 250 price and the date checked below.
        Dim html As String = PageHost.Render(NewClass(5, 250, 1, 1, 4))
        Assert.Contains("<img src='http://www.training.example/logo/ms-mctec.gif' />", html)
        Assert.Contains("Here are the class details", html)
        Assert.Contains("<b>Course:</b> C-4 Course ", html)
        Assert.Contains("<b>Where?:</b> Kansas City", html)
        Assert.Contains("location=Kansas+City'>Need directions?</a>", html)
        ' The date is formatted with the test's current culture, so the page must use the same
        ' default DateTime format.
        Assert.Contains("<b>When?:</b> 9:00 AM on " & DateTime.Today.AddDays(4).AddHours(9).ToString(), html)
        Assert.Contains("<b>How Long?:</b> 3 days", html)
        Assert.Contains("<b>Product:</b> Product X", html)
        Assert.Contains("<b>Retail Price:</b> 250", html)
        Assert.Contains("<b>Vendor:</b> Microsoft", html)
        Assert.Contains("<a href='http://syllabus.example/c'>Course Description</a>", html)
    End Sub

    <Fact>
    Public Sub ZeroOrUnknownClassIDSaysSo()
        Assert.Contains("<div>The ClassID was not set properly</div>", PageHost.Render(0))
        ' Integer.MaxValue is a valid ID that no saved class is expected to have, so it reaches
        ' the not-found branch rather than the not-set one.
        Assert.Contains("<div>No class found</div>", PageHost.Render(Integer.MaxValue))
    End Sub
End Class

Public Class TalrevexLogTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own empty temp folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    <Fact>
    Public Sub EntriesAppendAsInformationAndError()
        Dim file As String = Path.Combine(dir, "app.log")
        IO.File.WriteAllText(file, "earlier" & Environment.NewLine)
        ' The third argument True writes to the file. With False, only the event log receives the
        ' entry.
        Dim log As New TalrevexLog("TalrevexTests", file, True)
        log.LogText("first", False)
        ' The second argument picks Error over Information, as the two patterns below show.
        log.LogText("second", True)
        Dim lines() As String = IO.File.ReadAllLines(file)
        ' The existing "earlier" line is kept, so entries are appended, one line per call.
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
        ' The empty message is rejected before the file is created.
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub WithoutFileOnlyTheMessageReachesTheEventLog()
        Dim message As String = "event " & Guid.NewGuid().ToString("N")
        Dim log As New TalrevexLog("TalrevexTests", Path.Combine(dir, "event.log"), False)
        log.LogText(message, True)
        Dim found As Boolean = False
        ' The GUID in the message makes a match with this test's source, text and Error type
        ' unique among all Application entries.
        For Each entry As EventLogEntry In New EventLog("Application").Entries
            If entry.Source = "TalrevexTests" AndAlso entry.Message = message AndAlso entry.EntryType = EventLogEntryType.Error Then found = True
        Next
        Assert.True(found)
    End Sub

    <Fact>
    Public Sub UnwritableFileThrows()
        ' The "missing" folder is never created, so opening the file fails. The exception message
        ' starts with the full path.
        Dim log As New TalrevexLog("TalrevexTests", Path.Combine(dir, "missing", "app.log"), True)
        Dim err As Exception = Assert.Throws(Of Exception)(Sub() log.LogText("lost", False))
        Assert.StartsWith("Could not create or open " & Path.Combine(dir, "missing", "app.log"), err.Message)
    End Sub
End Class
