''' <summary>
''' Holds the newest integer samples up to Capacity and reports their rounded average; the bound is
''' enforced only inside Enqueue.
''' </summary>
Public Class sampleRateQueue(Of T)
    Private queue As Queue(Of Integer)
    Public Sub New(initialCapacity As Integer)
        Me.Capacity = initialCapacity
        queue = New Queue(Of Integer)(initialCapacity)
    End Sub
    Private _Capacity As Integer
    Public Property Capacity As Integer
        Get
            Return Me._Capacity
        End Get
        Set(value As Integer)
            Me._Capacity = value
        End Set
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return queue.Count
        End Get
    End Property
    Public ReadOnly Property Average As Integer
        Get
            ' CInt rounds half to even, so samples 2 and 3 average to 2; an empty queue gives 0.
            Return If(queue.Count > 0, CInt(queue.Average()), 0)
        End Get
    End Property
    Public Function Enqueue(item As Integer) As Integer
        queue.Enqueue(item)
        ' After the capacity was lowered, the extra oldest items drop out here too.
        While queue.Count > Me.Capacity + 1
            queue.Dequeue()
        End While
        ' With capacity 3 and four items held, the oldest is removed and returned; otherwise 0 is
        ' returned.
        Return If(queue.Count > Me.Capacity, queue.Dequeue(), 0)
    End Function
    Public Function Peek() As Integer
        ' Throws InvalidOperationException when the queue is empty.
        Return queue.Peek()
    End Function
End Class
