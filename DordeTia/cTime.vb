Imports System.Threading

''' <summary>
''' Idle timer of the HART-IP session: sets bIdleTime each period, so that the state machine
''' sends a keep-alive well inside the 180 s inactivity time that the initiate request asks for.
''' </summary>
Friend Class cTime
    Private Const IdleTimeMs As Integer = 10000

    Public Sub StartIdleTime()
        If oTimer IsNot Nothing Then oTimer.Dispose()
        oTimer = New Timer(Sub(State) bIdleTime = True, Nothing, IdleTimeMs, IdleTimeMs)
    End Sub

    ''' <summary>
    ''' Called as a keep-alive goes out.
    ''' </summary>
    Public Sub ChangeIdleTime()
        bIdleTime = False
    End Sub
End Class
