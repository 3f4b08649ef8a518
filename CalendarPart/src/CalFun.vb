' Converts an Outlook appointment's data into iCalendar text: an RRULE line, lists of deleted
' occurrence dates, escaped and folded text, and compact date and date-time stamps.
' gen_recur_eventOlItem is the main entry point. It reads the appointment's recurrence pattern,
' picks rule parts by recurrence type, and calls days_of_week, week_num, month_num and the date
' formatters, which all rely on mypad for two-digit fields. Exceptions to the series are handled
' apart from the rule: getRecurrDeleteEvent lists the original dates of removed occurrences, and
' getRecurrBreakEvent passes each changed occurrence to Events.GetRecurrICS. RemoveCR and CreateCR
' are a matched escape/unescape pair, and both rewrite the caller's string through ByRef.
Imports Microsoft.Office.Interop

''' <summary>
''' Declares no fields, so the methods share no state; data moves only through arguments, return
''' values and the ByRef parameters that some methods write back.
''' </summary>
Public Class CalFun

#Region "Month number"
    ''' <summary>
    ''' Matching ignores case because the input is lowercased first, so "Mar", "MAR" and "march" all
    ''' give 3; "may" needs no separate abbreviation.
    ''' </summary>
    Public Function month_num(ByVal mymonth As String) As Short
        mymonth = LCase(mymonth)
        If mymonth = "january" Or mymonth = "jan" Then
            month_num = 1
        ElseIf mymonth = "february" Or mymonth = "feb" Then
            month_num = 2
        ElseIf mymonth = "march" Or mymonth = "mar" Then
            month_num = 3
        ElseIf mymonth = "april" Or mymonth = "apr" Then
            month_num = 4
        ElseIf mymonth = "may" Then
            month_num = 5
        ElseIf mymonth = "june" Or mymonth = "jun" Then
            month_num = 6
        ElseIf mymonth = "july" Or mymonth = "jul" Then
            month_num = 7
        ElseIf mymonth = "august" Or mymonth = "aug" Then
            month_num = 8
        ElseIf mymonth = "september" Or mymonth = "sep" Then
            month_num = 9
        ElseIf mymonth = "october" Or mymonth = "oct" Then
            month_num = 10
        ElseIf mymonth = "november" Or mymonth = "nov" Then
            month_num = 11
        ElseIf mymonth = "december" Or mymonth = "dec" Then
            month_num = 12
        Else
            ' Anything that is not an English month name is parsed as a number.
            ' gen_recur_eventOlItem passes the pattern's numeric MonthOfYear, so 3 arrives as "3"
            ' and ends up here as 3. Text that is neither a name nor a number raises
            ' InvalidCastException.
            month_num = CShort(mymonth)
        End If
    End Function

#End Region

