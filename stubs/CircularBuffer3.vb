' Stand-in for ccsCircularBuffer.CircularBuffer3(Of T): a thread-safe ring buffer of fixed (growable)
' capacity, as the audio buffer providers use it (Put/Get/Count/Capacity/Clear).

Namespace ccsCircularBuffer

    Public Class CircularBuffer3(Of T)
        Private ReadOnly _lock As New Object
        Private _buffer As T()
        Private _head As Integer ' index of the oldest item
        Private _count As Integer

        Public Sub New(capacity As Integer)
            _buffer = New T(Math.Max(capacity, 0) - 1) {}
        End Sub

        ''' <summary>When True, Put drops the oldest items to make room; when False, Put stores only what fits.</summary>
        Public Property AllowOverwrite As Boolean

        Public Property Capacity As Integer
            Get
                SyncLock _lock
                    Return _buffer.Length
                End SyncLock
            End Get
            Set(value As Integer)
                SyncLock _lock
                    If value < 0 Then value = 0
                    If value = _buffer.Length Then Return
                    ' Keep the newest items in order when shrinking below the count.
                    Dim keep As Integer = Math.Min(_count, value)
                    Dim resized As T() = New T(value - 1) {}
                    Dim skip As Integer = _count - keep
                    For i As Integer = 0 To keep - 1
                        resized(i) = _buffer((_head + skip + i) Mod _buffer.Length)
                    Next
                    _buffer = resized
                    _head = 0
                    _count = keep
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _lock
                    Return _count
                End SyncLock
            End Get
        End Property

        ''' <summary>Stores items from data(offset..). Returns how many were stored.</summary>
        Public Function Put(data As T(), offset As Integer, count As Integer) As Integer
            SyncLock _lock
                Dim cap As Integer = _buffer.Length
                If count <= 0 OrElse cap = 0 Then Return 0
                Dim stored As Integer = count
                If AllowOverwrite Then
                    If count > cap Then
                        ' Only the last cap items can survive.
                        offset += count - cap
                        count = cap
                    End If
                    Dim over As Integer = _count + count - cap
                    If over > 0 Then
                        _head = (_head + over) Mod cap
                        _count -= over
                    End If
                Else
                    count = Math.Min(count, cap - _count)
                    stored = count
                End If
                Dim tail As Integer = (_head + _count) Mod cap
                Dim first As Integer = Math.Min(count, cap - tail)
                Array.Copy(data, offset, _buffer, tail, first)
                If count > first Then Array.Copy(data, offset + first, _buffer, 0, count - first)
                _count += count
                Return stored
            End SyncLock
        End Function

        ''' <summary>Takes up to count of the oldest items into data(offset..). Returns how many were taken.</summary>
        Public Function [Get](data As T(), offset As Integer, count As Integer) As Integer
            SyncLock _lock
                Dim n As Integer = Math.Min(count, _count)
                If n <= 0 Then Return 0
                Dim cap As Integer = _buffer.Length
                Dim first As Integer = Math.Min(n, cap - _head)
                Array.Copy(_buffer, _head, data, offset, first)
                If n > first Then Array.Copy(_buffer, 0, data, offset + first, n - first)
                _head = (_head + n) Mod cap
                _count -= n
                Return n
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock _lock
                _head = 0
                _count = 0
            End SyncLock
        End Sub
    End Class

End Namespace
