' Stand-in for outside date-parsing code (DateTimeRoutines) that no package registry serves: a small working replacement written from its callers in Form1.20.vb.
Option Strict On

Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Finds dates and times in free text and parses them. Each TryParse function reports the first
''' date and/or time in the string, with its position, so a caller can cut it out and call again
''' for the next one.
''' Dates: 2020-01-31 (also with "/" or "."), 1/31/2020 (also with "-" or ".", 2- or 4-digit year;
''' month first for USA_DATE, day first for UK_DATE, and the other way round when the first number
''' cannot be a month), "January 31, 2020", "Jan. 31st 2020", "31 January 2020".
''' Times: 13:05, 1:05:30, 13:05:30.25, each with an optional AM/PM, and "5 pm".
''' A time belongs to a date when only a space, "T", a comma, "at" or "@" lies between them (or
''' a space, a comma or "on" when the time comes first).
''' </summary>
Public NotInheritable Class DateTimeRoutines

    Private Sub New()
    End Sub

    Public Enum DateTimeFormat
        USA_DATE
        UK_DATE
    End Enum

    ''' <summary>
    ''' What was found: the positions are character indexes in the string that was searched.
    ''' </summary>
    Public Class ParsedDateTime
        Private ReadOnly _indexOfDate As Integer
        Private ReadOnly _lengthOfDate As Integer
        Private ReadOnly _indexOfTime As Integer
        Private ReadOnly _absIndexOfTime As Integer
        Private ReadOnly _lengthOfTime As Integer
        Private ReadOnly _dateTime As DateTime

        Friend Sub New(ByVal indexOfDate As Integer, ByVal lengthOfDate As Integer, ByVal absIndexOfTime As Integer, _
                       ByVal lengthOfTime As Integer, ByVal value As DateTime)
            _indexOfDate = indexOfDate
            _lengthOfDate = lengthOfDate
            _absIndexOfTime = absIndexOfTime
            _lengthOfTime = lengthOfTime
            ' A time after its date is counted from the end of the date; otherwise from the start.
            If indexOfDate >= 0 AndAlso absIndexOfTime >= indexOfDate + lengthOfDate Then
                _indexOfTime = absIndexOfTime - (indexOfDate + lengthOfDate)
            Else
                _indexOfTime = absIndexOfTime
            End If
            _dateTime = value
        End Sub

        ''' <summary>Start of the date, or -1 when no date was found.</summary>
        Public ReadOnly Property IndexOfDate() As Integer
            Get
                Return _indexOfDate
            End Get
        End Property

        Public ReadOnly Property LengthOfDate() As Integer
            Get
                Return _lengthOfDate
            End Get
        End Property

        ''' <summary>
        ''' Start of the time counted from the end of the date when the time follows the date,
        ''' otherwise from the start of the string; -1 when no time was found.
        ''' </summary>
        Public ReadOnly Property IndexOfTime() As Integer
            Get
                Return _indexOfTime
            End Get
        End Property

        ''' <summary>Start of the time in the string, or -1 when no time was found.</summary>
        Public ReadOnly Property AbsIndexOfTime() As Integer
            Get
                Return _absIndexOfTime
            End Get
        End Property

        Public ReadOnly Property LengthOfTime() As Integer
            Get
                Return _lengthOfTime
            End Get
        End Property

        ''' <summary>
        ''' The date at 0:00 when only a date was found, today's date with the time when only a
        ''' time was found, or both.
        ''' </summary>
        Public ReadOnly Property DateTime() As DateTime
            Get
                Return _dateTime
            End Get
        End Property

        Public ReadOnly Property IsDateFound() As Boolean
            Get
                Return _indexOfDate >= 0
            End Get
        End Property

        Public ReadOnly Property IsTimeFound() As Boolean
            Get
                Return _absIndexOfTime >= 0
            End Get
        End Property
    End Class