#Region "Text"
    ''' <summary>
    ''' Folds text into iCalendar continuation lines: after each run of 72 characters it inserts a
    ''' CRLF followed by one space. For example, a 150-character string becomes 72 characters, then
    ''' a new line of a space plus 72 characters, then a new line of a space plus 6 characters. Text
    ''' of 72 characters or fewer is returned unchanged, and the ByRef argument itself is never
    ''' modified.
    ''' </summary>
    Public Function wrapText(ByRef theText As String)
        Dim x As Integer
        Dim count As Short
        Dim aChar As String
        Dim newText As String
        newText = ""
        If Len(theText) <= 72 Then
            newText = theText
        Else
            count = 0
            For x = 1 To Len(theText)
                aChar = Mid(theText, x, 1)
                count = count + 1
                newText = newText + aChar
                ' The counter restarts at zero after each break, so the leading space is not
                ' counted and every continuation line carries 72 characters of the original text.
                If count >= 72 Then
                    newText = newText + vbNewLine + " "
                    count = 0
                End If
            Next
        End If

        wrapText = newText
    End Function
    Public Function RemoveCR(ByRef thestr As String) As String
        ' Backslashes must be doubled before any "\n" or "\," is added; otherwise those new
        ' escapes would themselves be doubled, and CreateCR could not tell them apart from
        ' backslashes in the original text.
        thestr = Replace(thestr, "\", "\\")
        thestr = Replace(thestr, vbLf, "\n")
        thestr = Replace(thestr, vbCr, "\n")
        ' A Windows CRLF has become "\n\n" by this point, so this collapses it back to a single
        ' "\n". Replace works on non-overlapping pairs, so "a" CRLF CRLF "b" gives "a\n\nb" and
        ' keeps the blank line.
        thestr = Replace(thestr, "\n\n", "\n")
        ' Commas are escaped as "\,"; backslashes already in the text became "\\" first.
        thestr = Replace(thestr, ",", "\,")
        RemoveCR = thestr
    End Function

#End Region

#Region "Week Days"
    ''' <summary>
    ''' Builds the BYDAY day list from the pattern's DayOfWeekMask as comma-separated two-letter
    ''' codes, always in Monday-to-Sunday order. For example, a mask of Monday, Wednesday and Friday
    ''' gives "MO,WE,FR". If no bit is set, the result is Nothing, which VB string comparisons treat
    ''' as "".
    ''' </summary>
    Public Function days_of_week(ByVal theWeek As String, ByVal myPattern As Outlook.RecurrencePattern) As String
        ' The And yields the flag's bit value or 0, and VB treats any nonzero value as True.
        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olMonday) Then
            days_of_week = "MO"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olTuesday) Then
            ' The comma goes in only when a code is already present, so the list never starts with
            ' a comma. This check works on the first pass too, because Nothing compares equal to
            ' "".
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "TU"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olWednesday) Then
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "WE"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olThursday) Then
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "TH"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olFriday) Then
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "FR"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olSaturday) Then
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "SA"
        End If

        If (myPattern.DayOfWeekMask And Outlook.OlDaysOfWeek.olSunday) Then
            If days_of_week <> "" Then
                days_of_week = days_of_week + ","
            End If
            days_of_week = days_of_week + "SU"
        End If
    End Function

#End Region

#Region "Week Number"
    ''' <summary>
    ''' Turns Outlook's occurrence instance into a BYSETPOS value: 1 to 4 map to "1" to "4", and 5,
    ''' which Outlook uses for the last occurrence in the period, maps to "-1", meaning last. The
    ''' result is never an empty string.
    ''' </summary>
    Public Function week_num(ByRef theWeek As Short) As String
        If theWeek = 5 Then
            week_num = "-1"
        Else
            week_num = FormatNumber(theWeek, 0)
        End If
    End Function
#End Region

