Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports NAudio.Wave
Imports TreeksLicensingLibrary2.EasyIntegration

''' <summary>
''' Shared helper functions used across the service.
''' </summary>
Public Module Helpers

    '--- audio (unit issue)
    Public Function TimeSpanToBytes(t As TimeSpan, wf As WaveFormat) As Long
        Throw New NotImplementedException()
    End Function

    Public Function CheckASIO() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function GetWaveInDevices() As List(Of WaveOutOptions)
        Throw New NotImplementedException()
    End Function

    Public Function GetWaveOutDevices() As List(Of WaveOutOptions)
        Throw New NotImplementedException()
    End Function

    Public Sub WriteToBinaryFile(Of T)(filePath As String, objectToWrite As T, Optional append As Boolean = False)
        Throw New NotImplementedException()
    End Sub

    Public Function ReadFromBinaryFile(Of T)(filePath As String) As T
        Throw New NotImplementedException()
    End Function

    '--- data and TCP control
    Public Function ConvertNonAscii(b As Byte()) As Byte()
        Throw New NotImplementedException()
    End Function

    Public Function asciiOctets2String(b As Byte()) As String
        Throw New NotImplementedException()
    End Function

    Public Function GetSetState(text As String, key As String) As String
        Throw New NotImplementedException()
    End Function

    '--- licence and logs
    Public Function GetNextID(units As List(Of TZDUnit)) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetPlayerCount(licence As TLLInterface) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetLogs() As List(Of String)
        Throw New NotImplementedException()
    End Function

    '--- GPIO
    Public Function get_lwrpval(msg As String, key As String) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ProcessDelayControl(unit As TZDUnit, ports As List(Of AxiaControl), pinstate As String, pin As Integer, ember As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Sub ProcessWSDelayControl(unit As TZDUnit, ports As List(Of WSControl), state As Boolean, port As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Function GetWSServerGUID(blades As Dictionary(Of WSServerGroup, TCPConnection), sender As TCPConnection) As String
        Throw New NotImplementedException()
    End Function

    Public Function GetWSServerGroup(blades As Dictionary(Of WSServerGroup, TCPConnection), sender As TCPConnection) As KeyValuePair(Of WSServerGroup, TCPConnection)
        Throw New NotImplementedException()
    End Function

End Module
