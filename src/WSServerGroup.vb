' Serializable description of a server group whose identity is a GUID string.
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



<Serializable> _
Public Class WSServerGroup
    Public groupname As String = ""
    Public name As String = ""
    Public _guid As String
    Public sliocount As Integer = 192
    Public model As String = ""
    Public version As String = ""
    Public id As String = ""
    Public strDescription As String
    ''' <summary>
    ''' An empty _guid gets a new GUID. id copies the final _guid and strDescription starts as the
    ''' friendly name, so a later change to one field does not update the other.
    ''' </summary>
    Sub New(ByVal groupname As String, ByVal _guid As String, ByVal friendlyname As String)
        If _guid = "" Then
            Me._guid = System.Guid.NewGuid.ToString
        Else
            Me._guid = _guid
        End If
        id = Me._guid
        name = friendlyname
        Me.groupname = groupname
        strDescription = name
    End Sub


End Class
