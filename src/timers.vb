' System.Timers.Timer subclasses that add no behavior, only a port and pin or a WSStatus carried
' with each timer.
Imports System.Timers


Public Class GPIOTimer
    Inherits Timer

    Public port As Integer
    Public pin As Integer


    Public Sub New(port As Integer, pin As Integer)
        Me.port = port
        Me.pin = pin
    End Sub

End Class
Public Class WSGPIOTimer
    Inherits Timer

    Public status As WSStatus


    Public Sub New(status As WSStatus)
        Me.status = status
    End Sub

End Class
