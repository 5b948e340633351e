''' <summary>
''' Pairs a delayunit value with a control value, both set at construction.
''' </summary>
Public Class SubscribedLeaf
    Public delayunit As Integer
    Public control As Integer

    Public Sub New(unit As Integer, control As Integer)
        Me.delayunit = unit
        Me.control = control
    End Sub

End Class
