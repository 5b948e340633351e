' Keeps audio bytes in a fixed-size in-memory ring guarded by one lock, so writers and readers on
' different threads see consistent positions. Write copies data in at writePosition and wraps to
' index 0 at the end of the array. Read does not continue from where it last stopped: it starts a
' given distance behind writePosition and copies forward, wrapping the same way. Advance, Reset
' and Count work on byteCount, which starts at the capacity and which only Advance and ResetInner
' change.
Imports System

Public Class DordaTroCircularBuffer

    ''' <summary>
    ''' Backing array; ReSizeBuffer replaces it with ReDim without Preserve, so a resize leaves a
    ''' zeroed array of the new size.
    ''' </summary>
    Private buffer() As Byte
    Private ReadOnly lockObject As Object
    Public writePosition As Long
    Public readPosition As Long
    Private byteCount As Integer

    Public Event bufferFull()

    Public Sub New(size As Integer)
        ' ReDim takes the upper bound, so a size of 4 gives indices 0 to 3.
        ReDim buffer(size - 1)
        lockObject = New Object
        readPosition = 0
        writePosition = 0
        byteCount = buffer.Length
    End Sub

    ''' <summary>
    ''' Copies in at most two parts, the tail of the array and then its start. For example, with
    ''' length 8, writePosition 6 and count 5, two bytes go to 6 and 7, the position wraps to 0,
    ''' three bytes go to 0 to 2, and writePosition ends at 3. The count must not exceed the array
    ''' length, or the second copy runs past the end and Array.Copy throws.
    ''' </summary>
    Public Function Write(data() As Byte, offset As Integer, count As Integer) As Integer
        SyncLock (lockObject)
            Dim bytesWritten As Integer = 0
            Dim bytesToWriteFirst As Integer = Math.Min(buffer.Length - writePosition, count)
            Array.Copy(data, offset, buffer, writePosition, bytesToWriteFirst)
            writePosition += bytesToWriteFirst
            ' Brings the position back to 0 when the first copy filled the array to its end.
            writePosition = writePosition Mod buffer.Length

            bytesWritten += bytesToWriteFirst
            If (bytesWritten < count) Then
                Array.Copy(data, offset + bytesWritten, buffer, writePosition, count - bytesWritten)
                writePosition += (count - bytesWritten)
                bytesWritten = count
            End If

            Return bytesWritten
        End SyncLock
    End Function

    Public Sub ReSizeBuffer(size As Integer)
        SyncLock (lockObject)
            ReDim buffer(size - 1)
            ' Positions are reduced into the new length so later copies start inside the array.
            writePosition = writePosition Mod buffer.Length
            readPosition = readPosition Mod buffer.Length
        End SyncLock
    End Sub


    ''' <summary>
    ''' readPositionoffset is how far behind writePosition the read starts. For example, with length
    ''' 8, writePosition 2 and offset 5, the first branch gives 8 - 3 = 5, and a count of 4 reads 5
    ''' to 7 and then index 0.
    ''' </summary>
    Public Function Read(data() As Byte, offset As Integer, count As Integer, readPositionoffset As Long) As Integer
        SyncLock (lockObject)

            ' When the offset equals writePosition, this branch yields the array length, the first
            ' copy is empty, and the Mod below moves reading to index 0.
            If (writePosition - readPositionoffset) < 1 Then
                readPosition = (buffer.Length - (readPositionoffset - writePosition))
            Else
                readPosition = writePosition - readPositionoffset
            End If
            Dim bytesRead As Integer = 0
            Dim bytesToReadFirst As Integer = Math.Min(buffer.Length - readPosition, count)
            Array.Copy(buffer, readPosition, data, offset, bytesToReadFirst)
            bytesRead += bytesToReadFirst
            readPosition += bytesToReadFirst
            readPosition = readPosition Mod buffer.Length

            If (bytesRead < count) Then
                Array.Copy(buffer, readPosition, data, offset + bytesRead, count - bytesRead)
                readPosition += (count - bytesRead)
                bytesRead = count
            End If

            Return bytesRead
        End SyncLock
    End Function

    Public ReadOnly Property MaxLength As Integer
        Get
            Return buffer.Length
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            SyncLock (lockObject)
                Return byteCount
            End SyncLock
        End Get
    End Property

    Public Sub Reset()
        SyncLock (lockObject)
            ResetInner()
        End SyncLock
    End Sub

    Private Sub ResetInner()
        byteCount = 0
        readPosition = 0
        writePosition = 0
    End Sub

    ''' <summary>
    ''' Skipping at least byteCount bytes clears both positions and the count instead of moving the
    ''' read position.
    ''' </summary>
    Public Sub Advance(count As Integer)
        SyncLock (lockObject)
            If (count >= byteCount) Then
                ResetInner()
            Else
                byteCount -= count
                readPosition += count
                readPosition = readPosition Mod MaxLength
            End If
        End SyncLock
    End Sub
End Class
