' WebSocket behaviour that streams per-unit meter and timing telemetry to one client. A timer
' built in the constructor calls go, which does anything only while meters are on. go has
' GetMeterData pack one 57-byte frame per TZDUnit and sends them joined together. JSON commands
' handled in HandleWebSocketReceive toggle the flags and switch the timer between slowmeter and
' fastmeter. OnClose stops and disposes the timer.
Option Compare Text
Option Explicit On
Imports System.Linq
Imports System.Timers
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Text
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports WebSocketSharp

Imports WebSocketSharp.Server

Imports NAudio.Wave
Imports LameDLLWrap


Public Class tzdsocket
    Inherits WebSocketBehavior
    ''' <summary>
    ''' Assigned by reference in the constructor, so each tick reads whatever units the caller's
    ''' list holds at that moment.
    ''' </summary>
    Public DelayUnits As List(Of TZDUnit)
    Public SendAxiaMessage As Boolean = False
    Public SendDebugMessage As Boolean = False
    Public SendMeterMessage As Boolean = False
    Public SendPllMessage As Boolean = False
    Public metertimer As System.Timers.Timer
    ''' <summary>
    ''' Builds the frames in list order and joins them. If any step throws, it returns Nothing, so
    ''' one bad unit suppresses the whole tick's output.
    ''' </summary>
    Public Function GetMeterData() As Byte()
        Try
            Dim sslist As New List(Of Byte())
            For index = 0 To DelayUnits.Count - 1
                ' The unit's delay also sets the look-back window: only sample-rate records newer
                ' than now minus this delay are used.
                Dim timespanstart As TimeSpan = DelayUnits(index).DelayTime

                Dim rate As Double
                If DelayUnits(index).WaveOutMode = TZDUnit.WaveOutputMode.ASIO Then
                    If _asioout.sampleRateIn.sampleRateRecordQueue.q.Where(Function(y) y.recordedTimeUTC >= DateTime.UtcNow.Subtract(timespanstart)).Count < 1 Then
                        rate = _asioout.sampleRateIn.lastSamplerate
                    Else
                        ' Harmonic mean of the recent rates, 1 / average(1/rate); records of 48000
                        ' and 48000 give 48000.
                        rate = 1 / (_asioout.sampleRateIn.sampleRateRecordQueue.q.Where(Function(y) y.recordedTimeUTC >= DateTime.UtcNow.Subtract(timespanstart)).Average(Function(z As sampleRateRecord) 1 / z.sampleRate))
                    End If
                Else
                    ' Non-ASIO units take DelayDivisor as the rate for the byte calculation.
                    rate = DelayUnits(index).DelayDivisor
                End If

                Dim BytesPerMillisecond As Double
                ' Stereo bytes per millisecond. For example, 48000 × (16/8) × 2 /
                ' 1000 = 192.
                BytesPerMillisecond = (rate * (DelayUnits(index)._globalWaveFormat.BitsPerSample / 8) * 2) / 1000
                Dim BufferedMilliseconds As Double = 0
                ' Positions index a ring of _Size × filestoragecount bytes. Once the writer has
                ' wrapped behind the reader, the buffered span is read-to-end plus start-to-write.
                ' For example, a ring of 1,000,000 bytes with read at 900,000 and write at 100,000
                ' gives 200,000 bytes, about 1042 ms at 192 bytes per ms.
                If DelayUnits(index)._WritePosition < DelayUnits(index)._ReadPosition Then
                    Try
                        BufferedMilliseconds = (((((DelayUnits(index)._Size * DelayUnits(index).filestoragecount) - DelayUnits(index)._ReadPosition) + DelayUnits(index)._WritePosition)) / BytesPerMillisecond)
                    Catch ex As Exception

                    End Try

                Else
                    BufferedMilliseconds = ((DelayUnits(index)._WritePosition - DelayUnits(index)._ReadPosition) / BytesPerMillisecond)

                End If


                ' For example, 960000 buffered bytes at 192 per ms gives
                ' 5000 ms. The implicit Integer conversions round to whole milliseconds and then
                ' whole seconds.
                Dim timespan As New TimeSpan(0, 0, 0, 0, BufferedMilliseconds)
                Dim starttimespan As New TimeSpan(0, 0, 0, timespan.TotalSeconds, 0)
                ' The "c" format gives eight characters, hh:mm:ss, while the span is under a day,
                ' and the frame copies exactly eight bytes.
                Dim durationbytes = System.Text.Encoding.ASCII.GetBytes(starttimespan.ToString("c"))

                Dim t As Date = DateTime.Now
                Dim delayedt As Date = t.Subtract(DelayUnits(index).DelayTime)
                Dim systimebytes = System.Text.Encoding.ASCII.GetBytes(t.ToString("HH:mm:ss"))
                Dim delayedtimebytes = System.Text.Encoding.ASCII.GetBytes(delayedt.ToString("HH:mm:ss"))
                Dim gpstimebytes = System.Text.Encoding.ASCII.GetBytes(DelayUnits(index).dst.currentTime.ToString("HH:mm:ss"))
                Dim delaysecondsbytes = System.Text.Encoding.ASCII.GetBytes(DelayUnits(index).DelayTime.ToString())

                Dim reclockbytes As Byte()
                ' The reclock field is the arithmetic mean of recent sample rates as a
                ' little-endian Int32. It falls back to lastSamplerate when none are recent, and
                ' to four zero bytes when no ASIO output was supplied.
                If Not _asioout Is Nothing Then
                    If _asioout.sampleRateIn.sampleRateRecordQueue.q.Where(Function(y) y.recordedTimeUTC >= DateTime.UtcNow.Subtract(timespanstart)).ToList.Count < 1 Then
                        reclockbytes = WebSocketSharp.Ext.ToByteArray(_asioout.sampleRateIn.lastSamplerate, WebSocketSharp.ByteOrder.Little)
                    Else
                        reclockbytes = WebSocketSharp.Ext.ToByteArray(CInt(_asioout.sampleRateIn.sampleRateRecordQueue.q.Where(Function(y) y.recordedTimeUTC >= DateTime.UtcNow.Subtract(timespanstart)).Average(Function(z) z.sampleRate)), WebSocketSharp.ByteOrder.Little)
                    End If
                Else
                    ReDim reclockbytes(3)
                End If




                ' Frame layout, 57 bytes: '<' '&', length, 1, playerid, four levels (out L, out R,
                ' in L, in R), GetDelayTime high then low byte, eight-byte duration, system time
                ' and delayed time, four-byte reclock, GPS time, delay text, then '&' '>'. A
                ' negative level goes as its magnitude plus 128, so -12 becomes 140.
                Dim templist() As Byte = {&H3C, &H26, 0, 1, DelayUnits(index).playerid, If(DelayUnits(index).outLeftDB < 0, DelayUnits(index).outLeftDB * -1 + 128, DelayUnits(index).outLeftDB), If(DelayUnits(index).outRightDB < 0, DelayUnits(index).outRightDB * -1 + 128, DelayUnits(index).outRightDB), If(DelayUnits(index).inLeftDB < 0, DelayUnits(index).inLeftDB * -1 + 128, DelayUnits(index).inLeftDB), If(DelayUnits(index).inRightDB < 0, DelayUnits(index).inRightDB * -1 + 128, DelayUnits(index).inRightDB), DelayUnits(index).GetDelayTime >> 8, DelayUnits(index).GetDelayTime And &HFF, durationbytes(0), durationbytes(1), durationbytes(2), durationbytes(3), durationbytes(4), durationbytes(5), durationbytes(6), durationbytes(7),
                                            systimebytes(0), systimebytes(1), systimebytes(2), systimebytes(3), systimebytes(4), systimebytes(5), systimebytes(6), systimebytes(7),
                                            delayedtimebytes(0), delayedtimebytes(1), delayedtimebytes(2), delayedtimebytes(3), delayedtimebytes(4), delayedtimebytes(5), delayedtimebytes(6), delayedtimebytes(7),
                                            reclockbytes(0), reclockbytes(1), reclockbytes(2), reclockbytes(3),
                                            gpstimebytes(0), gpstimebytes(1), gpstimebytes(2), gpstimebytes(3), gpstimebytes(4), gpstimebytes(5), gpstimebytes(6), gpstimebytes(7),
                                            delaysecondsbytes(0), delaysecondsbytes(1), delaysecondsbytes(2), delaysecondsbytes(3), delaysecondsbytes(4), delaysecondsbytes(5), delaysecondsbytes(6), delaysecondsbytes(7),
                                            &H26, &H3E}
                ' Replaces the zero placeholder at index 2 with the frame length, 57.
                templist(2) = templist.Length
                sslist.Add(templist)

            Next
            Dim pos As Integer = 0
            ' Sized at 57 bytes per unit to match the fixed frame; with no units this is an empty
            ' array rather than Nothing.
            Dim superstate(((57 * sslist.Count) - 1)) As Byte
            For index = 0 To sslist.Count - 1
                Array.Copy(sslist(index), 0, superstate, pos, 57)
                pos += 57
            Next

            Return superstate
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Field initialisers have already set slowmeter to 1000 before this body runs, so ticks start
    ''' each second but do nothing until SendMeterMessage is set.
    ''' </summary>
    Public Sub New(ByVal DelayUnits As List(Of TZDUnit), ByRef asio As ccAsioOut)
        _asioout = asio
        Me.DelayUnits = DelayUnits
        metertimer = New System.Timers.Timer()

        metertimer.Interval = slowmeter
        AddHandler metertimer.Elapsed, AddressOf go
        metertimer.Start()
        metertimer.Enabled = True

    End Sub
    ''' <summary>
    ''' Timer.Interval is a Double in milliseconds; the getter converts it to Integer.
    ''' </summary>
    Public Property MeterTimerInterval As Integer
        Get
            Return metertimer.Interval
        End Get
        Set(value As Integer)
            metertimer.Interval = value
        End Set
    End Property


    ''' <summary>
    ''' The timer is stopped while a frame is built and sent, so slow sends do not overlap. When
    ''' meters are off, ticks do nothing. A frame that cannot be built or sent is skipped.
    ''' </summary>
    Private Sub go()
        If (SendMeterMessage = True) Then
            metertimer.Stop()
            Try
                Dim frame As Byte() = GetMeterData()
                If frame IsNot Nothing AndAlso Context.WebSocket.IsAlive Then
                    Context.WebSocket.Send(frame)
                End If
            Catch ex As Exception
            Finally
                metertimer.Start()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Tick intervals in milliseconds: one second normally, a tenth of a second after
    ''' fastmetermsgon or debugmsgon.
    ''' </summary>
    Public slowmeter As Integer = 1000
    Public fastmeter As Integer = 100

    Protected Overrides Sub OnOpen()


    End Sub

    Protected Overrides Sub OnMessage(ByVal e As MessageEventArgs)
        HandleWebSocketReceive(e.Data)
    End Sub

    ''' <summary>
    ''' Expects JSON such as {"control":"metermsgon"}. Text not starting with '{' is ignored.
    ''' Malformed JSON or a missing "control" key throws, the exception is swallowed, and state
    ''' stays unchanged.
    ''' </summary>
    Sub HandleWebSocketReceive(command As String)
        Try
            If command.Trim.StartsWith("{") Then
                Dim jobject As JObject = JObject.Parse(command)
                Dim zap As JToken
                Dim delayunitvalue As String
                If (jobject.TryGetValue("delayunit", zap)) Then
                    delayunitvalue = jobject.GetValue("delayunit").ToString
                End If
                ' Option Compare Text makes these matches case-insensitive. Unknown values fall
                ' through with no effect.
                Select Case jobject.GetValue("control").ToString

                    Case "axiamsgon"
                        SendAxiaMessage = True

                    Case "axiamsgoff"
                        SendAxiaMessage = False


                    ' Debug mode also turns meters on at the fast rate and acknowledges in text.
                    Case "debugmsgon"
                        SendDebugMessage = True
                        SendMeterMessage = True
                        MeterTimerInterval = fastmeter
                        Send("Websocket Debug ON")

                    Case "metermsgon"
                        SendMeterMessage = True
                    Case "metermsgoff"
                        SendMeterMessage = False
                    Case "fastmetermsgon"
                        MeterTimerInterval = fastmeter
                    Case "slowmetermsgon"
                        MeterTimerInterval = slowmeter
                    Case "pllmsgon"
                        SendPllMessage = True
                        Send("Websocket PLL telemetry ON")
                    Case "pllmsgoff"
                        SendPllMessage = False




                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public _asioout As ccAsioOut

    ''' <summary>
    ''' Clearing the flag first makes any tick that fires after this point do nothing before the
    ''' timer is stopped and disposed.
    ''' </summary>
    Protected Overrides Sub OnClose(ByVal e As CloseEventArgs)
        SendMeterMessage = False
        metertimer.Stop()
        metertimer.Dispose()

    End Sub

    Protected Overrides Sub OnError(ByVal e As WebSocketSharp.ErrorEventArgs)

    End Sub
End Class
