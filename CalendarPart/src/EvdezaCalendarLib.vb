' Keeps Outlook calendar folders and remote calendars in step through a local mapping table,
' TABLE7 in the data.zip database under the user path, whose rows hold a folder name (AA7), an
' Outlook folder id (BB7) and a remote calendar id (CC7). Adding starts in AddCalToEvdeza: it
' classifies each Outlook folder with isOutlookGroupCalendar and creates the calendar through
' HttpReq. AddCalConf then records renames in TABLE8, before AddCalMapping rewrites the row. The
' delete checks run the other way: they walk TABLE7, ask HttpReq whether each remote calendar
' still exists, and remove the matching Outlook calendar when it does not. Remote ids ending in
' _GRP or _APP mark group and app calendars, which have their own lookups and delete paths.
Imports System.Globalization
Imports System.Web.mail
Imports System.Windows.Forms
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports Outlook = Microsoft.Office.Interop.Outlook

Module EvdezaCalendarLib

    ''' <summary>
    ''' Both arguments are JSON objects; returns True when every folder was processed, False if any
    ''' step threw.
    ''' </summary>
    Public Function AddCalToEvdeza(olFldrs As JsonObject, EvdezaFld As String) As Boolean
        ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Adding Folder To Evdeza... ", 0)
        Dim sfldCnt As Short
        Dim AddFilAPI, CalChk As String
        Dim isFld As Boolean
        Dim EvdezaFldName(1) As String
        Dim CalObj As New JsonArray
        Dim fiter As IEnumerator
        Dim evdezaFolders As IDictionary = JsonConvert.Import(EvdezaFld)
        ' Keys of this dictionary are Outlook folder ids, stored as BB7; values are folder names,
        ' stored as AA7 and sent to the remote create call.
        Dim outlookFolders As IDictionary = JsonConvert.Import(olFldrs.ToString)
        ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : evdeza folders count " & evdezaFolders.Count, 0)
        Try
            If evdezaFolders.Count > 0 Then
                fiter = evdezaFolders.Keys.GetEnumerator()
                ' ReDim takes an upper bound, so three remote folders give an array of length
                ' four, with the last slot left Nothing; only its length is logged.
                ReDim EvdezaFldName(evdezaFolders.Count)
                While fiter.MoveNext()
                    Dim key = fiter.Current
                    EvdezaFldName(sfldCnt) = evdezaFolders.Item(key).ToString
                    sfldCnt += 1
                End While
            End If

            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : evdeza name array count  " & EvdezaFldName.Length, 0)
            If outlookFolders.Count > 0 Then
                fiter = outlookFolders.Keys.GetEnumerator()
                While fiter.MoveNext()
                    isFld = False
                    Dim key = fiter.Current
                    Dim EvdezaFldId As String

                    ' The folder whose id equals ModUtil.OlFolderid is never sent remotely.
                    If Not key.ToString = ModUtil.OlFolderid Then
                        EvdezaFldId = GetCalEvdezaId(key.ToString)

                        If Not isFld Then
                            ' "GROUP" has no Case, so group and app calendars are neither created
                            ' nor remapped here.
                            Select Case isOutlookGroupCalendar(key.ToString)
                                Case "NEW", "OWN"
                                    ' The returned text becomes the new remote id, written to CC7
                                    ' by AddCalMapping.
                                    AddFilAPI = HttpReq.CreateEvdezaCalendar(outlookFolders.Item(key).ToString, EvdezaFldId)
                                    ' "0" means GetCalEvdezaId found no existing TABLE7 row, so
                                    ' there is no earlier name to record in TABLE8.
                                    If EvdezaFldId <> "0" Then
                                        ' This must run before AddCalMapping, because it reads the
                                        ' old AA7 name that AddCalMapping then overwrites with the
                                        ' current name.
                                        AddCalConf(key.ToString, outlookFolders.Item(key).ToString, AddFilAPI)
                                    End If
                                    AddCalMapping(key.ToString, outlookFolders.Item(key).ToString, AddFilAPI)
                            End Select
                        End If

                    End If

                End While
            End If
            AddCalToEvdeza = True
        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Error in AddcaltoEvdeza", 0)
            ModUtil.checkErrorMsg(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed CC7 of the first TABLE7 row for this Outlook folder, or "0" when there
    ''' is none; callers treat "0" as "not mapped yet".
    ''' </summary>
    Public Function GetCalEvdezaId(OlFldId As String) As String
        Dim RSet As JsonArray = Database.ReadData(ModUtil.bGetRegUserPath & "\data.zip", "select CC7 from TABLE7 where BB7='" & SqlText(OlFldId) & "'", True)
        If Not RSet.Count = 0 Then
            Return CType(RSet(0), JsonArray)(0).ToString.TrimEnd
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Inserts a new TABLE7 row when the Outlook id is unmapped and all three values are non-empty;
    ''' otherwise renames the existing row.
    ''' </summary>
    Public Function AddCalMapping(OlFldId As String, OlFldNam As String, EvdezaFldId As String) As Boolean
        On Error GoTo errhand

        Dim CalChk As Integer
        Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"

        Dim CRes As JsonArray = Database.ReadData(fullpath, "select * from TABLE7 where BB7='" & SqlText(OlFldId) & "'", True)
        CalChk = CRes.Count

        If CalChk = 0 And Not OlFldNam = "" And Not OlFldId = "" And Not EvdezaFldId = "" Then
            ' New rows get 'FALSE' and three empty strings for the remaining columns.
            Dim CalConf As JsonArray = Database.ReadData(fullpath, "insert into TABLE7 values('" & escape(OlFldNam) & "','" & SqlText(OlFldId) & "','" & SqlText(EvdezaFldId) & "','FALSE','','','')", True)
            Return True
        ElseIf CalChk > 0 And Not OlFldId = "" Then
            ' Only the name changes here; CC7 keeps its earlier remote id even when a different
            ' EvdezaFldId is passed.
            Dim CalConf As JsonArray = Database.ReadData(fullpath, "update TABLE7 set AA7='" & escape(OlFldNam) & "' where BB7='" & SqlText(OlFldId) & "'", True)
            Return True
        End If
        ' Reached when the id is unmapped but a value is empty, or the Outlook id is empty; the
        ' function then returns False without a message.
        Exit Function
errhand:
        ModUtil.sMsgDlg("Error While Adding into Calendar Mapping Table" & Err.Description, 0)
        Return False
    End Function

    ''' <summary>
    ''' Walks own calendars only, skipping remote ids that end in _GRP or _APP, and deletes the
    ''' Outlook copy of each one the server no longer reports.
    ''' </summary>
    Public Function DelCalEvdezaCheck() As Boolean
        Dim i As Object
        Dim fullpath As Object = ModUtil.bGetRegUserPath & "\data.zip"
        Dim getEvdezaCal As JsonArray = Database.ReadData(CStr(fullpath), "select CC7,AA7,BB7 from TABLE7 where CC7 not LIKE '%_GRP' and CC7 not LIKE '%_APP'", True)
        Dim count = getEvdezaCal.Count
        Dim delBool As Boolean
        Dim calName As String
        ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Getting deleted folders from Evdeza ...", 0)
        Try
            For i = 0 To count - 1
                Try
                    Dim calRow As JsonArray = getEvdezaCal(i)
                    ' Only a reply of exactly "true" after trimming keeps the calendar; any other
                    ' text, including an error body, is taken as deleted remotely.
                    If Trim(HttpReq.IsCalChk(calRow(0).ToString.TrimEnd & "").TrimEnd.TrimStart.TrimEnd) = "true" Then
                    Else
                        calName = OutlookCalendarLib.GetCalOLId(calRow(0).ToString.TrimEnd)
                        ' "0" means no Outlook calendar is mapped to this remote id, so there is
                        ' nothing to delete.
                        If calName = "0" Then

                        Else
                            delBool = OutlookCalendarLib.DelOlCal(calName)
                            If OCalDel Then
                                If Not delBool Then
                                    ' The failed local delete is recorded in TABLE1 with the tag
                                    ' 'EVDEZA', only while OCalDel is set.
                                    Dim getgrp As JsonArray = Database.ReadData(CStr(fullpath), "insert into TABLE1 values('" & SqlText(calName) & "','" & SqlText(calRow(0).ToString.TrimEnd) & "','EVDEZA')", True)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Per-row errors are collected, not raised, so one bad row does not stop the
                    ' loop over the rest.
                    olCalDelExp = olCalDelExp + vbCrLf + vbCrLf + ex.ToString
                End Try
            Next
            ' All collected errors go out in one report, and the text is cleared so they are not
            ' sent again on the next run.
            If Not String.IsNullOrEmpty(olCalDelExp) Then
                ModUtil.sendError(olCalDelExp, "Delete Evdeza Calendar in MS Outlook")
                olCalDelExp = ""
            End If
            Return True


        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Error in delete caledanr evdeza check ", 0)
            If Not String.IsNullOrEmpty(olCalDelExp) Then
                ModUtil.sendError(olCalDelExp, "Delete Evdeza Calendar in MS Outlook")
                olCalDelExp = ""
            Else
                ModUtil.sendError(ex.ToString, "Delete Evdeza Calendar in MS Outlook")
            End If
        End Try
    End Function


    ''' <summary>
    ''' Permit skips the confirmation dialog and acts as if the user answered Yes.
    ''' </summary>
    Public Function DelEvdezaCal(EvdezaFld As String, name As String, Permit As Boolean) As Boolean
        Dim msgrep As Short
        Try
            If Permit Then
                msgrep = vbYes
            Else
                msgrep = sMsgDlg("Are you sure you want to delete the folder '" & name & "'? deletion of this folder will delete all the associated content in Evdeza.", MsgBoxStyle.YesNo)
            End If
            Dim OlFldId As String = OutlookCalendarLib.GetCalOLId(EvdezaFld)
            Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"
            ' The local TABLE2 and TABLE7 rows are removed before the answer is checked, so they
            ' are gone even when the user picks No; only the remote delete depends on the answer.
            Dim deletemail As JsonArray = Database.ReadData(fullpath, "delete FROM TABLE2 where CC2='" & SqlText(OlFldId) & "'", True)
            Dim deletecalmail As JsonArray = Database.ReadData(fullpath, "delete FROM TABLE7 where CC7='" & SqlText(EvdezaFld) & "'", True)
            If Not msgrep = vbNo Then
                HttpReq.DelEvdezaCalAPI(EvdezaFld)
                Return True
            Else
                ' ZCalDel records that the user declined, and the function returns False.
                ZCalDel = True
                Return False
            End If
        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Error in delete evdeza calendar " & ex.StackTrace, 0)
            Dim baseEx = ex.GetBaseException()
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Hash code of error " & baseEx.GetHashCode(), 0)
            ' Callers receive the exception after it has been logged.
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Records a rename in TABLE8 as (old name, new name, Outlook id, remote id, ''); does nothing
    ''' if the folder has no TABLE7 row yet.
    ''' </summary>
    Public Sub AddCalConf(OlFldId As String, OlFldNam As String, EvdezaFldId As String)

        Dim fullpath As String
        fullpath = ModUtil.bGetRegUserPath & "\data.zip"

        Dim CalConf As JsonArray = Database.ReadData(fullpath, "select AA7 from TABLE7 where BB7='" & SqlText(OlFldId) & "'", True)
        If Not CalConf.Count = 0 Then
            Dim CNam As JsonArray = CType(CalConf(0), JsonArray)
            Dim CalChk As JsonArray = Database.ReadData(fullpath, "insert into TABLE8 values('" & escape(CNam(0).ToString.TrimEnd) & "','" & escape(OlFldNam) & "','" & SqlText(OlFldId) & "','" & SqlText(EvdezaFldId) & "','')", True)
        End If

    End Sub

    ''' <summary>
    ''' Returns "OK", "True" or "False" as text.
    ''' </summary>
    Public Function ChkCalConf(OlFldId As String, EvdezaName As String) As String

        Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"

        Dim CalConf As JsonArray = Database.ReadData(fullpath, "select AA8,BB8 from TABLE8 where CC8='" & SqlText(OlFldId) & "'", True)
        Dim CalConfN As Integer = CalConf.Count
        ' If a different Outlook folder already maps to this name, "OK" is returned without
        ' consulting TABLE8.
        Dim CFCh As JsonArray = Database.ReadData(fullpath, "select * from TABLE7 where BB7!='" & SqlText(OlFldId) & "' and AA7 LIKE  '" & escape(EvdezaName) & "'", True)
        If Not CFCh.Count = 0 Then
            ChkCalConf = "OK"
            Exit Function
        ElseIf Not CalConfN = 0 Then
            ' Only the first TABLE8 row is considered. When its two names are equal, "True" means
            ' EvdezaName differs from them and "False" means it matches.
            Dim confRow As JsonArray = CType(CalConf(0), JsonArray)
            ' Example: a first TABLE8 row of ("Team", "Team") gives "True" for EvdezaName "Work"
            ' and "False" for "Team"; a row of ("Team", "Staff") gives "OK".
            If confRow(0).ToString.TrimEnd = confRow(1).ToString.TrimEnd Then
                If Not confRow(0).ToString.TrimEnd = EvdezaName Then
                    ChkCalConf = "True"
                    Exit Function
                Else
                    ChkCalConf = "False"
                    Exit Function
                End If
            Else
                ChkCalConf = "OK"
                Exit Function
            End If
        Else
            ChkCalConf = "OK"
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Returns True while the server reports the group calendar as present; otherwise it removes
    ''' the Outlook copy, if one is mapped, and returns False.
    ''' </summary>
    Public Function evdezaGroupCalDeleteCheck(grp_id As String) As Boolean
        Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"
        Dim isCal = HttpReq.IsGroupCalChk(grp_id)
        If Not Trim(CStr(isCal).TrimEnd) = "true" Then
            ' This uses the own-calendar lookup GetCalOLId, unlike the overload below, which uses
            ' GetGroupCalOLId.
            Dim calname As String = OutlookCalendarLib.GetCalOLId(grp_id & "")
            If calname = "0" Then

            Else
                OutlookCalendarLib.DelGroupOlCal(calname, grp_id)
            End If
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Checks every group and app calendar in TABLE7 against the server and deletes the Outlook
    ''' copy of each one reported missing.
    ''' </summary>
    Public Sub evdezaGroupCalDeleteCheck()
        'Evdeza calendar group calendar check starts
        Dim fullpath As Object = ModUtil.bGetRegUserPath & "\data.zip"
        Dim i As Object
        Dim calbool As Boolean
        Dim calname As String
        Dim checkCal As String
        Try
            ' The first pass covers ids ending in _APP, despite the variable name.
            Dim zohoviewgrpcal As JsonArray = Database.ReadData(CStr(fullpath), "select CC7,AA7,BB7 from TABLE7 where CC7 LIKE '%_APP'", True)
            Dim rgrp As JsonArray
            Dim count = zohoviewgrpcal.Count
            LogTheMessage("EvdezaCalendar.calEvdezaLib : Group calendar count " & count, 0)
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Getting deleted group folders from Evdeza ... ", 0)
            For i = 0 To count - 1
                rgrp = CType(zohoviewgrpcal(i), JsonArray)
                ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : name of folder  " & rgrp(1).ToString, 0)
                checkCal = HttpReq.IsGroupCalChk("" & rgrp(0))
                ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : cal cehcek " & checkCal, 0)
                If Not Trim(checkCal.TrimEnd) = "true" Then
                    calname = OutlookCalendarLib.GetGroupCalOLId("" & rgrp(0))
                    If calname = "0" Then

                    Else
                        calbool = OutlookCalendarLib.DelGroupOlCal(calname, CStr(rgrp(0)))
                    End If

                End If
            Next

            ' The second pass covers _GRP ids. Both loops share one Try, so an exception in the
            ' first pass skips the second.
            Dim zohoviewappcal As JsonArray = Database.ReadData(CStr(fullpath), "select CC7,AA7,BB7 from TABLE7 where CC7 LIKE '%_GRP'", True)
            count = zohoviewappcal.Count
            LogTheMessage("EvdezaCalendar.calEvdezaLib : App calendar count " & count, 0)
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Getting deleted app folders from Evdeza ... ", 0)
            Dim rapp As JsonArray
            For i = 0 To count - 1
                rapp = CType(zohoviewappcal(i), JsonArray)
                ModUtil.LogTheMessage("name of folder  " & rapp(1).ToString, 0)
                checkCal = HttpReq.IsGroupCalChk("" & rapp(0))
                ModUtil.LogTheMessage("cal cehcek " & checkCal, 0)
                If Not Trim(checkCal.TrimEnd) = "true" Then
                    calname = OutlookCalendarLib.GetGroupCalOLId("" & rapp(0))
                    If calname = "0" Then

                    Else
                        calbool = OutlookCalendarLib.DelGroupOlCal(calname, CStr(rapp(0)))
                    End If

                End If
            Next
        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Error in evdeza group calendar delete checking", 0)
            ModUtil.checkErrorMsg(ex)
        End Try
        'Evdeza calendar group calendar check end
    End Sub
    ''' <summary>
    ''' Like AddCalMapping, but the lookup matches both BB7 and CC7. One Outlook folder therefore
    ''' gains a second row when paired with a new remote id, while the update still renames every
    ''' row for that Outlook id. Returns True in every case.
    ''' </summary>
    Public Function AddGrpCalmapping(OlFldId As String, OlFldNam As String, EvdezaFldId As String)


        Dim CalChk As Integer
        Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"

        Dim CRes As JsonArray = Database.ReadData(fullpath, "select * from TABLE7 where BB7='" & SqlText(OlFldId) & "' and CC7='" & SqlText(EvdezaFldId) & "'", True)
        CalChk = CRes.Count

        If CalChk = 0 And Not OlFldNam = "" And Not OlFldId = "" And Not EvdezaFldId = "" Then
            Dim CalConf As JsonArray = Database.ReadData(fullpath, "insert into TABLE7 values('" & escape(OlFldNam) & "','" & SqlText(OlFldId) & "','" & SqlText(EvdezaFldId) & "','FALSE','','','')", True)
            Return True
        ElseIf CalChk > 0 And Not OlFldId = "" Then
            Dim CalConf As JsonArray = Database.ReadData(fullpath, "update TABLE7 set AA7='" & escape(OlFldNam) & "' where BB7='" & SqlText(OlFldId) & "'", True)
            Return True
        End If
        Return True
    End Function

    Public Function isGroupCal(zohoid As String) As Boolean
        If zohoid.Contains("_GRP") Or zohoid.Contains("_APP") Then
        End If
    End Function

    ''' <summary>
    ''' Classifies an Outlook folder by the CC7 of its first TABLE7 row: "NEW" when unmapped,
    ''' "GROUP" for _GRP or _APP ids, "OWN" otherwise.
    ''' </summary>
    Public Function isOutlookGroupCalendar(outlookCalId As String) As String
        Dim calRes As JsonArray = Database.ReadData(ModUtil.bGetRegUserPath & "\data.zip", "select CC7 from TABLE7 where BB7='" & SqlText(outlookCalId) & "'", True)
        If calRes.Count > 0 Then
            ' The whole row is turned into its JSON text, and the suffix is tested on that text.
            Dim row As String = CType(calRes(0), JsonArray).ToString
            If (row.Contains("_GRP") Or row.Contains("_APP")) Then
                Return "GROUP"
            Else
                Return "OWN"
            End If
        Else
            Return "NEW"
        End If
    End Function

    ''' <summary>
    ''' Removes a group or app calendar locally and remotely; a name containing "APP" selects the
    ''' app-calendar lookup.
    ''' </summary>
    Public Function DelEvdezaGroupCal(EvdezaFld As String, name As String, Permit As Boolean) As Boolean
        ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : delete from zohogrpcal table21", 0)
        Try
            Dim OlFldId As String
            If (name.Contains("APP")) Then
                OlFldId = OutlookCalendarLib.GetAppCalOLId(EvdezaFld)
            Else
                OlFldId = OutlookCalendarLib.GetGroupCalOLId(EvdezaFld)
            End If

            Dim fullpath As String = ModUtil.bGetRegUserPath & "\data.zip"
            Dim deletemail As JsonArray = Database.ReadData(fullpath, "delete FROM TABLE2 where CC2='" & SqlText(OlFldId) & "'", True)
            ' TABLE7 and TABLE21 rows are keyed by the id joined to the name, so EvdezaFld "123"
            ' with name "GRP" deletes key "123_GRP".
            Dim deletecalmail As JsonArray = Database.ReadData(fullpath, "delete FROM TABLE7 where CC7='" & SqlText(EvdezaFld) & "_" + SqlText(name) + "'", True)
            Dim deleteGroupCal As JsonArray = Database.ReadData(fullpath, "delete FROM TABLE21 where AA21='" & SqlText(EvdezaFld) & "_" + SqlText(name) + "'", True)
            HttpReq.DelEvdezaGroupCalAPI(EvdezaFld)
            ' Returns False after a successful delete as well as after a logged error, so the
            ' result does not tell the two apart.
            Return False
        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calEvdezaLib : Error in delete evdeza group calendar", 0)
            ModUtil.checkErrorMsg(ex)
        End Try
    End Function

    Public Function isAppCal(zohoid As String) As Boolean
        If zohoid.Contains("_APP") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value cannot end the SQL string literal early; "it's" becomes
    ''' "it''s".
    ''' </summary>
    Private Function SqlText(value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Module