#Region "Recurrence"
    ''' <summary>
    ''' Returns an RRULE string such as "RRULE:FREQ=WEEKLY;COUNT=10;INTERVAL=1;BYDAY=MO,WE". Each
    ''' recurrence type adds FREQ first, then an optional end clause, then its own BY parts. A
    ''' recurrence type not matched below leaves just "RRULE:". Recurr is only ever set to True
    ''' here, so the caller must start it at False.
    ''' </summary>
    Public Function gen_recur_eventOlItem(ByRef myItem As Outlook.AppointmentItem, ByRef Recurr As Boolean) As String
        Dim retrec As String
        Dim recurenceEnd As Date
        retrec = "RRULE:"

        With myItem
            recurenceEnd = myItem.GetRecurrencePattern.EndTime

            LogTheMessage("EvdezaCalendar.calFun : UNTIL VALUES " & recurenceEnd.ToUniversalTime, 0)
            LogTheMessage("EvdezaCalendar.calFun : Format ical " & FormatICalDate(myItem.GetRecurrencePattern.EndTime.ToUniversalTime), 0)
            If (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily) Then
                retrec = retrec + "FREQ=DAILY"
                ' The same end logic appears in every branch: no end clause for an open series,
                ' COUNT when Occurrences is nonzero, and otherwise UNTIL built from
                ' PatternEndDate.
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            ' UNTIL for a timed event takes its date from PatternEndDate and its
                            ' time of day from StartTime, then converts the result to UTC. For
                            ' example, an end date of 2009-10-05 with a 12:00 start on a UTC+2
                            ' machine gives 20091005T100000Z. All-day events use the date alone,
                            ' with no time or zone.
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)
                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                retrec = retrec + ";INTERVAL=" & .GetRecurrencePattern.Interval

            ElseIf (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly) Then
                retrec = retrec + "FREQ=MONTHLY"
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)
                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                retrec = retrec + ";INTERVAL=" & .GetRecurrencePattern.Interval
                ' Monthly-by-date rules repeat on the pattern's day of the month, for example
                ' ";BYMONTHDAY=15".
                retrec = retrec + ";BYMONTHDAY=" & .GetRecurrencePattern.DayOfMonth

            ElseIf (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthNth) Then
                retrec = retrec + "FREQ=MONTHLY"
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)
                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                retrec = retrec + ";INTERVAL=" & .GetRecurrencePattern.Interval
                ' BYDAY carries only the day codes; the position within the month goes into
                ' BYSETPOS. For example, Instance 2 with Tuesday gives ";BYDAY=TU;BYSETPOS=2", and
                ' Instance 5 gives BYSETPOS=-1 (the last Tuesday).
                If .GetRecurrencePattern.Instance = 5 Then
                    retrec = retrec + ";BYDAY=" & days_of_week("", .GetRecurrencePattern)

                Else
                    retrec = retrec + ";BYDAY=" & days_of_week(week_num(.GetRecurrencePattern.Instance), .GetRecurrencePattern)
                End If
                ' Because week_num never returns an empty string, BYSETPOS is appended in every
                ' case.
                If week_num(.GetRecurrencePattern.Instance) <> "" Then
                    retrec = retrec + ";BYSETPOS=" & week_num(.GetRecurrencePattern.Instance)
                End If

            ElseIf (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly) Then
                retrec = retrec + "FREQ=WEEKLY"
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)

                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                retrec = retrec + ";INTERVAL=" & .GetRecurrencePattern.Interval
                retrec = retrec + ";BYDAY=" & days_of_week("", .GetRecurrencePattern)

            ElseIf (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly) Then
                retrec = retrec + "FREQ=YEARLY"
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)
                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                ' Yearly-by-date rules add no INTERVAL. For example, a pattern for the 15th of
                ' March gives ";BYMONTHDAY=15;BYMONTH=3".
                retrec = retrec + ";BYMONTHDAY=" & .GetRecurrencePattern.DayOfMonth
                retrec = retrec + ";BYMONTH=" & month_num(.GetRecurrencePattern.MonthOfYear)

            ElseIf (.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearNth) Then
                retrec = retrec + "FREQ=YEARLY"
                If .GetRecurrencePattern.NoEndDate = False Then
                    If .GetRecurrencePattern.Occurrences = 0 Then
                        retrec = retrec + ";UNTIL="
                        If .AllDayEvent = True Then
                            retrec = retrec + FormatICalDate(.GetRecurrencePattern.PatternEndDate)
                        Else
                            Dim theDate As New Date(.GetRecurrencePattern.PatternEndDate.Year, .GetRecurrencePattern.PatternEndDate.Month, .GetRecurrencePattern.PatternEndDate.Day, .GetRecurrencePattern.StartTime.Hour, .GetRecurrencePattern.StartTime.Minute, .GetRecurrencePattern.StartTime.Second)
                            retrec = retrec + FormatICalDateTime(theDate.ToUniversalTime)
                        End If
                    Else
                        retrec = retrec + ";COUNT=" & .GetRecurrencePattern.Occurrences
                    End If
                End If
                retrec = retrec + ";BYMONTH=" & month_num(.GetRecurrencePattern.MonthOfYear)
                ' Yearly-by-position rules combine month, day list and position. For example, the
                ' last Friday of November gives ";BYMONTH=11;BYDAY=FR;BYSETPOS=-1".
                retrec = retrec + ";BYDAY=" & days_of_week(week_num(.GetRecurrencePattern.Instance), .GetRecurrencePattern)

                If week_num(.GetRecurrencePattern.Instance) <> "" Then
                    retrec = retrec + ";BYSETPOS=" & week_num(.GetRecurrencePattern.Instance)
                End If

            End If
            ' This flag tells the caller that the series has exceptions, either deleted or changed
            ' occurrences, which getRecurrDeleteEvent and getRecurrBreakEvent emit separately.
            If .GetRecurrencePattern.Exceptions.Count > 0 Then
                Recurr = True
            End If
        End With

        gen_recur_eventOlItem = retrec
        retrec = ""
    End Function
