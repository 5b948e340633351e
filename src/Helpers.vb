Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports NAudio.Wave
Imports TreeksLicensingLibrary2.EasyIntegration

''' <summary>
''' Shared helper functions used across the service.
''' </summary>
Public Module Helpers

    '--- audio
    Public Function TimeSpanToBytes(t As TimeSpan, wf As WaveFormat) As Long
        ' Whole frames only: a count that is not a multiple of BlockAlign shifts every later sample.
        Return CLng(Math.Round(t.TotalSeconds * wf.AverageBytesPerSecond / wf.BlockAlign)) * wf.BlockAlign
    End Function

    Public Function CheckASIO() As Boolean
        Try
            Return ccsAsio.ccsAsioOutDriver.GetDriverNames().Length > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetWaveInDevices() As List(Of WaveOutOptions)
        Dim list As New List(Of WaveOutOptions)
        Try
            For i As Integer = 0 To WaveIn.DeviceCount - 1
                list.Add(New WaveOutOptions With {.ID = i, .FriendlyName = WaveIn.GetCapabilities(i).ProductName})
            Next
        Catch ex As Exception
            ' No WinMM (Mono/Linux): no devices.
        End Try
        Return list
    End Function

    Public Function GetWaveOutDevices() As List(Of WaveOutOptions)
        Dim list As New List(Of WaveOutOptions)
        Try
            For i As Integer = 0 To WaveOut.DeviceCount - 1
                list.Add(New WaveOutOptions With {.ID = i, .FriendlyName = WaveOut.GetCapabilities(i).ProductName})
            Next
        Catch ex As Exception
        End Try
        Return list
    End Function

    Public Sub WriteToBinaryFile(Of T)(filePath As String, objectToWrite As T, Optional append As Boolean = False)
        Using stream As Stream = File.Open(filePath, If(append, FileMode.Append, FileMode.Create))
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(stream, objectToWrite)
        End Using
    End Sub

    Public Function ReadFromBinaryFile(Of T)(filePath As String) As T
        Using stream As Stream = File.Open(filePath, FileMode.Open)
            Dim formatter As New BinaryFormatter()
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

    '--- data and TCP control
    ''' <summary>Copy for log text: every byte outside printable ASCII becomes "."; same length.</summary>
    Public Function ConvertNonAscii(b As Byte()) As Byte()
        Return Array.ConvertAll(b, Function(x) If(x >= 32 AndAlso x < 127, x, CByte(46)))
    End Function

    ''' <summary>Inverse of the initMsgString setters: UTF-8 text with CR as "\r" and LF as "\n"; Nothing gives "".</summary>
    Public Function asciiOctets2String(b As Byte()) As String
        If b Is Nothing Then Return ""
        Return Text.Encoding.UTF8.GetString(b).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ''' <summary>The text after key= in a command item; "" when the key is absent.</summary>
    Public Function GetSetState(text As String, key As String) As String
        Dim i As Integer = text.IndexOf(key & "=", StringComparison.Ordinal)
        If i < 0 Then Return ""
        Return text.Substring(i + key.Length + 1)
    End Function

    '--- licence and logs
    ''' <summary>Lowest playerid from 1 that no unit uses; -1 past 255, as tzdsocket sends it in a byte.</summary>
    Public Function GetNextID(units As List(Of TZDUnit)) As Integer
        Dim id As Integer = 1
        While units.Exists(Function(u) u.playerid = id)
            id += 1
        End While
        Return If(id <= Byte.MaxValue, id, -1)
    End Function

    ''' <summary>Licensed number of units; 0 without an interface or a licence.</summary>
    Public Function GetPlayerCount(licence As TLLInterface) As Integer
        If licence Is Nothing OrElse licence.MyLicense Is Nothing Then Return 0
        Return licence.MyLicense.Quantity
    End Function

    ''' <summary>Files under logs (subfolders included) as "logs/..." paths, newest first.</summary>
    Public Function GetLogs() As List(Of String)
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim logDir As New DirectoryInfo(Path.Combine(baseDir, "logs"))
        If Not logDir.Exists Then Return New List(Of String)
        Dim files = logDir.GetFiles("*", SearchOption.AllDirectories)
        Return files.OrderByDescending(Function(f) f.LastWriteTime).
            Select(Function(f) f.FullName.Substring(baseDir.TrimEnd(Path.DirectorySeparatorChar).Length + 1).Replace("\"c, "/"c)).ToList()
    End Function

    '--- GPIO
    ''' <summary>
    ''' The LWRP value of KEY in msg: the text after "KEY:" up to the next blank outside quotes,
    ''' quotes kept; "" when the key is absent. Only whole keys match ("GPO" not in "NGPO").
    ''' </summary>
    Public Function get_lwrpval(msg As String, key As String) As String
        Dim m = System.Text.RegularExpressions.Regex.Match(msg, "(?<!\S)" & System.Text.RegularExpressions.Regex.Escape(key) & ":((?:""[^""]*""?|[^\s""])*)")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    ''' <summary>
    ''' Queues the control of pin (1-5) on each port in the unit's command list (replayed after
    ''' the delay). pinstate 76 (L) is active, 72 (H) inactive; momentary types act on L only.
    ''' </summary>
    Public Sub ProcessDelayControl(unit As TZDUnit, ports As List(Of AxiaControl), pinstate As String, pin As Integer, ember As Boolean)
        Dim state As Integer = CInt(pinstate)
        For Each p In ports
            Dim t As AxiaControl.ControlType = p.PinType(pin)
            If t = AxiaControl.ControlType.none Then Continue For
            If t <= AxiaControl.ControlType.pulse10 AndAlso state <> 76 Then Continue For
            If ember Then
                unit.AddCommand(New emberplusdata With {.emberpluscontrol = t, .type = state}, CommandList.CommandType.EMBER, Nothing)
            Else
                unit.AddCommand(New axiadata With {.axiacontrol = t, .type = state}, CommandList.CommandType.AXIA, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queues each Wheatstone control port's control with its state; the blade's WSServerGroup is
    ''' the return handle. Momentary types act on LVL:1 only.
    ''' </summary>
    Public Sub ProcessWSDelayControl(unit As TZDUnit, ports As List(Of WSControl), state As Boolean, port As Integer)
        For Each c In ports
            If c.type = AxiaControl.ControlType.none Then Continue For
            If c.type <= AxiaControl.ControlType.pulse10 AndAlso Not state Then Continue For
            unit.AddCommand(New wsdata With {.wscontrol = c.type, .type = state, .server = c.Server}, CommandList.CommandType.WS, unit.FindWSServerGroup(c.Server))
        Next
    End Sub

    ''' <summary>The guid of the blade whose connection is sender; "" if none.</summary>
    Public Function GetWSServerGUID(blades As Dictionary(Of WSServerGroup, TCPConnection), sender As TCPConnection) As String
        Dim kvp = GetWSServerGroup(blades, sender)
        Return If(kvp.Key Is Nothing, "", kvp.Key._guid)
    End Function

    ''' <summary>The blade entry whose connection is sender; the default pair (Key Nothing) if none.</summary>
    Public Function GetWSServerGroup(blades As Dictionary(Of WSServerGroup, TCPConnection), sender As TCPConnection) As KeyValuePair(Of WSServerGroup, TCPConnection)
        For Each kvp In blades.ToArray
            If kvp.Value Is sender Then Return kvp
        Next
        Return Nothing
    End Function

End Module