#Region " Public functions "

    ''' <summary>Finds the first date in str.</summary>
    Public Shared Function TryParseDate(ByVal str As String, ByVal default_format As DateTimeFormat, ByRef parsed_date As ParsedDateTime) As Boolean
        parsed_date = Nothing
        Dim d As Found = FirstDate(str, default_format, 0)
        If d Is Nothing Then Return False
        parsed_date = New ParsedDateTime(d.Index, d.Length, -1, 0, d.Value)
        Return True
    End Function

    ''' <summary>Finds the first time in str.</summary>
    Public Shared Function TryParseTime(ByVal str As String, ByVal default_format As DateTimeFormat, ByRef parsed_time As ParsedDateTime) As Boolean
        parsed_time = Nothing
        Dim t As Found = FirstTime(str, 0)
        If t Is Nothing Then Return False
        parsed_time = New ParsedDateTime(-1, 0, t.Index, t.Length, System.DateTime.Today.Add(t.Value.TimeOfDay))
        Return True
    End Function

    ''' <summary>
    ''' Finds the first date or time in str, whichever comes first, together with the time or date
    ''' that belongs to it.
    ''' </summary>
    Public Shared Function TryParseDateOrTime(ByVal str As String, ByVal default_format As DateTimeFormat, ByRef parsed_date_time As ParsedDateTime) As Boolean
        parsed_date_time = Nothing
        Dim d As Found = FirstDate(str, default_format, 0)
        Dim t As Found = FirstTime(str, 0)
        If d Is Nothing AndAlso t Is Nothing Then Return False
        If d IsNot Nothing Then
            Dim paired As Found = TimeOfDate(str, d)
            If paired IsNot Nothing AndAlso (t Is Nothing OrElse Math.Min(d.Index, paired.Index) <= t.Index) Then
                parsed_date_time = New ParsedDateTime(d.Index, d.Length, paired.Index, paired.Length, d.Value.Add(paired.Value.TimeOfDay))
                Return True
            End If
        End If
        If d IsNot Nothing AndAlso (t Is Nothing OrElse d.Index < t.Index) Then
            parsed_date_time = New ParsedDateTime(d.Index, d.Length, -1, 0, d.Value)
        Else
            parsed_date_time = New ParsedDateTime(-1, 0, t.Index, t.Length, System.DateTime.Today.Add(t.Value.TimeOfDay))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds the first date in str that has a time belonging to it. False when there is none.
    ''' </summary>
    Public Shared Function TryParseDateTime(ByVal str As String, ByVal default_format As DateTimeFormat, ByRef parsed_date_time As ParsedDateTime) As Boolean
        parsed_date_time = Nothing
        If str Is Nothing Then Return False
        Dim start As Integer = 0
        Do
            Dim d As Found = FirstDate(str, default_format, start)
            If d Is Nothing Then Return False
            Dim t As Found = TimeOfDate(str, d)
            If t IsNot Nothing Then
                parsed_date_time = New ParsedDateTime(d.Index, d.Length, t.Index, t.Length, d.Value.Add(t.Value.TimeOfDay))
                Return True
            End If
            start = d.Index + d.Length
        Loop
    End Function

#End Region

#Region " Matching "

    Private Class Found
        Friend Index As Integer
        Friend Length As Integer
        Friend Value As DateTime
        Friend Sub New(ByVal index As Integer, ByVal length As Integer, ByVal value As DateTime)
            Me.Index = index
            Me.Length = length
            Me.Value = value
        End Sub
    End Class

    Private Const MonthNames As String = "jan(?:uary)?|feb(?:ruary)?|mar(?:ch)?|apr(?:il)?|may|june?|july?|aug(?:ust)?|sep(?:t(?:ember)?)?|oct(?:ober)?|nov(?:ember)?|dec(?:ember)?"

    ' 2020-01-31, 2020/01/31, 2020.01.31
    Private Shared ReadOnly IsoDate As New Regex("(?<![\d.\-/])(?<y>\d{4})(?<s>[\-/.])(?<m>\d{1,2})\k<s>(?<d>\d{1,2})(?!\d)", RegexOptions.CultureInvariant)
    ' 1/31/2020, 31.1.2020, 1-31-20
    Private Shared ReadOnly NumericDate As New Regex("(?<![\d.\-/])(?<a>\d{1,2})(?<s>[\-/.])(?<b>\d{1,2})\k<s>(?<y>\d{4}|\d{2})(?![\d])", RegexOptions.CultureInvariant)
    ' January 31, 2020 / Jan. 31st 2020
    Private Shared ReadOnly MonthFirstDate As New Regex("(?<![a-z])(?<m>" & MonthNames & ")\.?\s+(?<d>\d{1,2})(?:st|nd|rd|th)?,?\s+(?<y>\d{4})(?!\d)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ' 31 January 2020 / 31st of Jan, 2020
    Private Shared ReadOnly DayFirstDate As New Regex("(?<!\d)(?<d>\d{1,2})(?:st|nd|rd|th)?\s+(?:of\s+)?(?<m>" & MonthNames & ")\.?,?\s+(?<y>\d{4})(?!\d)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ' 13:05, 1:05:30 pm, 13:05:30.25
    Private Shared ReadOnly ClockTime As New Regex("(?<![\d:+])(?<h>\d{1,2}):(?<n>\d{2})(?::(?<s>\d{2})(?:[.,](?<f>\d{1,7}))?)?(?:\s?(?<p>[ap])\.?m\.?(?![a-z]))?(?![\d:])", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ' 5 pm, 11a.m.
    Private Shared ReadOnly HourTime As New Regex("(?<![\d:.])(?<h>\d{1,2})\s?(?<p>[ap])\.?m\.?(?![a-z])", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ' What may stand between a date and its time, or between a time and its date.
    Private Shared ReadOnly DateThenTime As New Regex("^(?:\s*|\s*[T@]\s*|\s*,\s*|\s*,?\s*at\s+|\s*-\s+)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly TimeThenDate As New Regex("^(?:\s+|\s*,\s*|\s*,?\s*on\s+)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' The first valid date at or after start; the longest one when two start at the same place.
    ''' </summary>
    Private Shared Function FirstDate(ByVal str As String, ByVal format As DateTimeFormat, ByVal start As Integer) As Found
        If String.IsNullOrEmpty(str) OrElse start >= str.Length Then Return Nothing
        Dim best As Found = Nothing
        For Each m As Match In IsoDate.Matches(str, start)
            best = Better(best, MakeDate(m, ToInt(m.Groups("y").Value), ToInt(m.Groups("m").Value), ToInt(m.Groups("d").Value)))
        Next
        For Each m As Match In NumericDate.Matches(str, start)
            Dim a As Integer = ToInt(m.Groups("a").Value)
            Dim b As Integer = ToInt(m.Groups("b").Value)
            Dim y As Integer = FullYear(m.Groups("y").Value)
            Dim f As Found
            If format = DateTimeFormat.USA_DATE Then
                f = MakeDate(m, y, a, b)
                If f Is Nothing Then f = MakeDate(m, y, b, a)
            Else
                f = MakeDate(m, y, b, a)
                If f Is Nothing Then f = MakeDate(m, y, a, b)
            End If
            best = Better(best, f)
        Next
        For Each m As Match In MonthFirstDate.Matches(str, start)
            best = Better(best, MakeDate(m, ToInt(m.Groups("y").Value), MonthNumber(m.Groups("m").Value), ToInt(m.Groups("d").Value)))
        Next
        For Each m As Match In DayFirstDate.Matches(str, start)
            best = Better(best, MakeDate(m, ToInt(m.Groups("y").Value), MonthNumber(m.Groups("m").Value), ToInt(m.Groups("d").Value)))
        Next
        Return best
    End Function

    ''' <summary>The first valid time at or after start.</summary>
    Private Shared Function FirstTime(ByVal str As String, ByVal start As Integer) As Found
        If String.IsNullOrEmpty(str) OrElse start >= str.Length Then Return Nothing
        Dim best As Found = Nothing
        For Each m As Match In ClockTime.Matches(str, start)
            Dim fraction As String = m.Groups("f").Value
            Dim ticks As Long = 0L
            If fraction.Length > 0 Then ticks = CLng(ToInt(fraction.PadRight(7, "0"c)))
            best = Better(best, MakeTime(m, ToInt(m.Groups("h").Value), ToInt(m.Groups("n").Value), _
                                         If(m.Groups("s").Success, ToInt(m.Groups("s").Value), 0), ticks, m.Groups("p").Value))
        Next
        For Each m As Match In HourTime.Matches(str, start)
            best = Better(best, MakeTime(m, ToInt(m.Groups("h").Value), 0, 0, 0L, m.Groups("p").Value))
        Next
        Return best
    End Function

    ''' <summary>
    ''' The time that belongs to date d: right after it, or else right before it; Nothing if none.
    ''' </summary>
    Private Shared Function TimeOfDate(ByVal str As String, ByVal d As Found) As Found
        Dim after As Found = FirstTime(str, d.Index + d.Length)
        If after IsNot Nothing AndAlso DateThenTime.IsMatch(str.Substring(d.Index + d.Length, after.Index - (d.Index + d.Length))) Then
            Return after
        End If
        Dim before As Found = Nothing
        Dim t As Found = FirstTime(str, 0)
        While t IsNot Nothing AndAlso t.Index + t.Length <= d.Index
            before = t
            t = FirstTime(str, t.Index + t.Length)
        End While
        If before IsNot Nothing AndAlso TimeThenDate.IsMatch(str.Substring(before.Index + before.Length, d.Index - (before.Index + before.Length))) Then
            Return before
        End If
        Return Nothing
    End Function

    Private Shared Function Better(ByVal best As Found, ByVal candidate As Found) As Found
        If candidate Is Nothing Then Return best
        If best Is Nothing Then Return candidate
        If candidate.Index < best.Index OrElse (candidate.Index = best.Index AndAlso candidate.Length > best.Length) Then
            Return candidate
        End If
        Return best
    End Function

    Private Shared Function MakeDate(ByVal m As Match, ByVal year As Integer, ByVal month As Integer, ByVal day As Integer) As Found
        If year < 1 OrElse year > 9999 OrElse month < 1 OrElse month > 12 Then Return Nothing
        If day < 1 OrElse day > System.DateTime.DaysInMonth(year, month) Then Return Nothing
        Return New Found(m.Index, m.Length, New DateTime(year, month, day))
    End Function

    Private Shared Function MakeTime(ByVal m As Match, ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer, _
                                     ByVal ticks As Long, ByVal ampm As String) As Found
        If ampm.Length > 0 Then
            If hour < 1 OrElse hour > 12 Then Return Nothing
            If hour = 12 Then hour = 0
            If ampm.ToLowerInvariant() = "p" Then hour += 12
        End If
        If hour > 23 OrElse minute > 59 OrElse second > 59 Then Return Nothing
        Return New Found(m.Index, m.Length, System.DateTime.MinValue.Add(New TimeSpan(0, hour, minute, second).Add(New TimeSpan(ticks))))
    End Function

    Private Shared Function MonthNumber(ByVal name As String) As Integer
        Dim key As String = name.Substring(0, 3).ToLowerInvariant()
        Return Array.IndexOf(New String() {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}, key) + 1
    End Function

    ''' <summary>Two-digit years are read as 1950-2049.</summary>
    Private Shared Function FullYear(ByVal text As String) As Integer
        Dim y As Integer = ToInt(text)
        If text.Length = 2 Then
            If y < 50 Then Return 2000 + y
            Return 1900 + y
        End If
        Return y
    End Function

    Private Shared Function ToInt(ByVal text As String) As Integer
        Dim value As Integer = 0
        Integer.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, value)
        Return value
    End Function

#End Region

End Class
