Imports System.Threading

Namespace RenleTro

    ''' <summary>
    ''' The one logger of the service and its libraries: every logging name the code uses writes
    ''' a line "time level message" to the console, which mono-service or a test captures.
    ''' </summary>
    Public Class Logger

        ''' <summary>
        ''' The numeric order of the levels matters: EventLogger.Write drops any level below its own
        ''' threshold and treats Error and Exception as errors, so a new level must be placed where
        ''' its severity belongs.
        ''' </summary>
        Public Enum LogLevel
            DetailedDebug = 0
            Debug
            Info
            Information
            Minor
            Warn
            [Error]
            Exception
        End Enum

        ''' <summary>
        ''' Shared by every caller, so only one thread at a time writes a line to the console.
        ''' </summary>
        Private Shared ReadOnly WriteLock As New Object()

        ''' <summary>
        ''' Without arguments the format text is printed literally, braces included; with arguments
        ''' it is either formatted or the arguments are appended.
        ''' </summary>
        Public Shared Sub Log(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Dim Text As String = Format
            ' A format with no placeholder gets the arguments appended after spaces, e.g.
            ' Log(Info, "Count", 3) gives "Count 3".
            If Args IsNot Nothing AndAlso Args.Length > 0 AndAlso Not Format.Contains("{") Then
                Text = (Format & " " & String.Join(" ", Args)).Trim()
            ElseIf Args IsNot Nothing AndAlso Args.Length > 0 Then
                Try
                    Text = String.Format(Format, Args)
                Catch ex As FormatException
                    ' A bad placeholder does not throw to the caller: Log(Info, "Got {1}", 3)
                    ' fails to format and prints "Got {1} 3".
                    Text = Format & " " & String.Join(" ", Args)
                End Try
            End If
            SyncLock WriteLock
                ' Each line holds the local time to the millisecond, the managed thread id in
                ' brackets, the level name and the text, e.g. "2000-01-01 08:00:00.123 [7] Warn
                ' Licence not readable: ...".
                Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2} {3}", Date.Now, Thread.CurrentThread.ManagedThreadId, Level, Text)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Msg, Write, WriteLog, Add, LogMessage, LogThis, LogError and EventInsert all pass their
        ''' arguments to Log unchanged; LogError does not force an error level.
        ''' </summary>
        Public Shared Sub Msg(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub Write(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub WriteLog(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub Add(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub LogMessage(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub LogThis(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub LogError(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        Public Shared Sub EventInsert(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Log(Level, Format, Args)
        End Sub

        ''' <summary>
        ''' Logs with the name of the class that writes.
        ''' </summary>
        Public Shared Sub LogEvent(Of T)(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            ' The type name goes in front of the format, so LogEvent(Of Observation)(Info, "read
            ' {0}", 5) prints "Observation: read 5".
            Log(Level, GetType(T).Name & ": " & Format, Args)
        End Sub

        ''' <summary>
        ''' Logs the name of a method, the caller and the time it took.
        ''' </summary>
        Public Shared Sub LogMethodSuccess(ByVal Level As LogLevel, ByVal MethodName As String, ByVal ParamArray Args() As Object)
            ' The arguments are joined with spaces and never used as format arguments, so braces
            ' in MethodName are printed as they stand.
            Log(Level, MethodName & " " & String.Join(" ", Args))
        End Sub

        Public Shared Sub LogStackTrace()
            ' Logged at Debug; the trace includes this method and Log's caller chain.
            Log(LogLevel.Debug, Environment.StackTrace)
        End Sub

    End Class

End Namespace
