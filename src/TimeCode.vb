''' <summary>
''' Holds calendar event records, a list that raises events when items are added or it empties, and
''' daylight-saving rules. dstObject owns two dstTime rules, one for the start and one for the end,
''' and forwards its properties to them. Its timezoneOffset setter copies the offset into both
''' rules, and getDateTimeUTC uses it to turn each rule's local occurrence into UTC. dstTime places
''' a rule (the nth weekday of a month at a clock time) in the current year through FindDay.
''' </summary>
Public Class CalendarEvent
    Public Property id As Integer
    Private _guid As String
    Public Property title As String = ""
    Private _extendedProps As extendedProps = New extendedProps
    ''' <summary>
    ''' Exposed as Object but backed by an extendedProps field; the setter casts, so assigning
    ''' anything other than an extendedProps instance or Nothing throws InvalidCastException.
    ''' </summary>
    Public Property extendedProps As Object
        Get
            Return _extendedProps
        End Get
        Set(value As Object)
            _extendedProps = CType(value, extendedProps)
        End Set
    End Property
    Private _start As String
    Property [start] As String
        Get
            Return _start
        End Get
        Set(value As String)
            _start = value
        End Set
    End Property
    Private _end As String
    Property [end] As String
        Get
            Return _end
        End Get
        Set(value As String)
            _end = value
        End Set
    End Property

    Public Sub New()
        _guid = System.Guid.NewGuid.ToString
    End Sub
End Class
Public Class extendedProps
    Public Property timezoneoffset As Integer = 0
    Public Property _guid As String = ""


    Public Sub New()
        _guid = System.Guid.NewGuid.ToString
    End Sub
End Class

''' <summary>
''' The methods shadow List(Of T) with Overloads, so the events fire only when callers hold the
''' object as a DelayList; calls made through a List(Of T) reference go straight to the base
''' methods.
''' </summary>
Public Class DelayList(Of T)
    Inherits List(Of T)

    Public Event OnAdd As EventHandler
    Public Event Empty As EventHandler

    Public Overloads Sub Add(item As T)
        ' OnAdd is raised before the item is stored, so handlers still see the old Count.
        RaiseEvent OnAdd(Me, Nothing)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Remove(item As T)
        MyBase.Remove(item)
        ' Checked after removal, so Empty fires when this call leaves the list empty, and also
        ' when the list was already empty.
        If Me.Count < 1 Then
            RaiseEvent Empty(Me, Nothing)
        End If
    End Sub

    Public Overloads Sub Clear()
        RaiseEvent Empty(Me, Nothing)
        MyBase.Clear()

    End Sub
End Class

Public Class dstObject
    Public Enum dstType
        start = 0
        [end] = 1
    End Enum
    Public dstStart As dstTime
    Public dstEnd As dstTime
    Private _enabled As Boolean
    Property enabled As Boolean
        Set(value As Boolean)
            _enabled = value
        End Set
        Get
            Return _enabled
        End Get
    End Property

    Private _tzd As String = "+00:00"

    Public Sub New()
        enabled = False

        _tzd = "+00:00"

        dstStart = New dstTime(dstObject.dstType.start)
        dstEnd = New dstTime(dstObject.dstType.end)
    End Sub


    Public Property timezoneOffset() As String
        Get
            Return _tzd
        End Get
        Set(ByVal value As String)
            ' The offset is pushed into both rules here, so it must be set through this property
            ' rather than _tzd for getDateTimeUTC to see it.
            _tzd = value
            dstEnd.normaltimezone = value
            dstStart.normaltimezone = value
        End Set
    End Property
    ''' <summary>
    ''' Current wall-clock time in the configured zone: the parsed offset is added to UTC now, e.g.
    ''' "-03:30" at 12:00 UTC gives 08:30.
    ''' </summary>
    Public ReadOnly Property currentTime As DateTime
        Get
            Dim timetoadd As New TimeSpan

            ' The sign is stripped before TryParse and reapplied by hand; only the Hours and
            ' Minutes of the result are kept, and a failed parse leaves a zero offset.
            If _tzd.Contains("+") Then
                TimeSpan.TryParse(_tzd.Replace("+", ""), timetoadd)
                timetoadd = New TimeSpan(timetoadd.Hours, timetoadd.Minutes, 0)
            Else

                TimeSpan.TryParse(_tzd.Replace("-", ""), timetoadd)

                timetoadd = New TimeSpan(timetoadd.Hours * -1, timetoadd.Minutes * -1, 0)

            End If
            Dim dateTimeNow = DateTime.Now
            dateTimeNow = dateTimeNow.ToUniversalTime
            dateTimeNow = dateTimeNow.Add(timetoadd)
            Return dateTimeNow
        End Get
    End Property
    ReadOnly Property StartDate()
        Get
            Return dstStart.getDateTimeUTC

        End Get
    End Property
    ReadOnly Property EndDate()
        Get
            Return dstEnd.getDateTimeUTC

        End Get
    End Property
    Property StartInterval As Integer
        Get
            Return dstStart.interval
        End Get
        Set(value As Integer)
            dstStart.interval = value
        End Set
    End Property
    Property EndInterval As Integer
        Get
            Return dstEnd.interval
        End Get
        Set(value As Integer)
            dstEnd.interval = value
        End Set
    End Property
    Property StartDay As Integer
        Get
            Return dstStart.day
        End Get
        Set(value As Integer)
            dstStart.day = value
        End Set
    End Property
    Property EndDay As Integer
        Get
            Return dstEnd.day
        End Get
        Set(value As Integer)
            dstEnd.day = value
        End Set
    End Property
    Property StartMonth As Integer
        Get
            Return dstStart.month
        End Get
        Set(value As Integer)
            dstStart.month = value
        End Set
    End Property
    Property EndMonth As Integer
        Get
            Return dstEnd.month
        End Get
        Set(value As Integer)
            dstEnd.month = value
        End Set
    End Property

    Public Property StartTime() As String
        Get
            Return dstStart.timestring
        End Get
        Set(ByVal value As String)
            dstStart.timestring = value
        End Set
    End Property
    Public Property EndTime() As String
        Get
            Return dstEnd.timestring
        End Get
        Set(ByVal value As String)
            dstEnd.timestring = value
        End Set
    End Property
    Public Property EndOffset As String
        Get
            Return dstEnd.offset
        End Get
        Set(value As String)
            dstEnd.offset = value
        End Set
    End Property
    Public Property StartOffset As String
        Get
            Return dstStart.offset
        End Get
        Set(value As String)
            dstStart.offset = value
        End Set
    End Property
