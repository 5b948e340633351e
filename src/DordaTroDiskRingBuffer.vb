' Spreads one large byte ring over a set of equal-sized files on disk, so recorded audio can
' survive a restart. Write appends through one writer per file and moves to the next file at each
' file's end, wrapping after the last. Read walks the same files through separate read streams.
' Positions are global offsets into the whole ring, and GetIndex and GetPosition turn them into a
' file number and an offset within that file. After every write, and again in dispose, the write
' position and a UTC time are saved to an index file. OpenFileStream reads that file back, resumes
' at the saved position, and writes zeros to cover the time that has passed since.
Option Compare Text
Imports System.IO

Imports System
Imports NAudio.Wave

Public Class DordaTroDiskRingBuffer
    Private hand As IntPtr
    Private buffer As FileStream
    Private ReadOnly lockObject As Object
    Private writePosition As Long
    Private readPosition As Long
    Private byteCount As Integer
    ''' <summary>
    ''' Bytes per file, not the whole ring; the ring total is this times FileStorageCount.
    ''' </summary>
    Public size As ULong
    ''' <summary>
    ''' These lists are parallel and indexed by file number; oStream(i) and bw(i) share one file,
    ''' and iStream(i) and br(i) share the same file.
    ''' </summary>
    Dim oStream As New List(Of System.IO.FileStream)()
    Dim iStream As New List(Of System.IO.FileStream)()
    Dim bw As New List(Of System.IO.BinaryWriter)()
    Dim br As New List(Of System.IO.BinaryReader)()
    ''' <summary>
    ''' Set when Write wraps back to position 0, and reported through AudioLooped.
    ''' </summary>
    Dim _haslooped As Boolean = False
    Dim counter As Integer = 0
    Dim readcounter As Integer = 0
    ''' <summary>
    ''' readindex and writeindex say which file the read and write streams are currently in.
    ''' </summary>
    Public readindex As Integer = 0
    Public writeindex As Integer = 0
    Public readcount As Integer = 0
    Public writecount As Integer = 0
    Public firstread As Boolean = True

    Public _filestoragecount As Long = 8
    Public storagelocation As String = ""

    Public fileStreamOpen As Boolean = False
    Public _indexostream As FileStream
    Public _indexbw As BinaryWriter

    Public waveFormat As WaveFormat

    ''' <summary>
    ''' The size argument is the whole ring. The / operator divides in floating point, so the
    ''' per-file share is rounded when stored; 1000 bytes over 3 files gives 333.
    ''' </summary>
    Public Sub New(size As ULong, index As Integer, filestoragecount As Integer, waveformat As WaveFormat, Optional storagelocation As String = "")

        _filestoragecount = filestoragecount
        Me.size = size / filestoragecount
        Me.waveFormat = waveformat
        delaydivisor = Me.waveFormat.SampleRate
        readPosition = 0
        writePosition = 0

        Me.storagelocation = storagelocation

        lockObject = New Object()

        ' Runs last, because it needs size, waveFormat, storagelocation and the lock already set.
        OpenFileStream(index, filestoragecount)


    End Sub

    Dim _delaydivisor As Integer = 48000
    Public Property delaydivisor As Integer
        Get
            Return _delaydivisor
        End Get
        Set(value As Integer)
            _delaydivisor = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so the count stays as the constructor set it.
    ''' </summary>
    Public Property FileStorageCount As Long
        Get
            Return _filestoragecount
        End Get
        Set(value As Long)

        End Set
    End Property

    Public Sub OpenFileStream(index As Integer, filestoragecount As Integer)
        Dim loc As String = ""

        ' An empty location means the application's own directory.
        If storagelocation = "" Then

            loc = My.Application.Info.DirectoryPath
        Else
            loc = storagelocation
        End If

        For i As Integer = 0 To filestoragecount - 1
            ' Files are named after the index and a 1-based number, for example "3_01.bin". The
            ' write stream shares Read so the read stream on the next line can open the same file.
            Dim fs As New IO.FileStream(loc & "\" & index & "_0" & (i + 1) & ".bin", FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.Read)
            ' FileMode.Open relies on the file the line above has just created, and ReadWrite
            ' sharing is needed because a writer already holds it.
            Dim ifs As New IO.FileStream(loc & "\" & index & "_0" & (i + 1) & ".bin", FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim fsw As New IO.BinaryWriter(fs)
            Dim ifsr As New IO.BinaryReader(ifs)
            oStream.Add(fs)
            iStream.Add(ifs)
            bw.Add(fsw)
            br.Add(ifsr)
            ' Writing one zero byte at size - 1 makes each file at least size bytes long without
            ' touching earlier content, so reads anywhere in it find data.
            fs.Seek(size - 1, IO.SeekOrigin.Begin)
            fs.WriteByte(0)
            fs.Flush()
            fs.Position = 0
            ifs.Position = 0

        Next

        If System.IO.File.Exists(loc & "\" & index & "_index.bin") Then

            Dim indexText As String = My.Computer.FileSystem.ReadAllText(loc & "\" & index & "_index.bin", System.Text.Encoding.UTF8)

            Try

                ' The saved text is the position, "&", the time, "&"; only the first two fields
                ' are used.
                Dim bits As String() = indexText.Split("&")
                If bits.Length >= 2 Then
                    Dim filelengthdiff As Long = 0
                    'read the bytes and compare them too writeposition - now
                    Dim indexbytepointer As Long = CLng(bits(0))
                    ' The format matches the one Write and dispose use, and both sides use UTC.
                    Dim parseddatetime As DateTime = System.DateTime.ParseExact(bits(1), "dd/MM/yyyy HH:mm:ss.ffff", Globalization.CultureInfo.CurrentCulture)
                    Dim datetimenow As DateTime = DateTime.UtcNow

                    Dim timecomparison As System.TimeSpan = datetimenow.Subtract(parseddatetime)
                    ' For a gap of 24 hours or more, filelengthdiff stays 0 and writing resumes at
                    ' the saved position with no zeros added.
                    If timecomparison.TotalMinutes < 1440 Then
                        'less than a 24 hour gap
                        Dim gapLength As Long = Helpers.TimeSpanToBytes(timecomparison, waveFormat)
                        Dim new_index_pos = indexbytepointer + gapLength
                        ' Both branches yield the same count of bytes for the gap. For example,
                        ' with pointer 900, a 200-byte gap and a maximum of 999, the result is 99
                        ' + 101 = 200.
                        If new_index_pos >= (filestoragecount * size - 1) Then
                            'too close to the end writing new_index_pos
                            'write the max
                            Dim maxlength As Long = filestoragecount * size - 1
                            Dim length_to_write = new_index_pos - maxlength

                            filelengthdiff = ((maxlength - indexbytepointer) + length_to_write)


                        Else
                            'new_index_pos is less
                            filelengthdiff = new_index_pos - indexbytepointer
                        End If
                    End If
                    ' The index stream is opened and fileStreamOpen set before the zeros are
                    ' written, because Write does nothing while fileStreamOpen is False.
                    _indexostream = New FileStream(loc & "\" & index & "_index.bin", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.Read)
                    fileStreamOpen = True
                    SetWritePosition(indexbytepointer)

                    ' Write carries the zeros across file ends and the ring end, as it does for
                    ' audio.
                    writeSilence(filelengthdiff, waveFormat)
                    Return
                End If

            Catch ex As Exception
                ' Start over at position 0 with the index stream opened once, below.
                _indexostream?.Dispose()
                SetWritePosition(0)
            End Try
            indexText = Nothing

        End If
        ' Reached with no index file, fewer than two fields or any error restoring it; writing then
        ' starts at position 0.
        _indexostream = New FileStream(loc & "\" & index & "_index.bin", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.Read)
        fileStreamOpen = True

    End Sub

    ''' <summary>
    ''' Writes count zero bytes in chunks of one second of audio for the given format, with a
    ''' shorter final chunk. For example, 192000 bytes per second and a count of 500000 gives
    ''' 192000, 192000 and 116000.
    ''' </summary>
    Sub writeSilence(count As Long, waveformat As NAudio.Wave.WaveFormat)
        Dim totalWritten As Long = 0
        Dim secondslength As Long = Helpers.TimeSpanToBytes(New TimeSpan(0, 0, 1), waveformat)
        Dim silence(secondslength - 1) As Byte
        While totalWritten < count
            Dim n As Long = Math.Min(secondslength, count - totalWritten)
            Write(silence, 0, n)
            totalWritten += n

        End While



    End Sub


    Public Sub dispose()
        ' Under the lock, so a flush or refill running on another thread finishes before the streams
        ' close.
        SyncLock lockObject
        ' Cleared first, so any Write or Read made afterwards returns 0.
        fileStreamOpen = False
        _indexostream.Position = 0
        Dim longstring As String = writePosition.ToString
        Dim datestring As String = DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss.ffff")

        ' The index file is overwritten from position 0 without being truncated, so a shorter
        ' string leaves older characters after it; the trailing "&" keeps the first two split
        ' fields intact. The length is taken from a string that uses ":", which encodes to one
        ' byte just as "&" does, so it matches.
        _indexostream.Write(System.Text.Encoding.UTF8.GetBytes(longstring & "&" & datestring & "&"), 0, System.Text.Encoding.UTF8.GetBytes(longstring & ":" & datestring & "&").Count)

        'add the date time value
        _indexostream.Flush()
        _indexostream.Close()
        _indexostream.Dispose()
        For i = 0 To oStream.Count - 1
            oStream(i).Close()
            oStream(i).Dispose()
        Next
        For i = 0 To iStream.Count - 1
            iStream(i).Close()
            iStream(i).Dispose()
        Next
        For i = 0 To bw.Count - 1
            bw(i).Close()
            bw(i).Dispose()
        Next
        ' br is filled together with bw, so both lists have the same count.
        For i = 0 To bw.Count - 1
            br(i).Close()
            br(i).Dispose()
        Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' File number for a global position; with size 1000, position 2500 is in file 2.
    ''' </summary>
    Public Function GetIndex(ByVal position As Long)
        Return CInt(Fix(position / size))
    End Function

    ''' <summary>
    ''' Offset inside that file: 2500 - 2 * 1000 = 500.
    ''' </summary>
    Public Function GetPosition(ByVal position As Long, ByVal fileIndex As Long)
        Return CLng(position - (fileIndex * size))
    End Function

    ''' <summary>
    ''' Returns count when the streams are open and 0 otherwise. Data is written up to the end of
    ''' the current file, and each further file is entered at offset 0.
    ''' </summary>
    Public Function Write(data() As Byte, offset As Integer, count As Integer) As Integer
        SyncLock (lockObject)
            If fileStreamOpen Then


                Dim bytesWritten As Integer = 0

                ' Resets to 0 once the position reaches one byte short of the ring total, and
                ' records that the ring has looped.
                If writePosition >= (FileStorageCount * size - 1) Then
                    writePosition = 0
                    _haslooped = True
                End If
                Dim index As Integer = writeindex

                ' Space left in the current file; with size 1000, the stream at 800 and a count of
                ' 500, 200 bytes go here and 300 go to the next file.
                Dim towrite As Integer = Math.Min(size - oStream(writeindex).Position, count)
                bw(writeindex).Write(data, offset, towrite)

                bw(writeindex).Flush()

                bytesWritten += towrite
                incrementWritePointer(towrite)

                While bytesWritten < count
                    If writeindex >= (oStream.Count - 1) Then
                        writeindex = 0
                    Else
                        writeindex = writeindex + 1
                    End If

                    oStream(writeindex).Position = 0

                    towrite = Math.Min(size - oStream(writeindex).Position, count - bytesWritten)

                    bw(writeindex).Write(data, offset + bytesWritten, towrite)
                    bytesWritten += towrite

                    incrementWritePointer(towrite)


                End While

                ' A write that ended exactly at a file's end switches to the next file now, so the
                ' next Write starts there at 0.
                If (oStream(writeindex).Position = size) Then
                    If writeindex >= (oStream.Count - 1) Then
                        writeindex = 0
                    Else
                        writeindex = writeindex + 1
                    End If
                    oStream(writeindex).Position = 0
                End If

                ' Any exception while updating the index is caught and dropped, so the audio write
                ' still returns its count.
                Try
                    _indexostream.Position = 0


                    Dim longstring As String = writePosition.ToString
                    Dim datestring As String = DateTime.UtcNow.ToString("dd/MM/yyyy HH:mm:ss.ffff")

                    _indexostream.Write(System.Text.Encoding.UTF8.GetBytes(longstring & "&" & datestring & "&"), 0, System.Text.Encoding.UTF8.GetBytes(longstring & ":" & datestring & "&").Count)
                Catch ex As Exception

                End Try



                Return bytesWritten
            Else
                Return 0
            End If

        End SyncLock
    End Function

    Public ReadOnly Property AudioLooped As Boolean
        Get
            Return _haslooped
        End Get

    End Property

    ''' <summary>
    ''' Moves the read stream of the target file to the offset within that file, and rewinds the
    ''' other read streams.
    ''' </summary>
    Public Sub SetReadPosition(ByVal newposition As ULong)
        SyncLock lockObject
        Dim point As Long = iStream(readindex).Position
        ' A position equal to the ring total is the ring start.
        newposition = newposition Mod (FileStorageCount * size)
        readindex = GetIndex(newposition)
        point = GetPosition(newposition, readindex)

        iStream(readindex).Position = point

        readPosition = newposition
        ResetReadCounter(readindex)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same mapping as SetReadPosition, applied to the write streams and writePosition.
    ''' </summary>
    Public Sub SetWritePosition(ByVal newposition As ULong)
        SyncLock lockObject
        Dim point As Long = oStream(writeindex).Position
        ' A position equal to the ring total (a write that ended at the ring end) is the ring start.
        newposition = newposition Mod (FileStorageCount * size)
        writeindex = GetIndex(newposition)
        point = GetPosition(newposition, writeindex)

        oStream(writeindex).Position = point

        writePosition = newposition
        ResetWriteCounter(writeindex)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Changes only the per-file size used in position arithmetic; the files themselves keep their
    ''' length.
    ''' </summary>
    Public Sub ReSizeBuffer(size As Integer)
        Me.size = size
    End Sub

    ''' <summary>
    ''' Mirrors Write over the read streams: read to the end of the current file, then continue from
    ''' offset 0 of the next files. bytesRead sums what the readers actually returned, while the
    ''' pointer moves by the amount requested.
    ''' </summary>
    Public Function Read(data() As Byte, offset As Integer, count As Integer) As Integer
        SyncLock (lockObject)
            If Not fileStreamOpen Then Return 0

            Dim bytesRead As Integer = 0

            If readPosition >= (FileStorageCount * size) Then
                readPosition = 0
            End If



            Dim toRead As Integer = Math.Min(size - iStream(readindex).Position, count)

            bytesRead = br(readindex).Read(data, offset, toRead)
            incrementReadPointer(toRead)


            While bytesRead < count

                If readindex >= (iStream.Count - 1) Then
                    readindex = 0

                Else
                    readindex = readindex + 1

                End If

                iStream(readindex).Position = 0

                toRead = Math.Min(size - iStream(readindex).Position, count - bytesRead)

                bytesRead += br(readindex).Read(data, offset + bytesRead, toRead)

                incrementReadPointer(toRead)

            End While


            ' Like the same step in Write: a read that ended exactly at a file's end moves on to
            ' the next file.
            If (iStream(readindex).Position = size) Then
                If readindex >= (iStream.Count - 1) Then
                    readindex = 0
                Else
                    readindex = readindex + 1
                End If

                iStream(readindex).Position = 0

            End If


            Return bytesRead

        End SyncLock
    End Function

    ''' <summary>
    ''' Wraps the global write position past the ring total. With a total of 8000, 7900 + 200 gives
    ''' 100; a sum exactly equal to the total is kept, and the check at the start of the next Write
    ''' resets it to 0.
    ''' </summary>
    Sub incrementWritePointer(amount As Integer)

        If writePosition + amount > (FileStorageCount * size) Then
            writePosition = writePosition + amount - (FileStorageCount * size)
        Else
            writePosition = writePosition + amount
        End If

    End Sub

    Sub incrementReadPointer(amount As Integer)

        If readPosition + amount > (FileStorageCount * size) Then
            readPosition = ((FileStorageCount * size) - readPosition + amount)
        Else
            readPosition = readPosition + amount
        End If

    End Sub

    ''' <summary>
    ''' Returns the per-file size, not the whole ring.
    ''' </summary>
    Public ReadOnly Property MaxLength As ULong
        Get

            Return size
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

    ''' <summary>
    ''' Only file 0's streams are rewound here; Read and Write set a stream to 0 whenever they move
    ''' into it.
    ''' </summary>
    Private Sub ResetInner()
        byteCount = 0
        readPosition = 0
        writePosition = 0
        writeindex = 0
        readindex = 0
        oStream(0).Position = 0
        iStream(0).Position = 0
    End Sub


    Public Property _Size As Long
        Get
            Return CLng(size)
        End Get
        Set(value As Long)

        End Set
    End Property

    ''' <summary>
    ''' The setter changes only the counter; no stream is moved.
    ''' </summary>
    Public Property _ReadPosition As Long
        Get
            Return readPosition
        End Get
        Set(value As Long)
            readPosition = value
        End Set
    End Property

    Public Property _WritePosition As Long
        Get
            Return writePosition
        End Get
        Set(value As Long)
            writePosition = value
        End Set
    End Property

    ''' <summary>
    ''' Moves reading forward with wraparound. With size 1000, 8 files and readPosition 7500, a
    ''' count of 1000 gives 500, which is file 0 at offset 500.
    ''' </summary>
    Public Sub JumpForward(count As Integer)
        SyncLock (lockObject)
            Dim point As Long = iStream(readindex).Position
            Dim newPosition As Long

            If readPosition + count >= (size * FileStorageCount) Then
                newPosition = CInt((readPosition + count) - (size * FileStorageCount))
            Else
                newPosition = CInt(readPosition + count)
            End If

            readindex = GetIndex(newPosition)
            point = GetPosition(newPosition, readindex)
            iStream(readindex).Position = point

            readPosition = newPosition
            ResetReadCounter(readindex)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Rewinds every read stream except the current one, so moving into any other file starts at
    ''' its beginning.
    ''' </summary>
    Sub ResetReadCounter(index As Integer)
        For i = 0 To iStream.Count - 1
            If i <> index Then
                iStream(i).Position = 0
            End If

        Next
    End Sub

    Sub ResetWriteCounter(index As Integer)
        For i = 0 To oStream.Count - 1
            If i <> index Then
                oStream(i).Position = 0
            End If

        Next
    End Sub

    ''' <summary>
    ''' Moves reading backward with wraparound. With a total of 8000, readPosition 300 and a count
    ''' of 500 give 7800; the value set from the stream position is replaced in both branches.
    ''' </summary>
    Public Sub JumpBackwards(count As Integer)
        SyncLock (lockObject)
            Dim point As Long = iStream(readindex).Position

            Dim newPosition As Long = point - count
            If readPosition - count < 0 Then
                newPosition = CInt((size * FileStorageCount) - (count - readPosition))
            Else
                newPosition = CInt(readPosition - count)
            End If

            readindex = GetIndex(newPosition)
            point = GetPosition(newPosition, readindex)
            iStream(readindex).Position = point

            readPosition = newPosition
            ResetReadCounter(readindex)
        End SyncLock

    End Sub


End Class
