' Stand-in for Rebex's log level and file log writer.
Namespace Rebex

    Public Enum LogLevel
        Verbose
        Debug
        Info
        [Error]
        Off
    End Enum

    ''' <summary>Appends one line per message at or above its level to a text file.</summary>
    Public Class FileLogWriter
        Private ReadOnly _path As String
        Private ReadOnly _level As LogLevel

        Public Sub New(path As String, level As LogLevel)
            _path = path
            _level = level
        End Sub

        Public Sub Write(level As LogLevel, objectType As Type, objectId As Integer, area As String, message As String)
            If level < _level Then Return
            SyncLock Me
                IO.File.AppendAllText(_path, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} {3}{4}", Date.Now, level, area, message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

End Namespace
