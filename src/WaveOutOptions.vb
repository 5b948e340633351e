''' <summary>
''' One audio channel or device: ID is the driver channel (or device) index.
''' </summary>
Public Class WaveOutOptions
    Public Property ID As Integer
    Public Property FriendlyName As String = ""
End Class

''' <summary>
''' One pending "zero this output pair" request. ccAsioOut zeroes the pair on three ASIO callbacks
''' (it expires once counted twice), so both halves of the driver's double buffer are silenced.
''' </summary>
Public Class AsioClearObject
    Public index As Integer
    Private _count As Integer = 0

    Public Sub New(ByVal index As Integer)
        Me.index = index
    End Sub

    Public ReadOnly Property expired As Boolean
        Get
            Return _count >= 2
        End Get
    End Property

    Public Sub IncrementCount()
        _count += 1
    End Sub
End Class
