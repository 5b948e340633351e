Imports Newtonsoft.Json

''' <summary>
''' State of the Axia Livewire GPIO link (LWRP on 127.0.0.1:93), shown in the web console.
''' The VER values are kept as the text the node sends.
''' </summary>
Public Class AxiaGPIO
    Public useAxia As Boolean = False
    Public AxiaConnected As Boolean = False
    <JsonIgnore>
    Public connection As TCPConnection
    Public ngpo As String = ""
    Public ngpi As String = ""
    Public nsrc As String = ""
    Public ndst As String = ""
    Public lwrp As String = ""
    Public devn As String = ""
    Public sysv As String = ""

    Public Sub AddConnection(c As TCPConnection)
        connection = c
    End Sub

    Public Sub ClearStatus()
        ngpo = "" : ngpi = "" : nsrc = "" : ndst = "" : lwrp = "" : devn = "" : sysv = ""
    End Sub
End Class

''' <summary>
''' An Axia GPO port whose five pins control a unit; snakeMode is the port's SRCA value.
''' </summary>
Public Class AxiaControl
    ''' <summary>0 = unassigned; pulse1..pulse10 are momentary, latch1..latch10 carry a state.</summary>
    Public Enum ControlType
        none = 0
        pulse1
        pulse2
        pulse3
        pulse4
        pulse5
        pulse6
        pulse7
        pulse8
        pulse9
        pulse10
        latch1
        latch2
        latch3
        latch4
        latch5
        latch6
        latch7
        latch8
        latch9
        latch10
    End Enum

    Public _port As Integer
    Public snakeMode As String = ""
    Public _pin1 As ControlType
    Public _pin2 As ControlType
    Public _pin3 As ControlType
    Public _pin4 As ControlType
    Public _pin5 As ControlType

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Public Property Pin1 As ControlType
        Get
            Return _pin1
        End Get
        Set(value As ControlType)
            _pin1 = value
        End Set
    End Property

    ''' <summary>The ControlType of pin 1 to 5.</summary>
    Public Function PinType(pin As Integer) As ControlType
        Return {_pin1, _pin2, _pin3, _pin4, _pin5}(pin - 1)
    End Function
End Class

''' <summary>
''' An Axia GPI port whose five pins show what a unit replays.
''' </summary>
Public Class AxiaStatus
    ''' <summary>Same names and values as AxiaControl.ControlType: a status pin replays that control.</summary>
    Public Enum Status
        none = 0
        pulse1
        pulse2
        pulse3
        pulse4
        pulse5
        pulse6
        pulse7
        pulse8
        pulse9
        pulse10
        latch1
        latch2
        latch3
        latch4
        latch5
        latch6
        latch7
        latch8
        latch9
        latch10
    End Enum

    Public _port As Integer
    Public _pin1 As Status
    Public _pin2 As Status
    Public _pin3 As Status
    Public _pin4 As Status
    Public _pin5 As Status

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>The Status of pin 1 to 5.</summary>
    Public Function PinStatus(pin As Integer) As Status
        Return {_pin1, _pin2, _pin3, _pin4, _pin5}(pin - 1)
    End Function
End Class

''' <summary>
''' A Wheatstone SLIO port on one blade (Server = blade guid, lowercase) that controls a unit.
''' </summary>
Public Class WSControl
    Public _port As Integer
    Public Server As String = ""
    Public type As AxiaControl.ControlType

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property
End Class

''' <summary>
''' A Wheatstone SLIO port on one blade that shows what a unit replays.
''' </summary>
Public Class WSStatus
    Public _port As Integer
    Public Server As String = ""
    Public type As AxiaStatus.Status

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property
End Class