End Class
''' <summary>
''' One DST transition rule: the interval-th occurrence of weekday day (0 = Sunday through 6 =
''' Saturday, as DayOfWeek) in month, at timestring in "H:m" form.
''' </summary>
Public Class dstTime

    Public interval As Integer = 1
    Public day As Integer = 1
    Public month As Integer = 1
    Public timestring As String = "00:00"
    Public hasRun As Boolean = False
    Public dateTime As DateTime
    Public offset As String = "00:00"
    Public utctime As DateTime
    Public normaltimezone As String = "+0"
    Public type As dstObject.dstType
    Public Sub New(ByVal type As dstObject.dstType)

        normaltimezone = normaltimezone
        Me.type = type

    End Sub
    ''' <summary>
    ''' FindDay supplies the date and ParseExact supplies hour and minute, accepting "2:5" as well
    ''' as "02:05" and throwing FormatException otherwise.
    ''' </summary>
    Public Function getDateTime() As DateTime

        Dim occurrenceDate As DateTime = FindDay(DateTime.Now.Year, month, day, interval)
        Dim clockTime As DateTime = DateTime.ParseExact(timestring, "H:m", Nothing)
        Return New DateTime(occurrenceDate.Year, occurrenceDate.Month, occurrenceDate.Day, clockTime.Hour, clockTime.Minute, 0)

    End Function
    ''' <summary>
    ''' Same occurrence converted to UTC: a negative normaltimezone is added and a positive one
    ''' subtracted, so "+02:00" with timestring "03:00" gives 01:00.
    ''' </summary>
    Public Function getDateTimeUTC() As DateTime

        Dim occurrenceDate As DateTime = FindDay(DateTime.Now.Year, month, day, interval)
        Dim clockTime As DateTime = DateTime.ParseExact(timestring, "H:m", Nothing)
        Dim timeToAdd As New TimeSpan

        If normaltimezone.Contains("-") Then
            TimeSpan.TryParse(normaltimezone.Replace("-", ""), timeToAdd)
            timeToAdd = New TimeSpan(timeToAdd.Hours, timeToAdd.Minutes, 0)
        Else
            TimeSpan.TryParse(normaltimezone.Replace("+", ""), timeToAdd)
            timeToAdd = New TimeSpan(timeToAdd.Hours * -1, timeToAdd.Minutes * -1, 0)
        End If


        Dim DateTimeOfOccurance As New DateTime(occurrenceDate.Year, occurrenceDate.Month, occurrenceDate.Day, clockTime.Hour, clockTime.Minute, 0)


        Return DateTimeOfOccurance.Add(timeToAdd)

    End Function

    ''' <summary>
    ''' Runs the same FindDay and ParseExact steps as getDateTime on candidate values and returns
    ''' the exception message, or an empty string when both succeed.
    ''' </summary>
    Public Function TestDateTime(_month, _day, _interval, _timestring) As String
        Try
            Dim occurrenceDate As DateTime = FindDay(DateTime.Now.Year, _month, _day, _interval)
            Dim clockTime As DateTime = DateTime.ParseExact(_timestring, "H:m", Nothing)
        Catch ex As Exception
            Return ex.Message.ToString
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Throws for occurance outside 1 to 5, and when the computed day falls past the month's last
    ''' day, e.g. a fifth Monday in a month that has four.
    ''' </summary>
    Public Function FindDay(ByVal year As Integer, ByVal month As Integer, ByVal Day As System.DayOfWeek, ByVal occurance As Integer) As System.DateTime

        If occurance <= 0 OrElse occurance > 5 Then
            Throw New Exception("Occurance is invalid")
        End If


        Dim firstOfMonth As New DateTime(year, month, 1)


        ' Days from the 1st to the first wanted weekday, wrapped into 0..6: if the 1st is a
        ' Tuesday (2) and Sunday (0) is wanted, -2 becomes 5, so the first Sunday is the 6th.
        Dim iAdd As Integer = CInt(Day) - CInt(firstOfMonth.DayOfWeek)
        If iAdd < 0 Then iAdd += 7


        ' Each further occurrence is seven days later; continuing the example, the second Sunday
        ' is 5 + 1 + 7 = 13.
        Dim iDay As Integer = iAdd + 1 + 7 * (occurance - 1)


        If iDay > (firstOfMonth.AddMonths(1) - firstOfMonth).Days Then
            Throw New Exception(String.Format("No {0} occurance(s) of {1} in the required month", occurance, Day.ToString()))
        End If

        Return New DateTime(year, month, iDay)


    End Function

End Class