#End Region
    ''' <summary>
    ''' Formats the value's own fields and appends "Z" without converting anything, so callers must
    ''' pass a time already in UTC; the gen_recur_eventOlItem branches call ToUniversalTime first.
    ''' </summary>
    Public Function FormatICalDateTime(ByRef thedate As Date) As String
        Dim mydate As String
        'should return "20091005T120000Z" for Oct 5 2009 at 12:00 noon
        mydate = CType(DatePart(DateInterval.Year, thedate), String)

        mydate = mydate + mypad(DatePart(DateInterval.Month, thedate)) + mypad(DatePart(DateInterval.Day, thedate))
        mydate = mydate + "T"
        mydate = mydate + mypad(DatePart(DateInterval.Hour, thedate)) + mypad(DatePart(DateInterval.Minute, thedate)) + mypad(DatePart(DateInterval.Second, thedate)) + "Z"
        FormatICalDateTime = mydate
    End Function
    ''' <summary>
    ''' Same layout as FormatICalDateTime but without the trailing "Z", so the stamp is read as a
    ''' local time rather than UTC.
    ''' </summary>
    Public Function FormatICalTZDateTime(ByRef thedate As Date) As String
        Dim mydate As String
        'should return "20091005T120000" for Oct 5 2009 at 12:00 noon
        mydate = CType(DatePart(DateInterval.Year, thedate), String)

        mydate = mydate + mypad(DatePart(DateInterval.Month, thedate)) + mypad(DatePart(DateInterval.Day, thedate))
        mydate = mydate + "T"
        mydate = mydate + mypad(DatePart(DateInterval.Hour, thedate)) + mypad(DatePart(DateInterval.Minute, thedate)) + mypad(DatePart(DateInterval.Second, thedate))
        FormatICalTZDateTime = mydate
    End Function
    ''' <summary>
    ''' Produces yyyyMMdd from the value's own date parts. The time of day and the time zone are
    ''' ignored, so no UTC shift can move the date.
    ''' </summary>
    Public Function FormatICalDate(ByRef thedate As Date, Optional ByRef eDay As Boolean = False) As String
        Dim mydate As String
        mydate = ""
        If (eDay = True) Then
            Dim thisyear = CType(DatePart(DateInterval.Year, thedate), String)
            Dim thismonth = mypad(DatePart(DateInterval.Month, thedate))
            Dim thisday = mypad(DatePart(DateInterval.Day, thedate))
            mydate = thisyear + thismonth + thisday
        Else
            'should return "20091005" for Oct 5 2009
            Dim thisyear = CType(DatePart(DateInterval.Year, thedate), String)
            Dim thismonth = mypad(DatePart(DateInterval.Month, thedate))
            Dim thisday = mypad(DatePart(DateInterval.Day, thedate))
            mydate = thisyear + thismonth + thisday
        End If
        FormatICalDate = mydate
    End Function
    ''' <summary>
    ''' Left-pads a date or time field to two digits, so 7 becomes "07" while 12 stays "12".
    ''' DatePart returns an Integer, which is narrowed to Short on the way in.
    ''' </summary>
    Public Function mypad(ByRef thenum As Short) As String
        Dim mynum As String
        mynum = FormatNumber(thenum, 0)
        If Len(mynum) < 2 Then
            mynum = "0" + mynum
        End If
        mypad = mynum
    End Function
    ''' <summary>
    ''' Returns the original dates of deleted occurrences as comma-separated yyyyMMdd values, for
    ''' example "20091005,20091012", or an empty string when none are deleted.
    ''' </summary>
    Public Function getRecurrDeleteEvent(ByRef oolAppt As Outlook.AppointmentItem)
        Dim x As Short
        Dim dels As String
        dels = ""
        Try
            ' The Outlook Exceptions collection is 1-based, so the loop runs from 1 to Count
            ' inclusive.
            For x = 1 To oolAppt.GetRecurrencePattern.Exceptions.Count
                If oolAppt.GetRecurrencePattern.Exceptions.Item(x).Deleted = True Then
                    Dim thisdate As Date
                    thisdate = oolAppt.GetRecurrencePattern.Exceptions.Item(x).OriginalDate
                    LogTheMessage("EvdezaCalendar.calFun : deldate : " & CType(thisdate, String), 0)
                    If dels = "" Then
                        dels = dels + FormatICalDate(thisdate)
                    Else
                        dels = dels + "," + FormatICalDate(thisdate)
                    End If
                End If
            Next

        Catch ex As Exception
            ' A failure part-way through is logged and not rethrown, so the caller receives
            ' whatever dates were collected before the error.
            LogTheMessage("EvdezaCalendar.calFun : Excepiton in getRecurrDeleteEvent : " & ex.Message, 0)
            LogTheMessage("EvdezaCalendar.calFun : Excepiton in getRecurrDeleteEvent : " & ex.StackTrace, 0)
        End Try

        getRecurrDeleteEvent = dels
    End Function
    ''' <summary>
    ''' Concatenates one ICS block per changed, non-deleted occurrence, each produced by
    ''' Events.GetRecurrICS from the occurrence's own AppointmentItem, its OriginalDate and the
    ''' caller's ZcalId and uid. Unlike getRecurrDeleteEvent, this method has no Try, so any error
    ''' reaches the caller.
    ''' </summary>
    Public Function getRecurrBreakEvent(ByRef oolAppt As Outlook.AppointmentItem, ByRef ZcalId As String, uid As String) As String
        getRecurrBreakEvent = ""
        Dim x As Short
        ' The all-day flag comes from the series' master appointment, not from each changed
        ' occurrence, so every block is generated with the master's setting.
        Dim allDay As Boolean = oolAppt.AllDayEvent
        Dim retVal As String = ""
        For x = 1 To oolAppt.GetRecurrencePattern.Exceptions.Count
            LogTheMessage("EvdezaCalendar.calFun : REcurr break event ", 0)
            If oolAppt.GetRecurrencePattern.Exceptions(x).Deleted = False Then
                retVal += Events.GetRecurrICS(oolAppt.GetRecurrencePattern.Exceptions(x).AppointmentItem, ZcalId, oolAppt.GetRecurrencePattern.Exceptions(x).OriginalDate, allDay, uid)
            End If
        Next
        getRecurrBreakEvent = retVal
    End Function
    ''' <summary>
    ''' Undoes RemoveCR in one pass: "\n" becomes a line break, "\," a comma and "\\" a backslash.
    ''' Like RemoveCR, it also changes the caller's string.
    ''' </summary>
    Public Function CreateCR(ByRef thestr As String) As String
        ' A single regex pass reads each escape exactly once. For example, the text backslash,
        ' backslash, n matches the doubled backslash first and becomes a literal backslash
        ' followed by n rather than a line break. Escapes other than these three, such as "\;",
        ' are left as they are.
        thestr = Text.RegularExpressions.Regex.Replace(thestr, "\\([\\n,])", Function(m) If(m.Groups(1).Value = "n", vbNewLine, m.Groups(1).Value))
        CreateCR = thestr
    End Function
End Class
