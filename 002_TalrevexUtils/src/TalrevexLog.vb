''' <summary>
''' Logging to to an Event Source and to the Application event log as specified.
''' </summary>
''' <remarks>
''' The caller needs to ensure the security context has write to the Application Log section
''' </remarks>
<System.ComponentModel.DefaultPropertyAttribute("Source")> _
Public Class TalrevexLog
  Inherits System.ComponentModel.Component

  Private mstrSource                      As String   'Application Log Source
  Private mstrFile                        As String   'File to write to
  Private mflFileOnly                     As Boolean  'Write to file only (Don't write to Application log)

  Public Sub New()
    MyBase.New()
    ' A relative name resolves against the process's current directory.
    LogFile = "AppLog.txt"
    FileOnly = False
  End Sub

  <System.ComponentModel.BrowsableAttribute(True), _
    System.ComponentModel.DescriptionAttribute("Path of the file used to log to."), _
    System.ComponentModel.CategoryAttribute("Logging Options")> _
    Public Property LogFile() As String
    Get
      LogFile = mstrFile
    End Get
    Set(ByVal Value As String)
      mstrFile = Value
    End Set
  End Property

  <System.ComponentModel.BrowsableAttribute(True), _
    System.ComponentModel.DescriptionAttribute("Log source to use in the Application log"), _
    System.ComponentModel.CategoryAttribute("Logging Options")> _
    Public Property Source() As String
    Get
      Source = mstrSource
    End Get
    Set(ByVal Value As String)
      mstrSource = Value
    End Set
  End Property

  <System.ComponentModel.BrowsableAttribute(True), _
    System.ComponentModel.DescriptionAttribute("Log to the text file only?"), _
    System.ComponentModel.CategoryAttribute("Logging Options")> _
    Public Property FileOnly() As Boolean
    Get
      FileOnly = mflFileOnly
    End Get
    Set(ByVal Value As Boolean)
      mflFileOnly = Value
    End Set
  End Property

  ''' <summary>
  ''' Constructor for the object
  ''' </summary>
  ''' <param name="source">Source string for the Application log</param>
  ''' <param name="fileName">Full path to file for logging information</param> 
  ''' <param name="fileOnly">Log to the text file only</param>
  Public Sub New(ByVal source As String, ByVal fileName As String, ByVal fileOnly As Boolean)
    MyBase.New()
    Me.Source = source
    Me.LogFile = fileName
    Me.FileOnly = fileOnly
  End Sub

  Public Sub LogText(ByVal message As String, ByVal isError As Boolean)
    'INFO: Can be information or error logging
    Dim evl                 As EventLog = New EventLog("Application") 'Log to this for real logging
    Dim strType             As String                                 'Type of logging
    Dim fstre               As System.IO.FileStream                   'File to log information
    Dim strmWriter          As System.IO.StreamWriter                 'Stream writer on to the log file
    evl.Source = mstrSource
    ' A Nothing message also has length zero, so it is rejected before the file is opened.
    If Len(message) = 0 Then Throw New ArgumentException("No message passed.")
    Try
      'Create a stream writer onto the log file
      If Len(mstrFile) = 0 Then Throw New Exception("Must set the LogFile property first")
        fstre = New System.IO.FileStream(mstrFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        strmWriter = New System.IO.StreamWriter(fstre)
        ' OpenOrCreate keeps existing content with the position at the start, so this seek makes
        ' each entry append instead of overwriting earlier lines.
        strmWriter.BaseStream.Seek(0, System.IO.SeekOrigin.End) 'Seek to the end of the file
        strmWriter.Write("Log Entry : ")
        ' A line reads "Log Entry : <short time> <short date>:Error[message]", using the current
        ' culture's short formats.
        strmWriter.Write("{0} {1}", System.DateTime.Now.ToShortTimeString, System.DateTime.Now.ToShortDateString)
        If isError = True Then strType = "Error" Else strType = "Information"
        strmWriter.WriteLine(":" & strType & "[" & message & "]")
        strmWriter.Flush()
        strmWriter.Close()
    Catch excp As Exception
      ' Every file failure, including an unset LogFile, is rethrown as a plain Exception
      ' carrying only the message text.
      If Not fstre Is Nothing Then fstre.Close()
      Throw New Exception("Could not create or open " & mstrFile & ": " & excp.Message)
    Finally
      ' Runs whether or not the file write succeeded, so unless FileOnly is set the message
      ' still goes to the Application log after a file failure.
      If mflFileOnly = True Then
        'We just finished logging to the file if this is ready true
      Else
        'Log to the event log also
        'Logging to the Event Manager can be done if necessary
        Try
          'Create the event source if it does not exist
          If EventLog.SourceExists(evl.Source) = False Then
            ' Registering a new source needs rights to create it; a failure here is rethrown by
            ' the catch below.
            EventLog.CreateEventSource(evl.Source, "Application")
          End If
          If isError = True Then
            evl.WriteEntry(message, EventLogEntryType.Error)
          Else
            evl.WriteEntry(message, EventLogEntryType.Information)
          End If
        Catch excp As Exception
          Throw New Exception("Error logging to Application log: " & excp.Message)
        Finally
          evl.Dispose()
        End Try
      End If
    End Try
  End Sub

End Class
