' Keeps id mappings between Outlook items and their paired ids in the local data.zip SQLite file,
' and exports Outlook contacts as vCard 3.0 text. The mapping helpers build SQL text with quotes
' doubled by EscapeSql and pass it to readdata, which returns rows as nested JsonArrays; an empty
' array means no match. GetOlVCFCon walks one Outlook contact folder, reads and rewrites the
' conMapping FLAG column for each contact, and writes cards into Outlookcontact.vcf and numbered
' part files. getOLVCF later reads those files back as text. Option Compare Text makes the = and
' <> string tests in this module case-insensitive.
Option Compare Text

Imports Jayrock.Json
Imports Microsoft.Office.Interop

Module ContactsUtil

    ''' <summary>
    ''' Doubles each single quote so a value stays inside the quoted SQL literal it is pasted into;
    ''' for example, it's becomes it''s. Every query here that embeds caller text goes through it.
    ''' </summary>
    Private Function EscapeSql(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Looks up TABLE2 by Outlook id (AA2) and returns BB2 from the first matching row, or "0" when
    ''' there is none. The id "0" is never looked up; it gives the number of TABLE2 rows instead.
    ''' </summary>
    Function getzohoId(ByVal OlId As String) As String        'Get evdeza calender id based on outlook id
        Dim res As String
        Dim dbpath = gsEvdezaUserFolder + "\data.zip"
        Dim qry As String
        Dim data As JsonArray
        Dim n As Integer

        If (OlId <> "0") Then
            qry = "select BB2 from TABLE2 where AA2='" & EscapeSql(OlId) & "'"
            data = readdata(dbpath, qry)
            n = data.Count
            If n > 0 Then
                ' data(0)(0) is the first column of the first row; when several rows share one
                ' AA2, the others are ignored.
                res = data(0)(0)
            Else
                res = "0"
            End If
        Else
            ' count(*) always yields one row, so on this path the row count comes back as text.
            qry = "SELECT count(*) FROM TABLE2"
            data = readdata(dbpath, qry)
            n = data.Count
            If n > 0 Then
                res = data(0)(0)
            Else
                res = "0"
            End If

        End If
        Return res

    End Function
    ''' <summary>
    ''' Records one Outlook-to-paired-id mapping in TABLE2 unless a row for the trimmed Outlook id
    ''' already exists; a duplicate is left unchanged and still returns True. Values go in table
    ''' column order: Outlook id, paired id, folder id and UID, each trimmed, then the literal
    ''' source OUTLOOK. False comes only from the L0 handler.
    ''' </summary>
    Function Mapping2OL(ByVal OlStr As String, ByVal EvdezaStr As String, ByVal OlFldStr As String, ByVal UID As String) As Boolean

        ' Any runtime error jumps to L0, which logs the Err fields and returns False. This
        ' includes reading Count on the Nothing that readdata returns after an SQLite failure.
        On Error GoTo L0
        ' Mapping Outlook Event and Evdeza Event

        Dim dbpath = gsEvdezaUserFolder + "\data.zip"
        Dim qry As String
        Dim data As JsonArray
        Dim insertQry As String


        ' The lookup trims the id in the same way the insert does, so an id with stray edge spaces
        ' still matches the stored value.
        qry = "select * from TABLE2 where AA2='" & EscapeSql(Trim$(OlStr)) & "'"
        data = readdata(dbpath, qry)
        If data.Count = 0 Then
            insertQry = "insert into " + "TABLE2" + " values('" + EscapeSql(Trim(OlStr)) + "','" + EscapeSql(Trim(EvdezaStr)) + "','" + EscapeSql(Trim(OlFldStr)) + "','" + EscapeSql(Trim(UID)) + "','OUTLOOK')"
            data = readdata(dbpath, insertQry)
            Return True

        End If

        Return True

L0:

        LogTheMessage("EvdezaContacts.contactUtil : Error Description - Mappin2OL : " & Err.Description, 0)
        LogTheMessage("EvdezaContacts.contactUtil : Error Source -  Mappin2OL : " & Err.Source, 0)
        LogTheMessage("EvdezaContacts.contactUtil : Error number -  Mappin2OL : " & Err.Number, 0)

        Return False

    End Function
    ''' <summary>
    ''' Appends a TABLE4 row of Outlook id, paired id and Outlook modification time in column order,
    ''' with no check for an existing row; chkConf later looks TABLE4 up by BB4 and reads CC4. True
    ''' is returned whenever readdata returns, because readdata logs SQLite errors itself rather
    ''' than raising them.
    ''' </summary>
    Function AddtoConf(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal OlModTime As String) As Boolean

        Dim dbpath = gsEvdezaUserFolder + "\data.zip"
        Dim qry As String
        Dim data As JsonArray
        qry = "insert into " + "TABLE4" + " values('" + EscapeSql(OutlookStr) + "','" + EscapeSql(EvdezaStr) + "','" + EscapeSql(OlModTime) + "')"

        data = readdata(dbpath, qry)
        Return True

    End Function
    ''' <summary>
    ''' Reverse of the lookup by Outlook id: finds the TABLE2 row whose BB2 equals the paired id and
    ''' returns its AA2, or "0" when none matches. When several rows match, the first row read wins.
    ''' </summary>
    Function getOutlookId(ByVal evdezaEveId As String) As String

        Dim res, dbpath, qry As String
        Dim data As JsonArray

        dbpath = gsEvdezaUserFolder + "\data.zip"
        qry = "select AA2 from TABLE2 where BB2='" & EscapeSql(evdezaEveId) & "'"
        data = readdata(dbpath, qry)

        If (data.Count > 0) Then
            res = data(0)(0)
        Else
            res = "0"
        End If

        Return res

    End Function
    ''' <summary>
    ''' Returns strings, not Booleans. "Nothing" means TABLE4 has no row for the id. "False" means
    ''' the stored time, shifted by the offset from TABLE3, is later than EvdezaModTime. Otherwise
    ''' it returns "Check", including when the two times are equal.
    ''' </summary>
    Function chkConf(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal EvdezaModTime As String) As String

        Dim dbpath = gsEvdezaUserFolder + "\data.zip"

        Dim qry As String
        Dim data As JsonArray
        Dim data2 As JsonArray
        Dim data3 As JsonArray
        Dim UTCtime, shiftedTime, OlTime As Date
        Dim zTimeDiff As String

        ' Only the first TABLE4 row for the trimmed id is used.
        qry = "select CC4 from TABLE4 where BB4='" & EscapeSql(Trim$(EvdezaStr)) & "'"
        data = readdata(dbpath, qry)
        If data.Count() = 0 Then
            Return "Nothing"
        Else
            data2 = data(0)

            dbpath = gsEvdezaUserFolder + "\data.zip"
            ' The offset comes from the TABLE3 row with AA3=1. If that row is missing, data3(0)
            ' raises, and because there is no handler here the error reaches the caller.
            qry = "select DD3 from TABLE3 where AA3=1"
            data3 = readdata(dbpath, qry)
            zTimeDiff = data3(0)(0)

            ' Formatting to whole seconds and parsing back drops fractions of a second, so both
            ' times are compared at one-second precision. For example, 10:00:00.7 and 10:00:00.2
            ' compare equal and give Check.
            UTCtime = CDate(Format(CDate(EvdezaModTime), "yyyy-MM-dd HH:mm:ss"))

            ' The offset is a count of seconds added to the stored Outlook time (CC4) of the first
            ' matching TABLE4 row. For example, 19800 moves it 5.5 hours later before the comparison.
            shiftedTime = DateAdd(DateInterval.Second, CDbl(zTimeDiff), CDate(data2(0)))
            ' The shifted Outlook time gets the same one-second truncation, so the comparison
            ' below uses matching precision on both sides.
            OlTime = CDate(Format(shiftedTime, "yyyy-MM-dd HH:mm:ss"))


            If OlTime > UTCtime Then
                'Outlook modification time greater than evdeza mod time
                Return "False"
            Else
                Return "Check"
            End If

        End If

    End Function

    ''' <summary>
    ''' Exports one Outlook folder's contacts as vCard 3.0 text and returns "True" when at least one
    ''' card was built, else "False"; the number built is also stored in cntJson under OIP. olFldr
    ''' is a comma list of id#... entries, and only the part before # in the first entry is used.
    ''' Mapped contacts are exported only when changed after outlooktime, and their FLAG is
    ''' rewritten; unmapped ones are always exported, without X-ZCONTACT-ID.
    ''' </summary>
    Function GetOlVCFCon(olFldr As String, zUserId As String, outlooktime As DateTime, firsttime As String) As String
        Dim str As String
        Dim fno As Integer

        Dim Items As Outlook.Items
        Dim olContact As Outlook.ContactItem
        Dim dbpath, qry As String
        Dim retData, data, resData As JsonArray
        Dim count As Integer
        Dim partNo As Integer
        Dim OutlookCountcontact As Object


        fno = FreeFile()
        LogTheMessage("EvdezaContacts.contactUtil : Getting outlook datas", 0)

        If String.IsNullOrEmpty(outlooktime) Then
            outlooktime = Date.FromOADate(0)
        End If

        OutlookCountcontact = 0

        Dim firstEntryParts() As String

        ' Output mode creates or empties the main file, so each run starts it fresh. Part files
        ' are opened later as count reaches multiples of 200.
        FileOpen(fno, gsEvdezaUserFolder + "\" + "Outlookcontact.vcf", OpenMode.Output)
        Dim folderEntries() = Split(olFldr, ",")
        firstEntryParts = Split(folderEntries(0), "#")
        Items = golApp.GetNamespace("MAPI").GetFolderFromID(firstEntryParts(0)).Items
        LogTheMessage("EvdezaContacts.contactUtil : Contacts item count - GetOLVCFCon :  " & Items.Count, 0)

        If (Items.Count > 0) Then
            ' Mapping lookups use data.zip under bGetRegUserPath, not gsEvdezaUserFolder. When
            ' that file is missing, no card is written, the .vcf stays empty and the result is
            ' "False".
            If System.IO.File.Exists(bGetRegUserPath + "\" + "data.zip") Then


                dbpath = bGetRegUserPath + "\" + "data.zip"

                ' Each contact is handled in its own Try, so a failing item is logged and the loop
                ' goes on with the next one.
                For Each olContact In Items
                    Try
                        qry = "select EntryID,EntityID,FLAG from conMapping where EntryID='" & EscapeSql(olContact.EntryID) & "'"
                        data = readdata(dbpath, qry)

                        ' count rises once per contact and is lowered again for contacts skipped
                        ' by the time test or the ORG test; it drives the 200-card file split
                        ' below.
                        count = count + 1

                        If data.Count() > 0 Then
                            retData = data(0)
                            ' Only contacts modified after outlooktime are considered here; older
                            ' ones fall to the Else further down, which sets FLAG to S.
                            If (olContact.LastModificationTime > outlooktime) Then
                                ' String.Contains is ordinal and ignores Option Compare, so only
                                ' an uppercase ORG in the paired id skips the contact, and its
                                ' FLAG is left untouched.
                                If Not (retData(1).ToString.Contains("ORG")) Then 'This Condition will not run when Organisation not Allowed
                                    ' A FLAG of M, or m under Option Compare Text, means the
                                    ' contact is not exported this time. The Else sets the flag to
                                    ' S, so the next change is exported.
                                    If retData(2) <> "M" Then
                                        OutlookCountcontact = OutlookCountcontact + 1
                                        str = "BEGIN:VCARD"
                                        str = str & vbCrLf & "VERSION:3.0"
                                        str = str & vbCrLf & "X-ZCLIENT-ID:" & olContact.EntryID
                                        str = str & vbCrLf & "X-ZCONTACT-ID:" & retData(1)
                                        ' N holds last;first;middle;nickname. The X-ZCONTACT-ID
                                        ' line above ties the card to the paired id stored in
                                        ' conMapping.
                                        str = str & vbCrLf & "N:" & olContact.LastName & ";" & olContact.FirstName & ";" & olContact.MiddleName & ";" & olContact.NickName & ";"
                                        str = str & vbCrLf & "FN:" & olContact.FirstName
                                        str = str & vbCrLf & "MN:" & olContact.MiddleName
                                        str = str & vbCrLf & "LN:" & olContact.LastName
                                        str = str & vbCrLf & "NICKNAME:" & olContact.NickName
                                        str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email1Address
                                        str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email2Address
                                        str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email3Address
                                        str = str & vbCrLf & "TEL;TYPE=CELL:" & olContact.MobileTelephoneNumber
                                        str = str & vbCrLf & "TEL;TYPE=HOME:" & olContact.HomeTelephoneNumber
                                        str = str & vbCrLf & "TEL;TYPE=FAX:" & olContact.BusinessFaxNumber
                                        str = str & vbCrLf & "TEL;TYPE=WORK:" & olContact.BusinessTelephoneNumber
                                        str = str & vbCrLf & "TEL;TYPE=OTHER:" & olContact.OtherTelephoneNumber

                                        ' Any gender other than female, including unspecified, is
                                        ' written as M.
                                        If (olContact.Gender = Outlook.OlGender.olFemale) Then
                                            str = str & vbCrLf & "GENDER:F"
                                        Else
                                            str = str & vbCrLf & "GENDER:M"
                                        End If

                                        ' The picture is embedded as base64 when the helper
                                        ' returns something other than "0"; otherwise PHOTO:NULL
                                        ' is written.
                                        If (olContact.HasPicture) Then
                                            If getOLContactsPhoto(olContact) <> "0" Then
                                                str = str & vbCrLf & "PHOTO;TYPE=JPEG;ENCODING=B:" & getOLContactsPhoto(olContact) & ";"
                                            Else
                                                str = str & vbCrLf & "PHOTO:NULL"
                                            End If
                                        Else
                                            str = str & vbCrLf & "PHOTO:NULL"
                                        End If

                                        ' Street lines are joined with a literal \n so a
                                        ' multi-line street stays on one vCard line. The PO box
                                        ' and extended-address fields are left empty.
                                        str = str & vbCrLf & "ADR;TYPE=HOME:;" & replaceslash(olContact.HomeAddressStreet) & ";;" & olContact.HomeAddressCity & ";" & olContact.HomeAddressState & ";" & olContact.HomeAddressPostalCode & ";" & olContact.HomeAddressCountry
                                        str = str & vbCrLf & "ADR;TYPE=WORK:;" & replaceslash(olContact.BusinessAddressStreet) & ";;" & olContact.BusinessAddressCity & ";" & olContact.BusinessAddressState & ";" & olContact.BusinessAddressPostalCode & ";" & olContact.BusinessAddressCountry
                                        str = str & vbCrLf & "ORG:" & olContact.CompanyName & ";;"
                                        str = str & vbCrLf & "TITLE:" & olContact.JobTitle
                                        str = str & vbCrLf & "X-DESIGNATION:" & olContact.Profession
                                        str = str & vbCrLf & "X-YAHOO:" & olContact.WebPage
                                        str = str & vbCrLf & "URL;type=pref:" & olContact.PersonalHomePage
                                        str = str & vbCrLf & "NOTE:" & GetRedempdesc(olContact)
                                        str = str & vbCrLf & "CATEGORIES:" & olContact.Categories
                                        ' The BDAY line is left out when the helper returns an
                                        ' empty string.
                                        If getBdayDate(olContact.Birthday) <> "" Then
                                            str = str & vbCrLf & "BDAY:" & getBdayDate(olContact.Birthday)
                                        End If

                                        str = str & vbCrLf & "END:VCARD"
                                        str = str & vbCrLf

                                        ' updateoutlookcontacttime keeps the latest modification
                                        ' time among the exported contacts.
                                        If updateoutlookcontacttime < olContact.LastModificationTime Then
                                            updateoutlookcontacttime = olContact.LastModificationTime

                                        End If
                                        ' Worked example: the 200th counted contact is written
                                        ' into the current file, that file is closed, and
                                        ' Outlookcontact_1.vcf is opened with TotalFiles set to 1.
                                        ' At 400 the output moves on to _2.
                                        If (count Mod 200 = 0) Then

                                            PrintLine(fno, str)
                                            FileClose(fno)
                                            partNo = partNo + 1
                                            TotalFiles = partNo
                                            fno = FreeFile()
                                            FileOpen(fno, gsEvdezaUserFolder + "\" + "Outlookcontact" & "_" & partNo & ".vcf", OpenMode.Output)

                                        Else
                                            PrintLine(fno, str)
                                            str = ""
                                        End If

                                        ' After export the flag becomes M when winningvalue is 1,
                                        ' else S. An M makes the next run skip this contact once.
                                        If winningvalue = 1 Then
                                            qry = "update conMapping set FLAG='M' where EntryID='" & EscapeSql(olContact.EntryID) & "'"
                                            resData = readdata(dbpath, qry)
                                        Else
                                            qry = "update conMapping set FLAG='S' where EntryID='" & EscapeSql(olContact.EntryID) & "'"
                                            resData = readdata(dbpath, qry)
                                        End If
                                    Else
                                        qry = "update conMapping set FLAG='S' where EntryID='" & EscapeSql(olContact.EntryID) & "'"
                                        resData = readdata(dbpath, qry)
                                    End If
                                Else
                                    count = count - 1
                                End If
                            Else
                                ' Unchanged contacts do not count toward the file split, and their
                                ' FLAG is set to S.
                                count = count - 1
                                qry = "update conMapping set FLAG='S' where EntryID='" & EscapeSql(olContact.EntryID) & "'"
                                resData = readdata(dbpath, qry)
                            End If


                        Else
                            ' With no conMapping row, the contact is exported as new: there is no
                            ' X-ZCONTACT-ID line, and no mapping row or flag is written here.
                            ' Unlike the mapped branch, this card also has no X-YAHOO or URL
                            ' lines.
                            OutlookCountcontact = OutlookCountcontact + 1
                            str = "BEGIN:VCARD"
                            str = str & vbCrLf & "VERSION:3.0"
                            str = str & vbCrLf & "X-ZCLIENT-ID:" & olContact.EntryID
                            str = str & vbCrLf & "N:" & olContact.LastName & ";" & olContact.FirstName & ";" & olContact.MiddleName & ";" & olContact.NickName & ";"
                            str = str & vbCrLf & "FN:" & olContact.FirstName
                            str = str & vbCrLf & "MN:" & olContact.MiddleName
                            str = str & vbCrLf & "LN:" & olContact.LastName
                            str = str & vbCrLf & "NICKNAME:" & olContact.NickName
                            str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email1Address
                            str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email2Address
                            str = str & vbCrLf & "EMAIL;TYPE=INTERNET:" & olContact.Email3Address
                            str = str & vbCrLf & "TEL;TYPE=CELL:" & olContact.MobileTelephoneNumber
                            str = str & vbCrLf & "TEL;TYPE=HOME:" & olContact.HomeTelephoneNumber
                            str = str & vbCrLf & "TEL;TYPE=FAX:" & olContact.BusinessFaxNumber
                            str = str & vbCrLf & "TEL;TYPE=WORK:" & olContact.BusinessTelephoneNumber
                            str = str & vbCrLf & "TEL;TYPE=OTHER:" & olContact.OtherTelephoneNumber

                            If (olContact.Gender = Outlook.OlGender.olFemale) Then
                                str = str & vbCrLf & "GENDER:F"
                            Else
                                str = str & vbCrLf & "GENDER:M"
                            End If

                            If (olContact.HasPicture) Then
                                If getOLContactsPhoto(olContact) <> "0" Then
                                    str = str & vbCrLf & "PHOTO;TYPE=JPEG;ENCODING=B:" & getOLContactsPhoto(olContact) & ";"
                                Else
                                    str = str & vbCrLf & "PHOTO:NULL"
                                End If

                            Else
                                str = str & vbCrLf & "PHOTO:NULL"
                            End If

                            str = str & vbCrLf & "ADR;TYPE=HOME:;" & replaceslash(olContact.HomeAddressStreet) & ";;" & olContact.HomeAddressCity & ";" & olContact.HomeAddressState & ";" & olContact.HomeAddressPostalCode & ";" & olContact.HomeAddressCountry
                            str = str & vbCrLf & "ADR;TYPE=WORK:;" & replaceslash(olContact.BusinessAddressStreet) & ";;" & olContact.BusinessAddressCity & ";" & olContact.BusinessAddressState & ";" & olContact.BusinessAddressPostalCode & ";" & olContact.BusinessAddressCountry
                            str = str & vbCrLf & "ORG:" & olContact.CompanyName & ";;"
                            str = str & vbCrLf & "TITLE:" & olContact.JobTitle
                            str = str & vbCrLf & "X-DESIGNATION:" & olContact.Profession
                            str = str & vbCrLf & "CATEGORIES:" & olContact.Categories
                            str = str & vbCrLf & "NOTE:" & GetRedempdesc(olContact)
                            If getBdayDate(olContact.Birthday) <> "" Then
                                str = str & vbCrLf & "BDAY:" & getBdayDate(olContact.Birthday)
                            End If

                            str = str & vbCrLf & "END:VCARD"

                            If updateoutlookcontacttime < olContact.LastModificationTime Then
                                updateoutlookcontacttime = olContact.LastModificationTime

                            End If
                            If (count Mod 200 = 0) Then

                                PrintLine(fno, str)
                                FileClose(fno)
                                partNo = partNo + 1
                                TotalFiles = partNo
                                fno = FreeFile()
                                FileOpen(fno, gsEvdezaUserFolder + "\" + "Outlookcontact" & "_" & partNo & ".vcf", OpenMode.Output)

                            Else
                                PrintLine(fno, str)
                                str = ""
                            End If
                        End If

                        olContact = Nothing

                    Catch ex As System.Exception
                        LogTheMessage("EvdezaContacts.contactUtil : Error while getting outlook event : " & str, 0)
                        LogTheMessage("EvdezaContacts.contactUtil : Error while getting event" & ex.Message, 0)
                        LogTheMessage("EvdezaContacts.contactUtil : Error Source : " & ex.Source, 0)
                        LogTheMessage("EvdezaContacts.contactUtil : Error stack trace : " & ex.StackTrace, 0)
                        olConFileGenerrationErr += vbCrLf + vbCrLf + ex.ToString
                    End Try
                Next olContact

            End If
        End If

        ' OIP holds the number of cards built in this run, both mapped and new.
        cntJson.Put("OIP", OutlookCountcontact)

        If OutlookCountcontact = 0 Then
            GetOlVCFCon = "False"
        Else
            GetOlVCFCon = "True"

        End If

        ' Collected errors are sent in one report, then the buffer is cleared so the next run
        ' starts empty.
        If (Not String.IsNullOrEmpty(olConFileGenerrationErr)) Then
            sendError(olConFileGenerrationErr, "Generating Outlook VCF")
            olConFileGenerrationErr = ""
        End If

        ' Closes whichever file is still open, either the main file or the last part file.
        FileClose(fno)

    End Function
    ''' <summary>
    ''' Reads one exported file whole as text. filename is appended directly to gsEvdezaUserFolder,
    ''' so it must begin with a backslash, as in \Outlookcontact_1.vcf for the first part file. On
    ''' error the Err fields are logged and Nothing is returned.
    ''' </summary>
    Public Function getOLVCF(ByVal exportStatus As String, Optional ByVal filename As String = "\Outlookcontact.vcf") As String
        On Error GoTo L0
        LogTheMessage("EvdezaContacts.contactUtil : ---------------------IN getOLVCF ----------------------------", 0)
        Return My.Computer.FileSystem.ReadAllText(gsEvdezaUserFolder & filename)
L0:

        LogTheMessage("EvdezaContacts.contactUtil : error description - getOLVCF : " & Err.Description, 0)
        LogTheMessage("EvdezaContacts.contactUtil : error source - getOLVCF : " & Err.Source, 0)
        LogTheMessage("EvdezaContacts.contactUtil : error number - getOLVCF : " & Err.Number, 0)

    End Function

    ''' <summary>
    ''' Formats a birthday as year-month-day without zero padding, so 7 March 1990 gives 1990-3-7. A
    ''' date in year 4501, or one whose text equals the literal, gives an empty string, so no BDAY
    ''' line is written.
    ''' </summary>
    Function getBdayDate(ByVal bday As Date) As String
        Dim s As String = ""

        If (StrComp(bday.ToString, "1/1/4501 12:00:00 AM", vbTextCompare) = 0) Or bday.Year = 4501 Then
            s = ""
        Else
            s = bday.Year & "-" & bday.Month & "-" & bday.Day
        End If

        Return s
    End Function

    ''' <summary>
    ''' Turns each CR LF pair into the two characters \n so the text fits on one vCard line; a lone
    ''' CR or LF is left as it is.
    ''' </summary>
    Function replaceslash(ByVal address As String) As String

        address = Replace(address, vbCrLf, "\n", , , vbTextCompare)
        address = Replace(address, vbCrLf, "\n", , , vbTextCompare)

        Return address

    End Function
    ''' <summary>
    ''' Applies the same CR LF conversion to the contact body, which becomes the NOTE value.
    ''' </summary>
    Public Function GetRedempdesc(ByVal olContact As Outlook.ContactItem) As String
        Dim str As String

        str = Replace(olContact.Body, vbCrLf, "\n", , , vbTextCompare)
        str = Replace(str, vbCrLf, "\n", , , vbTextCompare)

        Return str

    End Function
    ''' <summary>
    ''' Saves the contact's ContactPicture.jpg attachment under bGetRegUserPath in
    ''' OutlookContactImages, named after the EntryID, and returns that file as base64. "0" means
    ''' the contact has no picture. There is no handler here, so save errors reach the caller's Try.
    ''' </summary>
    Function getOLContactsPhoto(oolcont As Outlook.ContactItem) As String
        Dim imagepath As String
        If (oolcont.HasPicture) Then
            Dim img As Outlook.Attachment = oolcont.Attachments.Item("ContactPicture.jpg")
            imagepath = bGetRegUserPath + "\" + "OutlookContactImages\ContactOL_" + oolcont.EntryID + ".png"
            img.SaveAsFile(imagepath)
            Return getbase64(imagepath)
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Returns the whole file as base64, "0" when the file is missing, and Nothing after a logged
    ''' read error.
    ''' </summary>
    Function getbase64(path As String) As String
        Try
            If System.IO.File.Exists(path) Then
                Dim RetVal As String
                Using image As System.IO.FileStream = New System.IO.FileStream(path, System.IO.FileMode.Open)
                    RetVal = Convert.ToBase64String(New System.IO.BinaryReader(image).ReadBytes(image.Length))
                    image.Close()
                End Using
                Return RetVal
            Else
                Return "0"
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaContacts.contactUtil : Error while converting to base64 " + ex.Message, 0)
            LogTheMessage("EvdezaContacts.contactUtil : Error while converting to base64 " + ex.Source, 0)
            LogTheMessage("EvdezaContacts.contactUtil : Error while converting to base64 " + ex.StackTrace, 0)
        End Try
    End Function
End Module
