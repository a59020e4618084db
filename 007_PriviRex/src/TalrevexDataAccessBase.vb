' Base class for COM+ serviced data components. COM+ passes the configured construct string to
' Construct, which stores it and builds the SqlConnection for derived classes. Instances are not
' pooled and join a caller's transaction when one exists. When Debug is set, they write an
' event-log entry describing their COM+ context on each activation and deactivation.
Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Namespace PriviRex
    <EventTrackingEnabled(True), _
    ConstructionEnabled(True, Default:="server=dbserver.example;database=enrollment;trusted_connection=yes"), _
    ClassInterface(ClassInterfaceType.AutoDual), _
    Transaction(TransactionOption.Supported)> _
    Public MustInherit Class TalrevexDataAccessBase
        Inherits ServicedComponent

        ''' <summary>
        ''' Set only by Construct, and Nothing until that has run.
        ''' </summary>
        Protected connect As String
        Protected cnSql As SqlConnection
        Public Debug As Boolean = False

        Public Sub New()
        End Sub
        Public Sub New(ByVal x As Integer)

        End Sub

        Public ReadOnly Property ConstructString() As String
            Get
                Return connect
            End Get
        End Property

        ''' <summary>
        ''' NotOverridable, so every derived class gets its connection through this one path.
        ''' </summary>
        Protected NotOverridable Overrides Sub Construct(ByVal s As String)
            connect = s
            cnSql = New SqlConnection(connect)
        End Sub

        ''' <summary>
        ''' False means deactivated instances are destroyed rather than returned to an object pool.
        ''' </summary>
        Protected Overrides Function CanBePooled() As Boolean
            Return False
        End Function

        Protected Overrides Sub Activate()
            If Me.Debug Then WriteTrace("Activate")
        End Sub

        Protected Overrides Sub Deactivate()
            If Me.Debug Then WriteTrace("Deactivate")
        End Sub

        ''' <summary>
        ''' Writes one Information entry to the Application log under a source named after the
        ''' concrete type, creating that source first if it is missing. Any failure, such as lacking
        ''' the rights to create the source, is swallowed so that it never reaches the traced call.
        ''' </summary>
        Public Sub WriteTrace(ByVal eventMessage As String)
            'Get a reference to the Windows App Event Log
            Dim log As New EventLog("Application")
            Try
                'Specify the source of the event record
                log.Source = Me.GetType.ToString
                'See if the event source exists
                If Not EventLog.SourceExists(log.Source) Then
                    'If not, create it
                    EventLog.CreateEventSource(log.Source, "Application")
                End If
                'Write the event with a specified severity
                log.WriteEntry(Me.DebugTrace(eventMessage), EventLogEntryType.Information)
            Catch e As Exception
                'place holder to prevent further errors
            Finally
                'Dispose of the reference to the event log, also when logging fails
                log.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Builds a multi-line text with the type, event, construct string and COM+ context.
        ''' Transaction ID and caller account lines are added only inside a transaction.
        ''' </summary>
        Protected Function DebugTrace(ByVal eventMessage As String) As String
            DebugTrace = "Class: " & Me.GetType.ToString & ControlChars.CrLf
            DebugTrace &= "Event: " & eventMessage & ControlChars.CrLf
            DebugTrace &= "Construct String: " & connect & ControlChars.CrLf
            DebugTrace &= "Activity:" & ContextUtil.ActivityId.ToString & ControlChars.CrLf
            DebugTrace &= "Context:" & ContextUtil.ContextId.ToString & ControlChars.CrLf
            DebugTrace &= "Transaction?" & ContextUtil.IsInTransaction.ToString & ControlChars.CrLf
            DebugTrace &= "Security?" & ContextUtil.IsSecurityEnabled.ToString & ControlChars.CrLf

            If ContextUtil.IsInTransaction Then
                DebugTrace &= "TransactionId:" & ContextUtil.TransactionId.ToString & ControlChars.CrLf
                DebugTrace &= "Direct Caller:" & SecurityCallContext.CurrentCall.DirectCaller.AccountName & ControlChars.CrLf
                DebugTrace &= "Original Caller:" & SecurityCallContext.CurrentCall.OriginalCaller.AccountName
            End If
        End Function
    End Class
End Namespace
