' Stand-in for CCSTimer.EventTimer: a periodic timer raising TimerTick on one background thread. It is paced
' by a Stopwatch against the start time, so the average rate holds even when single ticks run late. Stop and
' Start may be called from inside a TimerTick handler.

Imports System.Diagnostics
Imports System.Threading

Namespace CCSTimer

    Public Class EventTimer
        Public Event TimerTick()

        Private ReadOnly _lock As New Object
        Private _running As Boolean
        Private _generation As Integer
        Private _periodMs As Double
        Private _thread As Thread

        ''' <summary>Starts (or restarts) ticking every periodMs. resolution is accepted and not needed.</summary>
        Public Function Start(periodMs As UInteger, resolution As UInteger) As Boolean
            If periodMs = 0 Then Return False
            SyncLock _lock
                _periodMs = periodMs
                _running = True
                _generation += 1
                If _thread Is Nothing Then
                    _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "EventTimer"}
                    _thread.Start()
                End If
                Monitor.PulseAll(_lock)
            End SyncLock
            Return True
        End Function

        Public Sub [Stop]()
            SyncLock _lock
                _running = False
                _generation += 1
                Monitor.PulseAll(_lock)
            End SyncLock
        End Sub

        Public Function IsRunning() As Boolean
            SyncLock _lock
                Return _running
            End SyncLock
        End Function

        Private Sub Run()
            Dim clock As New Stopwatch
            Dim gen As Integer = -1
            Dim n As Long = 0
            Do
                SyncLock _lock
                    Do
                        If Not _running Then
                            _thread = Nothing
                            Return
                        End If
                        If gen <> _generation Then
                            ' Started anew (or restarted from a tick): count periods from now.
                            gen = _generation
                            n = 1
                            clock.Restart()
                        End If
                        Dim wait As Double = n * _periodMs - clock.Elapsed.TotalMilliseconds
                        If wait <= 0 Then
                            If wait < -1000 Then
                                ' Far behind (a tick stalled): do not burst, pick up from now.
                                n = 0
                                clock.Restart()
                            End If
                            Exit Do
                        End If
                        Monitor.Wait(_lock, Math.Max(1, CInt(Math.Floor(wait))))
                    Loop
                End SyncLock
                n += 1
                Try
                    RaiseEvent TimerTick()
                Catch ex As Exception
                    Console.Error.WriteLine("EventTimer: " & ex.ToString())
                End Try
            Loop
        End Sub
    End Class

End Namespace
