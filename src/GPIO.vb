' Timer subclasses that carry context for their Elapsed handlers: a control and integer type, a
' control alone, or an object, property and value for a delayed command; each only stores its
' constructor arguments.
Imports System.Timers

Public Class StaticGPIOTimer
    Inherits Timer
    Public control As AxiaControl.ControlType
    Public type As Integer
    Public Sub New(control As AxiaControl.ControlType, type As Integer)
        Me.control = control
        Me.type = type
    End Sub
End Class
Public Class PulseGPIOTimer
    Inherits Timer
    Public control As AxiaControl.ControlType
    Public Sub New(control As AxiaControl.ControlType)
        Me.control = control
    End Sub
End Class
Public Class DelayedCommandTimer
    Inherits Timer
    Public obj As Object
    Public prop As Object
    Public val As Object
    Public Sub New(obj As Object, prop As Object, val As Object)
        Me.obj = obj
        Me.val = val
        Me.prop = prop
    End Sub
End Class
