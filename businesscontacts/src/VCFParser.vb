' Reads a vCard file line by line and mirrors each card into the Outlook default Contacts folder.
' A conMapping table in data.zip pairs each Outlook EntryID with the card's X-ZCONTACT-ID value.
' In FileVCFParser, a card's id line either creates a new contact or reopens the mapped one, and
' later property lines fill that item. END:VCARD saves it and inserts or updates its mapping row,
' while an X-DELETED:TRUE line deletes the mapped item and its row instead. Photo lines go through
' getPhotoFromURL, which posts through DownloadImage and attaches the saved file once
' IsPathInsideFolder accepts its location. Option Compare Text makes every = and InStr string test
' in this module case-insensitive.
Option Compare Text

Imports System.Text
Imports System.Timers
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Net
Imports Jayrock.Json



Module VCFParser
    Dim photoUrlCount As Integer = 0
    ''' <summary>
    ''' isorg selects the organisation file. Its ids get an "ORG-" prefix so they never match a
    ''' personal contact's EntityID in conMapping. The function always returns True; errors are
    ''' collected in evdezaConFileParserErr and sent through sendError.
    ''' </summary>
    Public Function FileVCFParser(Optional ByVal isorg As Boolean = False) As Boolean
        Dim sWholeFile As String    'The value of the entire file
        Dim oSR As System.IO.StreamReader  'Declare a Streamreader
        Dim sLine As String         'Declare a variable
        Dim Counter As Integer      'Declare a variable
        Dim totalzip As Integer
        Dim totalziadded As Integer
        Dim totalzia As Integer
        Dim TotalCount As Integer
        Dim deltoutlook As Integer

        Dim zohouid As String
        Dim itm As Outlook.ContactItem
        Dim mapifol As Outlook.MAPIFolder
        ' Set to True only by an END:VCARD line, and checked on that same line, so the save
        ' happens as the card closes.
        Dim NewItem As Boolean = False
        ' Tracks the current card: "True" means Items.Add made a new unsaved contact, and "False"
        ' means a mapped contact was reopened. Any other value ("False1", "false1") means no card
        ' is being built, so property lines are skipped. Under text comparison "false1" equals
        ' "False1" but never "False" or "True".
        Dim NewItemCreated As String = "False1"
        Dim lastSavedTime As Date

        Dim delete As Boolean = False
        Dim dbpath As String
        ' New contacts are added to this default Contacts folder; reopened ones come from
        ' GetItemFromID wherever they now are.
        mapifol = golApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        Dim edate As String
        Dim xdate As DateTime

        Dim qry As Object
        Dim result As JsonArray
        Dim result1 As JsonArray
        Dim mappedRow As JsonArray
        Dim checkdelete As JsonArray
        Dim checkdeleteval As String
        Dim deletedresult As JsonArray

        Dim chkresultidval As String
        Dim valueDeleted As Boolean = False

        ' Nothing is read or counted unless data.zip exists in the user path. dbpath then
        ' holds that path, and every readdata call receives it as the database file.
        If IO.File.Exists(bGetRegUserPath & "\data.zip") And bGetRegUserPath <> "" Then
            LogTheMessage("EvdezaContacts.contactParser : Started file parsing : " & Now, 0)

            dbpath = bGetRegUserPath & "\data.zip"

            ' isorg only chooses which vcf file is read. The chosen file must exist, because
            ' OpenText sits outside the per-line Try and an error here leaves the function.
            If isorg = False Then
                oSR = IO.File.OpenText(gsEvdezaUserFolder & "\Zohocontact.vcf")
            Else
                oSR = IO.File.OpenText(gsEvdezaUserFolder & "\EvdezaOrgContact.vcf")
            End If
            ' totalzip counts cards, totalzia counts saves of new and existing items, totalziadded
            ' counts saves of existing items only, and deltoutlook counts deletions. Only totalzip
            ' and totalzia are reported.
            totalzip = 0
            totalzia = 0
            totalziadded = 0
            deltoutlook = 0

            LogTheMessage("EvdezaContacts.contactParser : ================================ Started contactFile Parsing================================", 0)
            ' Each line gets its own Try, so a failing line is logged and parsing goes on. itm,
            ' NewItemCreated, mappedRow and zohouid carry over from line to line within a card.
            While oSR.EndOfStream = False
                sLine = oSR.ReadLine()
                Try
                    ' InStr(...) = 1 means the line starts with the prefix. Every BEGIN:VCARD
                    ' counts toward ZIP, and a deletion subtracts it again. A new card starts
                    ' undeleted.
                    If InStr(sLine, "BEGIN:VCARD") = 1 Then
                        totalzip = totalzip + 1
                        valueDeleted = False
                    ElseIf InStr(sLine, "X-ZCONTACT-ID:") = 1 Then
                        If isorg = True Then
                            zohouid = "ORG-" & getVCFValue(sLine)
                        Else
                            zohouid = getVCFValue(sLine)
                        End If

                        ' Single quotes in the id are doubled so it stays inside the SQL literal.
                        ' An id with no mapping row gets a fresh contact; one with a row reopens
                        ' the stored EntryID.
                        qry = "select EntryID,EntityID from conMapping where EntityID='" & Trim(zohouid).Replace("'", "''") & "'"
                        result = database.readdata(dbpath, qry, True)
                        If result.Count = 0 Then
                            NewItemCreated = "True"
                            itm = mapifol.Items.Add("IPM.Contact")
                        Else
                            qry = "select EntryID from conMapping where EntityID='" & Trim(zohouid).Replace("'", "''") & "' and FLAG<>'M'"
                            result1 = database.readdata(dbpath, qry, True)

                            ' mappedRow keeps this row for the rest of the card. Its first column, the
                            ' EntryID, keys the later delete and FLAG updates.
                            mappedRow = result.Item(0)

                            ' An empty stored EntryID leaves itm and NewItemCreated as the
                            ' previous card left them. After a completed card that is "false1", so
                            ' this card's property lines are skipped.
                            If Not String.IsNullOrEmpty(mappedRow.Item(0)) Then
                                NewItemCreated = "False"
                                itm = golApp.GetNamespace("MAPI").GetItemFromID(mappedRow.Item(0))
                            End If
                        End If
                    ElseIf InStr(sLine, "X-DELETED") = 1 Then
                        ' Only X-DELETED:TRUE sets the flag; X-DELETED:FALSE or any other value
                        ' clears it, in any letter case.
                        valueDeleted = (InStr(sLine, "X-DELETED:TRUE") = 1)
                    End If

                    ' itm has to be deleted here.
                    If valueDeleted And NewItemCreated = "False" Then
                        If Not itm Is Nothing Then
                            itm.Delete()
                            deltoutlook = deltoutlook + 1
                            totalzip = totalzip - 1
                            NewItem = False
                            NewItemCreated = "False1"
                            valueDeleted = False
                        End If
                        ' The mapping row is removed by its EntryID, so the same id is treated as
                        ' new if it appears in a later file.
                        qry = "delete from conMapping where EntryID='" & mappedRow(0) & "'"
                        result = database.readdata(dbpath, qry, True)

                        NewItem = False
                        NewItemCreated = "False1"
                        itm = Nothing
                        valueDeleted = False
                    ElseIf valueDeleted = False And NewItemCreated = "True" Then
                        ' For a new contact FN fills both FirstName and FullName; a later N: line
                        ' overwrites FirstName with its second part.
                        If InStr(sLine, "FN:") = 1 Then
                            itm.FirstName = getVCFValue(sLine)

                            itm.FullName = getVCFValue(sLine)
                        ElseIf InStr(sLine, "X-UPDATED-TIME:") = 1 Then
                            edate = getVCFValue(sLine)
                        ElseIf InStr(sLine, "N:") = 1 Then
                            Dim strName As String

                            strName = getVCFValue(sLine)

                            ' The N value is split on semicolons as last;first;middle, e.g.
                            ' "Doe;John;Q;;" gives LastName Doe, FirstName John, MiddleName Q.
                            Dim words() As String = System.Text.RegularExpressions.Regex.Split(strName, ";")
                            Dim word As String

                            If words.Count > 0 Then
                                itm.LastName = If(String.IsNullOrEmpty(words(0)), "", words(0))
                                itm.FirstName = If(String.IsNullOrEmpty(words(1)), "", words(1))
                                itm.MiddleName = If(String.IsNullOrEmpty(words(2)), "", words(2))
                            End If
                        ElseIf InStr(sLine, "NICKNAME:") = 1 Then
                            itm.NickName = getVCFValue(sLine)
                        ElseIf InStr(sLine, "EMAIL;TYPE=") = 1 Then
                            Dim email As String

                            ' Emails fill the first empty slot in turn. The second is stored only
                            ' if it differs from Email1, ignoring case, and the third only if it
                            ' differs from both. A fourth address finds no empty slot and is
                            ' dropped.
                            email = getVCFValue(sLine)
                            If itm.Email1Address = "" Then
                                itm.Email1Address = getVCFValue(email)
                            ElseIf itm.Email2Address = "" Then
                                If StrComp(itm.Email1Address, email, vbTextCompare) <> 0 Then
                                    itm.Email2Address = email
                                End If
                            ElseIf itm.Email3Address = "" Then
                                If (StrComp(itm.Email1Address, email, vbTextCompare) <> 0 And StrComp(itm.Email2Address, email, vbTextCompare) <> 0) Then
                                    itm.Email3Address = email
                                End If
                            End If
                        ElseIf InStr(sLine, "GENDER:") = 1 Then
                            ' Any gender other than M, including an empty value, is stored as
                            ' female.
                            If StrComp(getVCFValue(sLine), "M", vbTextCompare) = 0 Then
                                itm.Gender = Outlook.OlGender.olMale

                            Else
                                itm.Gender = Outlook.OlGender.olFemale
                            End If
                        ElseIf InStr(sLine, "PHOTO;") Then
                            getPhotoFromURL(sLine, zohouid, itm, isorg)
                        ElseIf InStr(sLine, "BDAY:") = 1 Then
                            Dim dateStr As String
                            dateStr = getVCFValue(sLine)
                            If Not String.IsNullOrEmpty(dateStr) Then
                                ' CDate parses with the current culture settings; an unparseable
                                ' date throws and is logged by the per-line Catch, leaving
                                ' Birthday unset.
                                xdate = CDate(dateStr)
                                itm.Birthday = xdate
                            End If


                        ElseIf InStr(sLine, "ADR;TYPE=") = 1 Then
                            Dim adrParts As Object      'Declare a variable
                            Dim str6 As String      'Declare a variable
                            ' The type is the text between the first "=" and the next ":", e.g.
                            ' "ADR;TYPE=HOME:;;1 Main St" gives "HOME" and mode 1. Types other
                            ' than HOME and WORK, or compound ones such as "HOME,PREF", set no
                            ' address.
                            adrParts = System.Text.RegularExpressions.Regex.Split(Mid(sLine, InStr(sLine, "=", vbTextCompare) + 1, Len(sLine)), ":")

                            If String.Compare(adrParts(0), "HOME", True) = 0 Then
                                addresssplitup(itm, getVCFValue(sLine), 1)
                            ElseIf String.Compare(adrParts(0), "WORK", True) = 0 Then
                                addresssplitup(itm, getVCFValue(sLine), 2)
                            End If
                        ElseIf InStr(sLine, "ORG:") = 1 Then
                            itm.CompanyName = getVCFValue(sLine)
                            ' For new contacts the ORG value is also passed to addresssplitup with
                            ' mode 3; the branch for reopened contacts only sets CompanyName.
                            addresssplitup(itm, getVCFValue(sLine), 3)
                        ElseIf InStr(sLine, "TITLE:") = 1 Then
                            itm.JobTitle = getVCFValue(sLine)
                        ElseIf InStr(sLine, "X-DESIGNATION:") = 1 Then
                            itm.Profession = getVCFValue(sLine)
                        ElseIf InStr(sLine, "NOTE:") = 1 Then
                            itm.Body = CreateCR(getVCFValue(sLine))
                        ElseIf InStr(sLine, "TEL;TYPE=") = 1 Then
                            Dim telParts As Object
                            ' The type is read the same way as for addresses. "TEL;TYPE=CELL:+1
                            ' 555" gives "CELL" and a mobile number of "+1 555", while
                            ' "CELL,VOICE" matches no type and the number is dropped.
                            telParts = System.Text.RegularExpressions.Regex.Split(Mid(sLine, InStr(sLine, "=", vbTextCompare) + 1, Len(sLine)), ":")
                            If String.Compare(telParts(0), "CELL", True) = 0 Then
                                itm.MobileTelephoneNumber = getVCFValue(sLine)
                            ElseIf String.Compare(telParts(0), "FAX", True) = 0 Then
                                itm.BusinessFaxNumber = getVCFValue(sLine)
                            ElseIf String.Compare(telParts(0), "HOME", True) = 0 Then
                                itm.HomeTelephoneNumber = getVCFValue(sLine)
                            ElseIf String.Compare(telParts(0), "WORK", True) = 0 Then
                                itm.BusinessTelephoneNumber = getVCFValue(sLine)
                            ElseIf String.Compare(telParts(0), "OTHER", True) = 0 Then
                                itm.OtherTelephoneNumber = getVCFValue(sLine)
                            End If
                        ElseIf InStr(sLine, "URL;type=") = 1 Then
                            Dim strvalue As String()
                            strvalue = System.Text.RegularExpressions.Regex.Split(Mid(sLine, InStr(sLine, "=", vbTextCompare) + 1, Len(sLine)), ":")
                            ' String.Compare here has no ignore-case argument, so only upper-case
                            ' WORK or HOME match, while InStr above matched the prefix in any
                            ' case.
                            If String.Compare(strvalue(0), "WORK") = 0 Then
                                itm.BusinessHomePage = getVCFValue(sLine)
                            ElseIf String.Compare(strvalue(0), "HOME") = 0 Then
                                itm.PersonalHomePage = getVCFValue(sLine)

                            End If
                        ElseIf InStr(sLine, "X-YAHOO:") = 1 Then
                            itm.WebPage = getVCFValue(sLine)
                        ElseIf InStr(sLine, "CATEGORIES:") = 1 Then
                            itm.Categories = getVCFValue(sLine)
                        ElseIf InStr(sLine, "END:VCARD") = 1 Then
                            NewItem = True
                        End If
                        If NewItem Then
                            ' Save comes before the insert because a new item's EntryID only
                            ' exists once it is saved. The new row stores that EntryID, the card
                            ' id, FLAG 'S' and 'evdeza'.
                            itm.Save()
                            lastSavedTime = itm.LastModificationTime
                            NewItem = False
                            qry = "insert into conMapping values('" & Trim(itm.EntryID) & "','" & Trim(zohouid).Replace("'", "''") & "','S','evdeza')"
                            result = database.readdata(dbpath, qry, True)
                            itm = Nothing
                            ' Clearing itm and the state makes lines between END:VCARD and the
                            ' next id line do nothing.
                            NewItemCreated = "false1"
                            totalzia = totalzia + 1

                        End If
                    ElseIf NewItemCreated = "False" Then
                        If InStr(sLine, "X-DELETED:TRUE") = 1 Then
                            delete = True
                        Else
                            delete = False
                        End If
                        If delete = False Then
                            If Not itm Is Nothing Then
                                ' A contact whose parent folder is named "Deleted Items" gets no
                                ' field updates. Because END:VCARD is matched only inside the
                                ' Else, it is also never saved and its FLAG stays as it was.
                                If CType(itm.Parent, Outlook.Folder).Name = "Deleted Items" Then
                                Else
                                    If InStr(sLine, "FN:") = 1 Then
                                        itm.FirstName = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "X-UPDATED-TIME:") = 1 Then
                                        edate = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "MN:") = 1 Then
                                        itm.MiddleName = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "LN:") = 1 Then
                                        itm.LastName = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "N:") = 1 Then
                                        Dim strName As String

                                        strName = getVCFValue(sLine)

                                        Dim words() As String = System.Text.RegularExpressions.Regex.Split(strName, ";")
                                        Dim word As String

                                        If words.Count > 0 Then
                                            itm.LastName = If(String.IsNullOrEmpty(words(0)), "", words(0))
                                            itm.FirstName = If(String.IsNullOrEmpty(words(1)), "", words(1))
                                            itm.MiddleName = If(String.IsNullOrEmpty(words(2)), "", words(2))
                                        End If
                                    ElseIf InStr(sLine, "NICKNAME:") = 1 Then
                                        itm.NickName = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "EMAIL;TYPE=") = 1 Then
                                        Dim email As String

                                        email = getVCFValue(sLine)
                                        If itm.Email1Address = "" Then
                                            itm.Email1Address = getVCFValue(email)
                                        ElseIf itm.Email2Address = "" Then
                                            If StrComp(itm.Email1Address, email, vbTextCompare) <> 0 Then
                                                itm.Email2Address = email
                                            End If
                                        ElseIf itm.Email3Address = "" Then
                                            If (StrComp(itm.Email1Address, email, vbTextCompare) <> 0 And StrComp(itm.Email2Address, email, vbTextCompare) <> 0) Then
                                                itm.Email3Address = email
                                            End If
                                        End If
                                    ElseIf InStr(sLine, "GENDER:") = 1 Then
                                        If StrComp(getVCFValue(sLine), "M", vbTextCompare) = 0 Then
                                            itm.Gender = Outlook.OlGender.olMale

                                        Else
                                            itm.Gender = Outlook.OlGender.olFemale
                                        End If
                                    ElseIf InStr(sLine, "PHOTO;") Then
                                        getPhotoFromURL(sLine, zohouid, itm, isorg)
                                    ElseIf InStr(sLine, "BDAY:") = 1 Then
                                        Dim dateStr As String
                                        dateStr = getVCFValue(sLine)
                                        LogTheMessage("Birth day :: " & dateStr, 0)
                                        If Not String.IsNullOrEmpty(dateStr) Then
                                            xdate = CDate(dateStr)
                                            itm.Birthday = xdate
                                        End If
                                    ElseIf InStr(sLine, "ADR;TYPE=") = 1 Then
                                        Dim adrParts As Object      'Declare a variable
                                        Dim str6 As String      'Declare a variable
                                        adrParts = System.Text.RegularExpressions.Regex.Split(Mid(sLine, InStr(sLine, "=", vbTextCompare) + 1, Len(sLine)), ":")

                                        If String.Compare(adrParts(0), "HOME", True) = 0 Then
                                            addresssplitup(itm, getVCFValue(sLine), 1)
                                        ElseIf String.Compare(adrParts(0), "WORK", True) = 0 Then
                                            addresssplitup(itm, getVCFValue(sLine), 2)
                                        End If
                                    ElseIf InStr(sLine, "ORG:") = 1 Then
                                        itm.CompanyName = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "TITLE:") = 1 Then
                                        itm.JobTitle = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "X-DESIGNATION:") = 1 Then
                                        itm.Profession = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "NOTE:") = 1 Then
                                        itm.Body = CreateCR(getVCFValue(sLine))
                                    ElseIf InStr(sLine, "TEL;TYPE=") = 1 Then
                                        Dim telParts As Object
                                        Dim telTypeParts As Object
                                        telParts = System.Text.RegularExpressions.Regex.Split(Mid(sLine, InStr(sLine, "=", vbTextCompare) + 1, Len(sLine)), ":")
                                        telTypeParts = System.Text.RegularExpressions.Regex.Split(telParts(0), ":")

                                        If String.Compare(telParts(0), "CELL", True) = 0 Then
                                            itm.MobileTelephoneNumber = getVCFValue(sLine)
                                        ElseIf String.Compare(telParts(0), "FAX", True) = 0 Then
                                            itm.BusinessFaxNumber = getVCFValue(sLine)
                                        ElseIf String.Compare(telParts(0), "HOME", True) = 0 Then
                                            itm.HomeTelephoneNumber = getVCFValue(sLine)
                                        ElseIf String.Compare(telParts(0), "WORK", True) = 0 Then
                                            itm.BusinessTelephoneNumber = getVCFValue(sLine)
                                        ElseIf String.Compare(telParts(0), "OTHER", True) = 0 Then
                                            itm.OtherTelephoneNumber = getVCFValue(sLine)
                                        End If
                                    ElseIf InStr(sLine, "URL;type=pref:") = 1 Then
                                        itm.PersonalHomePage = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "X-YAHOO:") = 1 Then
                                        itm.WebPage = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "CATEGORIES:") = 1 Then
                                        itm.Categories = getVCFValue(sLine)
                                    ElseIf InStr(sLine, "END:VCARD") = 1 Then
                                        NewItem = True
                                    End If
                                End If
                            End If
                            If NewItem Then
                                itm.Save()
                                lastSavedTime = itm.LastModificationTime
                                NewItem = False

                                ' When winningvalue equals 2 the row gets FLAG 'M', otherwise 'S';
                                ' the second id lookup leaves out rows flagged 'M'.
                                If winningvalue = 2 Then
                                    qry = "update conMapping set FLAG='M' where EntryID='" & mappedRow(0) & "'"
                                    result = database.readdata(dbpath, qry, True)
                                Else
                                    qry = "update conMapping set FLAG='S' where EntryID='" & mappedRow(0) & "'"
                                    result = database.readdata(dbpath, qry, True)
                                End If
                                itm = Nothing
                                NewItemCreated = "false1"
                                ' A saved reopened contact counts toward both ZIA and
                                ' totalziadded.
                                totalzia = totalzia + 1
                                totalziadded = totalziadded + 1
                            End If
                        End If
                    End If

                Catch ex As Exception
                    LogTheMessage("EvdezaContacts.contactParser : ERROR WHILE PARSING : " & sLine, 0)
                    LogTheMessage("EvdezaContacts.contactParser : Error Source : " & ex.Source, 0)
                    LogTheMessage("EvdezaContacts.contactParser : Error stack trace : " & ex.StackTrace, 0)
                    LogTheMessage("EvdezaContacts.contactParser : Error stack trace : " & ex.Message, 0)
                    evdezaConFileParserErr = evdezaConFileParserErr + vbCrLf + vbCrLf + ex.ToString
                    FileVCFParser = False
                End Try
            End While
            oSR.Close()
            LogTheMessage("EvdezaContacts.contactParser : Ended file parsing : " & Now, 0)

            ' lastSavedTime holds the last saved item's modification time and starts at Date's
            ' default. A run that saves nothing never moves updateoutlookcontacttime, and the
            ' value only ever moves forward.
            If (updateoutlookcontacttime < lastSavedTime) Then
                updateoutlookcontacttime = lastSavedTime
            End If
        End If
        LogTheMessage("EvdezaContacts.contactParser : ================================ Ended FileParser================================", 0)
        ' The organisation run adds onto the counts already in cntJson, while the personal run
        ' replaces them, so the personal file has to be parsed first. For example, 40 and 35 from
        ' the personal file then 10 and 8 from the organisation file give ZIP 50 and ZIA 43.
        ' Without data.zip both counts are 0.
        If isorg = True Then
            cntJson.Put("ZIP", cntJson("ZIP") + totalzip) 'total evdeza records
            cntJson.Put("ZIA", cntJson("ZIA") + totalzia) ' total number added to outlook
        Else
            cntJson.Put("ZIP", totalzip) 'total evdeza records
            cntJson.Put("ZIA", totalzia) ' total number added to outlook
        End If

        ' Errors collected during this run are sent once and then cleared, so the next run reports
        ' only its own.
        If Not String.IsNullOrEmpty(evdezaConFileParserErr) Then
            sendError(evdezaConFileParserErr, "Parsing evdeza vcf file")
            evdezaConFileParserErr = ""
        End If
        LogTheMessage("EvdezaContacts.contactParser : ZIP --" & totalzip, 0)
        LogTheMessage("EvdezaContacts.contactParser : ZIA --" & totalzia, 0)
        Return True
    End Function
    Public Function getVCFValue(ByVal vcfLine As String) As String
        getVCFValue = Mid(vcfLine, InStr(vcfLine, ":", vbTextCompare) + 1, Len(vcfLine))
    End Function
    ''' <summary>
    ''' Same extraction as getVCFValue, then split on semicolons: "N:Doe;John;;" gives "Doe",
    ''' "John", "" and "".
    ''' </summary>
    Public Function getVCFValuesplit(ByVal vcfLine As String) As String()
        getVCFValuesplit = Split(Mid(vcfLine, InStr(vcfLine, ":", vbTextCompare) + 1, Len(vcfLine)), ";", , vbTextCompare)
    End Function
    ''' <summary>
    ''' Turns a trigger such as "TRIGGER:-PT15M" into minutes. The number is the text between "-PT"
    ''' (or "-P") and the last character, which is the unit M, H or D. "TRIGGER:-PT15M" gives 15,
    ''' and "TRIGGER:-P1D" gives 1 × 24 × 60 = 1440. Any other unit leaves the Short default of 0.
    ''' </summary>
    Public Function getALRMValue(ByVal trigger As String) As Short
        Dim unit As Object
        Dim Time As String
        ' Len - (Len - 1) is 1, so unit is the last character.
        unit = Right(trigger, Len(trigger) - (Len(trigger) - 1))
        ' The "-PT" test needs text before the duration (position above 1); a bare "-PT15M" falls
        ' to the "-P" branch.
        If InStr(trigger, "-PT") > 1 Then
            Time = CShort(Mid(trigger, InStr(trigger, "-PT") + 3, Len(trigger) - (InStr(trigger, "-PT") + 3)))
        Else
            Time = CShort(Mid(trigger, InStr(trigger, "-P") + 2, Len(trigger) - (InStr(trigger, "-P") + 2)))
        End If
        If unit = "M" Then
            getALRMValue = CShort(Time)
        ElseIf unit = "H" Then
            getALRMValue = Time * 60
        ElseIf unit = "D" Then
            getALRMValue = Time * 24 * 60
        End If
        Time = 1
        unit = VariantType.Null
    End Function
    ''' <summary>
    ''' imgName is the EntityID from the vcf, prefixed "ORG-" for organisation contacts. The prefix
    ''' is stripped for the request but kept in the file name, so both kinds can share
    ''' EvdezaContactImages.
    ''' </summary>
    Public Function getPhotoFromURL(val As String, imgName As String, conObj As Outlook.ContactItem, isorg As Boolean)
        Dim conPhotoPath As String
        Dim vcfImg As Image

        ' Backslashes are swapped for the platform separator so the later containment check
        ' compares like with like.
        conPhotoPath = (bGetRegUserPath + "\EvdezaContactImages").Replace("\", IO.Path.DirectorySeparatorChar)
        If isorg = False Then
            ' For a personal id "123" the body is "contactId=123&photosize=thumbnail&authtoken=…",
            ' sent to the photo endpoint under CON_URL.
            vcfImg = DownloadImage(CON_URL + "/syncapi/contact/photo?", "contactId=" & imgName & "&photosize=thumbnail&authtoken=" & gEvdezaTicketId1)
        Else
            Dim zoid As String()
            ' Splitting "ORG-123" on "ORG-" gives "" and "123", so zoid(1) is the bare id and the
            ' request adds isOrg=true.
            zoid = Split(imgName, "ORG-")
            vcfImg = DownloadImage(CON_URL + "/syncapi/contact/photo?", "contactId=" & zoid(1) & "&photosize=thumbnail&isOrg=true&authtoken=" & gEvdezaTicketId1)
        End If

        If Not vcfImg Is Nothing Then
            Dim photoFile As String = (conPhotoPath & "\ConEvdeza_" & imgName & ".jpg").Replace("\", IO.Path.DirectorySeparatorChar)
            ' A name whose full path resolves outside EvdezaContactImages, for example one
            ' containing ..\, is logged, and no photo is saved or attached.
            If Not IsPathInsideFolder(conPhotoPath, photoFile) Then
                LogTheMessage("EvdezaContacts.contactParser : Invalid image name " & imgName, 0)
                Exit Function
            End If
            ' The picture is attached to the open contact, which is stored when END:VCARD saves
            ' it.
            vcfImg.Save(photoFile)
            conObj.AddPicture(photoFile)
        Else
            LogTheMessage("EvdezaContacts.contactParser : Image Empty ", 0)
        End If
    End Function
    Private Function IsPathInsideFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        Try
            ' The trailing separator stops a sibling such as ...\EvdezaContactImages2 from
            ' passing as inside. GetFullPath throws on illegal path characters, and the catch
            ' turns that into False.
            Dim baseFull As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim fileFull As String = System.IO.Path.GetFullPath(filePath)
            ' The comparison ignores case, matching how Windows treats file paths.
            Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts a form-encoded body to the URL with a From: Outlook header and a 20-second timeout,
    ''' and decodes the response as an image. Any failure, such as a network error, an HTTP error
    ''' status or a body that is not an image, is logged and returns Nothing, which getPhotoFromURL
    ''' logs as an empty image.
    ''' </summary>
    Public Function DownloadImage(ByVal _URL As String, ByVal _CONTENT As String) As Image
        Dim _HttpWebRequest As System.Net.HttpWebRequest
        Dim result As Image = Nothing

        Try
            Dim _resp As System.Net.WebResponse

            Dim _webHeaderCollection As System.Net.WebHeaderCollection = New System.Net.WebHeaderCollection()
            _webHeaderCollection.Add("From", "Outlook")

            _HttpWebRequest = System.Net.WebRequest.Create(_URL)
            _HttpWebRequest.Method = "POST"
            _HttpWebRequest.Headers = _webHeaderCollection
            _HttpWebRequest.KeepAlive = False
            _HttpWebRequest.AllowWriteStreamBuffering = True

            ' ContentLength is set from the UTF-8 byte count, not the string length, because the
            ' declared length has to match the bytes written to the request stream.
            Dim _byteData() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(_CONTENT)
            _HttpWebRequest.ContentType = "application/x-www-form-urlencoded"
            _HttpWebRequest.ContentLength = _byteData.Length
            _HttpWebRequest.Timeout = 20000
            Dim postStream As System.IO.Stream = _HttpWebRequest.GetRequestStream()
            postStream.Write(_byteData, 0, _byteData.Length)
            postStream.Close()

            _resp = _HttpWebRequest.GetResponse()
            result = Image.FromStream(_resp.GetResponseStream())

            _resp.Close()
        Catch ex As Exception
            LogTheMessage("EvdezaContacts.contactParser : Error while downloading url " & _URL, 0)
            LogTheMessage("EvdezaContacts.contactParser : Error while dowmloading" & ex.ToString, 0)
            LogTheMessage("EvdezaContacts.contactParser : Error while dowmloading" & ex.Source, 0)
            LogTheMessage("EvdezaContacts.contactParser : Error while dowmloading" & ex.StackTrace, 0)
            LogTheMessage("EvdezaContacts.contactParser : Error while dowmloading" & ex.Message, 0)
            Return Nothing
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Replaces each literal two-character sequence backslash-n with CR LF, e.g. "a\nb" becomes
    ''' "a", a line break, then "b". ByRef means a caller's variable is rewritten too; the NOTE
    ''' calls pass a function result, so only the return value matters there.
    ''' </summary>
    Public Function [CreateCR](ByRef thestr As String) As String
        thestr = Replace(thestr, "\n", vbCrLf)
        Return thestr
    End Function


End Module
