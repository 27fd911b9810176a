Imports System.Threading
Imports RenleTro.Logger

Namespace RenleTro.Threading

    ''' <summary>
    ''' A worker with its own thread. ThreadMain runs until the stop event is set; the event is
    ''' one ManualResetEvent known as StopEvent and as mShutdownEvent.
    ''' </summary>
    Public MustInherit Class ThreadManager

        Private Shared mEventLogger As EventLogger

        Protected mShutdownEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Protected ReadOnly Property StopEvent As ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public Sub Start()
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf Run)
            mThread.Name = Name
            mThread.IsBackground = True
            mThread.Start()
        End Sub

        Public Sub StartThreading()
            Start()
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                Logger.Log(LogLevel.Exception, "{0}- thread ended by {1}", Name, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Signals the thread to stop and, when Wait is True, waits until it has ended.
        ''' </summary>
        Public Function StopThreading(ByVal Wait As Boolean, Optional ByVal TimeoutMs As Integer = Timeout.Infinite) As Boolean
            mShutdownEvent.Set()
            If Wait AndAlso mThread IsNot Nothing AndAlso mThread IsNot Thread.CurrentThread Then
                Return mThread.Join(TimeoutMs)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Signals every manager to stop, then waits for all of them within one time limit.
        ''' </summary>
        Public Shared Function WaitForShutdown(ByVal TimeoutMs As Integer, ByVal ParamArray Managers() As ThreadManager) As Boolean
            Dim Deadline As Date = Date.Now.AddMilliseconds(TimeoutMs)
            For Each Mgr As ThreadManager In Managers
                Mgr.mShutdownEvent.Set()
            Next
            Dim AllStopped As Boolean = True
            For Each Mgr As ThreadManager In Managers
                Dim Remaining As Integer = CInt(Math.Max(0, (Deadline - Date.Now).TotalMilliseconds))
                AllStopped = Mgr.StopThreading(True, Remaining) AndAlso AllStopped
            Next
            Return AllStopped
        End Function

        Public Shared Sub SetEventLogger(ByVal Logger As EventLogger)
            mEventLogger = Logger
        End Sub

        Public Shared Sub WriteToEventLog(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Dim Message As String = Format & " " & String.Join(" ", Args)
            Logger.Log(Level, Message)
            If mEventLogger IsNot Nothing Then mEventLogger.Write(Level, Message)
        End Sub

    End Class

    ''' <summary>
    ''' Writes entries at or above its level to a Windows event log (a null log under Mono).
    ''' </summary>
    Public Class EventLogger

        Private ReadOnly mLevel As LogLevel
        Private ReadOnly mLog As Diagnostics.EventLog

        Public Sub New(ByVal Level As LogLevel, ByVal Source As String, ByVal LogName As String)
            mLevel = Level
            mLog = New Diagnostics.EventLog(LogName, ".", Source)
        End Sub

        Public Sub Write(ByVal Level As LogLevel, ByVal Message As String)
            If Level < mLevel Then Return
            Dim EntryType As Diagnostics.EventLogEntryType = Diagnostics.EventLogEntryType.Information
            If Level >= LogLevel.Error Then
                EntryType = Diagnostics.EventLogEntryType.Error
            ElseIf Level = LogLevel.Warn Then
                EntryType = Diagnostics.EventLogEntryType.Warning
            End If
            Try
                mLog.WriteEntry(Message, EntryType)
            Catch ex As Exception
                Logger.Log(LogLevel.Warn, "Event log not written: {0}", ex.Message)
            End Try
        End Sub

    End Class

    Public Class BlockingQueue(Of T)
        Inherits Concurrent.BlockingCollection(Of T)
    End Class

End Namespace
