' Polls each unit's command list on a timer: the constructor wires processCommands to the tick and
' starts it with milliseconds (50), and Stop or Dispose halt it.
Imports CCSTimer

Public Class threadedCommandList
    Implements IDisposable

    Private milliseconds As Integer = 50
    Public commandTimer As CCSTimer.EventTimer
    Public units As List(Of TZDUnit)

    Public Sub New(tzdUnits As List(Of TZDUnit))
        units = tzdUnits
        commandTimer = New EventTimer
        AddHandler commandTimer.TimerTick, AddressOf processCommands
        Start()
    End Sub

    Sub Start()
        commandTimer.Start(CUInt(milliseconds), 0UI)
    End Sub

    Sub processCommands()
        ' Stopping first keeps a long pass from overlapping the next tick; restarting after the
        ' Catch keeps polling going even if a unit throws.
        commandTimer.Stop()
        Try
            For u As Integer = 0 To units.Count - 1
                units(u).CheckCommandList()
            Next
        Catch ex As Exception
        End Try
        commandTimer.Start(CUInt(milliseconds), 0UI)
    End Sub

    Sub [Stop]()
        commandTimer.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        commandTimer.Stop()
        commandTimer = Nothing
    End Sub
End Class
