Namespace GARMERIA
''' <summary>
''' The library's switches, each read from My.Settings, so a host program's .config sets them.
''' </summary>
Friend Module Config
    ''' <summary>True trusts the answer's signing certificate without a chain check.</summary>
    Public ReadOnly Property AcceptAllAnswers As Boolean
        Get
            Return My.Settings.AcceptAllAnswers
        End Get
    End Property

    ''' <summary>True accepts every server TLS certificate (for debugging only).</summary>
    Public ReadOnly Property AcceptAllRequests As Boolean
        Get
            Return My.Settings.AcceptAllRequests
        End Get
    End Property

    ''' <summary>True gives the HTTPS stack to the EET service only; False registers it for the process.</summary>
    Public ReadOnly Property StandAlone As Boolean
        Get
            Return My.Settings.StandAlone
        End Get
    End Property

    Public ReadOnly Property LogOn As Boolean
        Get
            Return My.Settings.LogOn
        End Get
    End Property

    Public Function GetLogPath() As String
        Return My.Settings.LogPath
    End Function

    Public Function GetLogLevel() As Rebex.LogLevel
        Return My.Settings.LogLevel
    End Function
End Module
End Namespace
