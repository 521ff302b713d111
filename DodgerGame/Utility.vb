''' <summary>
''' Commands for Utility.Timer.
''' </summary>
Public Enum DirectXTimer
    Start
    GetApplicationTime
End Enum

''' <summary>
''' The application clock and the shared random source of the game.
''' </summary>
Public Class Utility
    Public Shared Rnd As New System.Random
    Private Shared clock As New Diagnostics.Stopwatch

    ''' <summary>
    ''' Start restarts the application clock; both commands return the seconds since the last Start.
    ''' </summary>
    Public Shared Function Timer(ByVal command As DirectXTimer) As Single
        If command = DirectXTimer.Start Then clock.Restart()
        Return clock.Elapsed.TotalSeconds
    End Function
End Class
