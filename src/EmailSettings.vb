' Plain data holders for settings: a reload request carrying a list of TZDUnit objects, named
' email groups of addresses under one server configuration, and a pairing of an MP3 writer with an
' identifier and a live or post stream type.
Option Compare Text
Option Explicit On
Imports System.Timers
Imports Newtonsoft.Json.Linq
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports WebSocketSharp

Imports WebSocketSharp.Server
Imports NAudio.Wave
Imports LameDLLWrap

Public Class ReloadSettings
    Public delayunits As List(Of TZDUnit)
    Public reload As Boolean
End Class
Public Class EmailSettings
    Public emailGroups As List(Of EmailGroup)
    Public Server As EmailServerSettings
End Class
Public Class PlayerLameClass
    Public lame As LameMP3FileWriter
    Public guid As String
    Public _streamtype As StreamType = StreamType.LIVE
    Enum StreamType
        LIVE = 0
        POST

    End Enum

    Public Sub New(ByVal lame As LameMP3FileWriter, ByVal guid As String, ByVal type As StreamType)
        Me.lame = lame
        Me.guid = guid
        Me._streamtype = type
    End Sub
End Class
Public Class EmailGroup
    Public groupname As String = ""
    Public address As New List(Of String)
    Public _guid As String
    ''' <summary>
    ''' An empty _guid gets a freshly generated GUID string; any other value is kept as given, so a
    ''' group rebuilt with its identifier keeps it.
    ''' </summary>
    Sub New(ByVal groupname As String, ByVal _guid As String)
        If _guid = "" Then
            Me._guid = System.Guid.NewGuid.ToString
        Else
            Me._guid = _guid
        End If
        Me.groupname = groupname
    End Sub
    Sub Add(ByVal address As String)
        Me.address.Add(address)
    End Sub
End Class
Public Class EmailServerSettings
    Public server As String = ""
    ''' <summary>
    ''' The port is held as text, not as a number.
    ''' </summary>
    Public port As String = ""
    Public auth As Boolean = False
    Public user As String = ""
    Public pass As String = ""
    Public mailfrom As String = ""

    Public sendAudio As Boolean = False
End Class
