Imports Microsoft.Office.Interop

''' <summary>
''' Turns a recurring Outlook task into the RRULE and EXDATE text of the task upload, after
''' CalendarPart's CalFun; taskModUtils.getRRuleValue reads the RRULE back.
''' </summary>
Public Class taskClasses
    ''' <summary>
    ''' Builds the RRULE line, e.g. every 2 weeks on Monday and Friday until 1 June 2025 gives
    ''' "RRULE:FREQ=WEEKLY;UNTIL=20250601;INTERVAL=2;BYDAY=MO,FR". Recurr is only ever set True,
    ''' when the pattern has exceptions, so the caller must set it beforehand.
    ''' </summary>
    Public Function gen_recur_taskOlItem(ByRef myItem As Outlook.TaskItem, ByRef Recurr As Boolean) As String
        Dim pat As Outlook.RecurrencePattern = myItem.GetRecurrencePattern
        Dim retrec As String = "RRULE:FREQ=" & Choose(pat.RecurrenceType + 1, "DAILY", "WEEKLY", "MONTHLY", "MONTHLY", "", "YEARLY", "YEARLY")
        If pat.NoEndDate = False Then
            If pat.Occurrences = 0 Then
                retrec = retrec & ";UNTIL=" & Format(pat.PatternEndDate, "yyyyMMdd")
            Else
                retrec = retrec & ";COUNT=" & pat.Occurrences
            End If
        End If
        ' Yearly rules carry no INTERVAL; the importer leaves a yearly interval as Outlook has it.
        If pat.RecurrenceType < Outlook.OlRecurrenceType.olRecursYearly Then retrec = retrec & ";INTERVAL=" & pat.Interval
        Select Case pat.RecurrenceType
            Case Outlook.OlRecurrenceType.olRecursWeekly
                retrec = retrec & ";BYDAY=" & days_of_week(pat)
            Case Outlook.OlRecurrenceType.olRecursMonthly
                retrec = retrec & ";BYMONTHDAY=" & pat.DayOfMonth
            Case Outlook.OlRecurrenceType.olRecursYearly
                retrec = retrec & ";BYMONTHDAY=" & pat.DayOfMonth & ";BYMONTH=" & pat.MonthOfYear
            Case Outlook.OlRecurrenceType.olRecursMonthNth, Outlook.OlRecurrenceType.olRecursYearNth
                ' BYSETPOS is Outlook's Instance as it is (5 = last), which the importer sets back unchanged.
                If pat.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearNth Then retrec = retrec & ";BYMONTH=" & pat.MonthOfYear
                retrec = retrec & ";BYDAY=" & days_of_week(pat) & ";BYSETPOS=" & pat.Instance
        End Select
        If pat.Exceptions.Count > 0 Then
            Recurr = True
        End If
        gen_recur_taskOlItem = retrec
    End Function

    ''' <summary>
    ''' Day list of the mask in Monday-to-Sunday order, e.g. Monday and Friday give "MO,FR".
    ''' </summary>
    Private Function days_of_week(ByVal myPattern As Outlook.RecurrencePattern) As String
        Dim days() As String = {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}
        Dim i As Integer, dlist As String = ""
        For i = 1 To 7
            If myPattern.DayOfWeekMask And (1 << (i Mod 7)) Then dlist = dlist & "," & days(i Mod 7)
        Next
        days_of_week = Mid(dlist, 2)
    End Function

    ''' <summary>
    ''' The originally scheduled dates of deleted occurrences as comma-separated yyyymmdd text, or
    ''' an empty string when there are none.
    ''' </summary>
    Public Function getRecurrDeleteTask(ByRef oolTask As Outlook.TaskItem) As String
        Dim x As Short, dels As String = ""
        With oolTask.GetRecurrencePattern
            ' The Exceptions collection is indexed from 1.
            For x = 1 To .Exceptions.Count
                If .Exceptions.Item(x).Deleted = True Then dels = dels & "," & Format(.Exceptions.Item(x).OriginalDate, "yyyyMMdd")
            Next
        End With
        getRecurrDeleteTask = Mid(dels, 2)
    End Function
End Class
