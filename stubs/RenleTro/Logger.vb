' Stand-in for the maker's general library (RenleTro.Logger): the members that the service calls,
' writing to the Windows event log through System.Diagnostics.EventLog.
Imports System.Diagnostics

Namespace RenleTro
    ''' <summary>
    ''' Writes log entries at or above the level of the active LogMgr to its event log.
    ''' Until a LogMgr starts writing, entries are dropped.
    ''' </summary>
    Public Module Logger

        ''' <summary>
        ''' Levels from the most detailed to the most severe.
        ''' </summary>
        Public Enum LogLevel
            Debug
            Debug1
            Debug2
            Info
            Alert
            [Error]
            Exception
        End Enum

        Public Sub Log(Level As LogLevel, Message As String, ParamArray Args() As Object)
            Dim Writer As LogMgr = LogMgr.Active
            If Writer Is Nothing OrElse Level < Writer.Level Then Return
            Writer.Write(Level, If(Args.Length = 0, Message, String.Format(Message, Args)))
        End Sub

        Public Sub LogItem(Level As LogLevel, Message As String, ParamArray Args() As Object)
            Log(Level, Message, Args)
        End Sub

        Public Sub LogMessage(Level As LogLevel, Message As String, ParamArray Args() As Object)
            Log(Level, Message, Args)
        End Sub

        ''' <summary>
        ''' Logs the caller's stack at Debug level.
        ''' </summary>
        Public Sub LogStackFrame()
            Log(LogLevel.Debug, "{0}", New StackTrace(1, True).ToString())
        End Sub

        ''' <summary>
        ''' The event log that entries go to, and the lowest level written there.
        ''' </summary>
        Public Class LogMgr
            Friend Shared Active As LogMgr
            Private Shared mInstance As LogMgr

            Public ReadOnly Level As LogLevel
            Private ReadOnly mEventLog As EventLog

            Private Sub New(Level As LogLevel, Source As String, LogName As String)
                Me.Level = Level
                mEventLog = New EventLog(LogName, ".", Source)
            End Sub

            ''' <summary>
            ''' The process's log manager, made on the first call with the settings given then.
            ''' </summary>
            Public Shared Function GetInstance(Level As LogLevel, Source As String, LogName As String) As LogMgr
                SyncLock GetType(LogMgr)
                    If mInstance Is Nothing Then mInstance = New LogMgr(Level, Source, LogName)
                    Return mInstance
                End SyncLock
            End Function

            ''' <summary>
            ''' Starts writing the entries of Logger through this manager.
            ''' </summary>
            Public Sub LogWrite()
                Active = Me
            End Sub

            Friend Sub Write(Level As LogLevel, Message As String)
                Dim EntryType As EventLogEntryType = EventLogEntryType.Information
                If Level >= LogLevel.Error Then
                    EntryType = EventLogEntryType.Error
                ElseIf Level = LogLevel.Alert Then
                    EntryType = EventLogEntryType.Warning
                End If
                SyncLock mEventLog
                    mEventLog.WriteEntry(Message, EntryType)
                End SyncLock
            End Sub
        End Class
    End Module
End Namespace
