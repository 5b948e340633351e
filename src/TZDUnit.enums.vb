''' <summary>
''' Transport kinds that a channel reports through its type property.
''' </summary>
Public Enum dataType
    tcp
    udp
    tcpclient
End Enum
