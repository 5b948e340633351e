''' <summary>
''' Contract for an inbound channel: it connects, raises dataReceived with a buffer and the count of
''' valid bytes, filters through access lists, and exposes identity, an init message and its
''' transport type.
''' </summary>
Public Interface dChannelReceive
    Sub connect()
    Sub disconnect()
    Property isConnected As Boolean
    Event dataReceived(ByVal data() As Byte, ByVal length As Integer)
    Property accessList As List(Of accessList)
    Property address As String
    Property name As String
    Property ctlid As Integer
    Property initMsg As Byte()
    Property initMsgString As String
    Property enabled As Boolean
    Property id As String
    Sub send(data() As Byte)
    Sub addACL(acl As accessList)
    Sub removeAcl(acl As accessList)
    Property loggingEnabled As Boolean
    ReadOnly Property type As dataType
    Property port As Integer

End Interface
''' <summary>
''' Outbound counterpart, with no access lists and no receive event.
''' </summary>
Public Interface dChannelSend
    Sub connect()
    Sub disconnect()
    Sub send(data() As Byte)
    Property address As String
    Property port As Integer
    Property id As String
    Property name As String
    Property ctlid As Integer
    Property initMsg As Byte()
    Property initMsgString As String
    Property enabled As Boolean
    Property loggingEnabled As Boolean
    ReadOnly Property type As dataType

End Interface
