Imports Jayrock.Json
Imports System.ComponentModel
Imports System.Text.RegularExpressions
''' <summary>
''' Tray popup with three tabs (sync, settings, update), each a panel that is shown while the others
''' are hidden, with the active tab marked by a black label and underline and the rest greyed.
''' Module choices live in the registry as one comma-separated string read through
''' RegistryEntry.getModules. Index 0 switches calendar sync and index 1 contact sync. Index 2 gates
''' Util.Task_Sync_Function and index 5 gates Util.mailfetch. Three background workers run the
''' group-list load, the calendar-by-calendar sync chain and the contact sync.
''' </summary>
Public Class SyncForm

    Public calGroupList As New JsonArray
    Private updateUrl As String
    ''' <summary>
    ''' Grey for tab labels that are not the active tab. syncLabelStart colours a status label that
    ''' can be clicked or is running, and syncLabelCompleted colours a finished per-item result.
    ''' </summary>
    Public lblFontDisableColor As Color = Color.FromArgb(129, 129, 129)
    Public syncLabelCompleted As Color = Color.FromArgb(170, 170, 170)
    Public syncLabelStart As Color = Color.FromArgb(0, 188, 212)
    Public lblFont As Color = Color.Black
    ''' <summary>
    ''' Set by SyncForm_Load and read in BackgroundWorker2_RunWorkerCompleted to choose whether the
    ''' settings tab or the sync tab is shown once the group list has loaded.
    ''' </summary>
    Public is_first As Boolean = True
    Private latestVersion As String
    Private currVersion As String
    ''' <summary>
    ''' Filled by getCalListFromDb from Util.calendarObject.getGroupsInDB; its keys become the row
    ''' control names and the entries of Util.idArr.
    ''' </summary>
    Private selectList As New JsonObject
    ''' <summary>
    ''' Field initialisers run once when the form is built, so the registry string must hold at
    ''' least two fields here or construction fails with an index error. calSync and conSync start
    ''' from these values and are then kept current by the toggle handlers and by
    ''' BackgroundWorker2_RunWorkerCompleted.
    ''' </summary>
    Private getSelectedModules = Split(RegistryEntry.getModules(), ",")
    Private calSync As Boolean = If(getSelectedModules(0) = "1", True, False)
    Private conSync As Boolean = If(getSelectedModules(1) = "1", True, False)
    ''' <summary>
    ''' downloadUrl and exeFileName are only set by updateLabel_Click and only read by
    ''' updateExe_DoWork, so the update tab must have found an update before updateBtn can download
    ''' anything meaningful.
    ''' </summary>
    Private downloadUrl As String
    Private exeFileName As String
#Region "CodeTogetherwithdragformcode"
    ''' <summary>
    ''' Extra bits are ORed into the inherited class style, but the window style is assigned
    ''' outright, so every style bit the base form would have set is replaced by this constant.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams

        Get

            Dim param As CreateParams = MyBase.CreateParams

            param.ClassStyle = param.ClassStyle Or &H30000

            param.Style = &H16308

            Return param

        End Get

    End Property
#End Region

    ''' <summary>
    ''' Switches to the calendar list view: the form is forced to 398x498 and calListPanel is
    ''' stretched to fill it from the origin. The other panels and the update tab label are hidden,
    ''' and only vertical scrolling is left on the list panel.
    ''' </summary>
    Public Sub ShowCalList()
        Me.Width = 398
        Me.Height = 498
        calListPanel.Location = New Point(0, 0)
        calListPanel.Visible = True
        calListPanel.Width = 398
        calListPanel.Height = 498
        setPanel.Hide()
        updatePanel.Hide()
        updateLabel.Visible = False
        panel.Visible = True
        panel.AutoScroll = True
        panel.HorizontalScroll.Enabled = False
        panel.HorizontalScroll.Visible = False
        Label3.Text = "Calendars"
    End Sub
    ''' <summary>
    ''' Leaving through this label is refused while the manual calendar chain or the contact worker
    ''' is running. Otherwise EnableAutoSync arms the tray timer, or closes the form when no module
    ''' is enabled.
    ''' </summary>
    Private Sub Label1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label1.Click
        If Not SyncAllBckWorker.IsBusy And Not ContactsAutoSyncWorker.IsBusy Then
            EnableAutoSync()
            Me.Hide()
        Else
            MsgBox("Synchronization in process, please wait")
        End If

    End Sub
    ''' <summary>
    ''' No busy check here: if a sync is still running, EnableAutoSync falls back to the 20-second
    ''' AutoSync poll instead of arming the tray timer at once.
    ''' </summary>
    Private Sub Label6_Click(sender As Object, e As EventArgs) Handles Label6.Click
        EnableAutoSync()
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Settings tab. Toggle images and their Tag values are rebuilt from the registry, not from
    ''' calSync/conSync, so the view always reflects what is persisted.
    ''' </summary>
    Private Sub setLbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles setLbl.Click

        setPanel.Show()
        transSyncpanel.Hide()
        updatePanel.Hide()
        calListPanel.Hide()
        synLin.BackColor = Color.Transparent
        setLin.BackColor = Color.Black
        updateLine.BackColor = Color.Transparent
        updateLabel.ForeColor = lblFontDisableColor
        syncLbl.ForeColor = lblFontDisableColor
        setLbl.ForeColor = Color.Black
        ' This local shadows the field of the same name. Comparing a string element with the
        ' integer 1 makes Visual Basic convert the string to a number, so "1" matches and a
        ' non-numeric field would throw an InvalidCastException.
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        If getSelectedModules(0) = 1 Then
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            ' The toggle's Tag holds its on/off state as a Boolean; the click handlers read it to
            ' decide which way to flip.
            calMDSelect.Tag = True
            Label7.Visible = True
            NameList.Visible = True
            Label2.Enabled = True
        Else
            Label7.Visible = False
            Label2.Enabled = False
            NameList.Visible = False
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            calMDSelect.Tag = False
        End If
        If getSelectedModules(1) = 1 Then
            conMd.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            conMd.Tag = True
            Panel2.Visible = True
            Label4.Enabled = True
        Else
            conMd.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            conMd.Tag = False
            Panel2.Visible = False
            Label4.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Sync tab. At least one of the first two module fields must be "1", otherwise the user is
    ''' told to pick a module and nothing changes.
    ''' </summary>
    Private Sub syncLbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles syncLbl.Click
        Dim getSelectedModules As Object = Split(RegistryEntry.getModules(), ",")
        If getSelectedModules(0) <> "1" And getSelectedModules(1) <> "1" Then
            MsgBox("please select one module to sync")
            Exit Sub
        End If
        ' While BackgroundWorker2 is still building the group list the click is ignored, because
        ' the panels it would lay out are being rebuilt.
        If BackgroundWorker2.IsBusy Then

        Else
            setPanel.Hide()
            updatePanel.Hide()
            transSyncpanel.Location = New Point(0, 0)
            transSyncpanel.Show()
            synLin.BackColor = Color.Black
            setLin.BackColor = Color.Transparent
            updateLine.BackColor = Color.Transparent
            updateLabel.ForeColor = lblFontDisableColor
            syncLbl.ForeColor = Color.Black
            setLbl.ForeColor = lblFontDisableColor
            syncPanel.AutoScroll = True
            syncPanel.HorizontalScroll.Enabled = False
            syncPanel.HorizontalScroll.Visible = False
            If getSelectedModules(0) = "1" Then
                ' Rebuilds the calendar rows from the database on every visit, which also resets
                ' Util.idArr used by the sync chain.
                Dim getCalListDone = getCalListFromDb()
                calLt.Visible = True
                CalSyncPanel.Visible = True
                PictureBox5.Visible = True
            Else
                calLt.Controls.Clear()
                calLt.Visible = False
                CalSyncPanel.Visible = False
                PictureBox5.Visible = False
            End If
            If getSelectedModules(1) = "1" Then
                conLt.Visible = True
                ConSyncPanel.Visible = True
                PictureBox4.Visible = True
                ' With contacts only, the contacts panel takes the top slot at y=23. With both
                ' modules it sits 45 px below the calendar panel's height, for example a calendar
                ' panel 100 px high puts it at y=145 and its icon at y=135.
                If getSelectedModules(0) = "0" Then
                    ConSyncPanel.Location = New Point(18, 23)
                    PictureBox4.Location = New Point(9, 12)
                    PictureBox4.BringToFront()
                Else
                    ConSyncPanel.Location = New Point(18, CalSyncPanel.Height + 45)
                    PictureBox4.Location = New Point(9, CalSyncPanel.Height + 35)
                    PictureBox4.BringToFront()
                End If
            Else
                conLt.Visible = False
                ConSyncPanel.Visible = False
                PictureBox4.Visible = False
            End If
            If getSelectedModules(0) = "0" And getSelectedModules(1) = "0" Then
                SyncAllbtn.Enabled = False
            Else
                SyncAllbtn.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Repaints a one-pixel border on all four edges in a very light grey (243,243,243) each time
    ''' the panel paints.
    ''' </summary>
    Private Sub CalSyncPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles CalSyncPanel.Paint
        Dim lightSlateGray As Color = Color.FromArgb(243, 243, 243)
        ControlPaint.DrawBorder(e.Graphics, CalSyncPanel.ClientRectangle,
            lightSlateGray, 1, ButtonBorderStyle.Solid, lightSlateGray, 1, ButtonBorderStyle.Solid,
            lightSlateGray, 1, ButtonBorderStyle.Solid, lightSlateGray, 1, ButtonBorderStyle.Solid)
    End Sub

    Private Sub ConSyncPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles ConSyncPanel.Paint
        Dim lightSlateGray As Color = Color.FromArgb(243, 243, 243)
        ControlPaint.DrawBorder(e.Graphics, ConSyncPanel.ClientRectangle,
            lightSlateGray, 1, ButtonBorderStyle.Solid, lightSlateGray, 1, ButtonBorderStyle.Solid,
            lightSlateGray, 1, ButtonBorderStyle.Solid, lightSlateGray, 1, ButtonBorderStyle.Solid)
    End Sub

    ''' <summary>
    ''' The window is anchored to the bottom-right of the primary screen's working area: x is the
    ''' width minus the 398 px form width, and y leaves 30 px below the 498 px form. A 1920x1040
    ''' working area gives (1522, 512).
    ''' </summary>
    Private Sub SyncForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(398, 498)
        Me.DesktopLocation = New Point(Screen.PrimaryScreen.WorkingArea.Width - 398, Screen.PrimaryScreen.WorkingArea.Height - 528)
        Try
            Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
            ' With neither module selected the user is forced onto the settings tab, and the
            ' module toggles and labels stay disabled until BackgroundWorker2 finishes loading the
            ' group list; its completion handler enables them again.
            If getSelectedModules(0) = "0" And getSelectedModules(1) = "0" Then
                is_first = True
                setPanel.Visible = True
                setPanel.Location = New Point(2, 31)
                setPanel.Show()
                NameList.Visible = False
                calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
                calMDSelect.Tag = False
                conMd.Tag = False
                conMd.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
                Label2.Enabled = False
                PictureBox1.Enabled = False
                calMDSelect.Enabled = False
                Label4.Enabled = False
                Panel2.Visible = False
                PictureBox2.Enabled = False
                conMd.Enabled = False
                transSyncpanel.Hide()
                calListPanel.Hide()
                syncLbl.ForeColor = lblFontDisableColor
                updateLabel.ForeColor = lblFontDisableColor
                setLbl.ForeColor = Color.Black
                setLin.BackColor = Color.DarkGray
                synLin.BackColor = Color.Transparent
                updateLine.BackColor = Color.Transparent
                ProcessImg.Location = New Point(148, 92)
                ProcessImg.BringToFront()
                Signoutbtn.Enabled = False
                syncLbl.Enabled = False
                ' Timer2 fires once (its tick handler turns it off) about two seconds after load
                ' and starts BackgroundWorker2, so the window can draw before the list is built.
                Timer2.Enabled = True
                Timer2.Interval = 2000
            Else
                SyncAllbtn.Enabled = False
                If getSelectedModules(0) = "1" Then
                    CalSyncPanel.Visible = True
                    PictureBox5.Visible = True
                Else
                    CalSyncPanel.Visible = False
                    PictureBox5.Visible = False
                End If
                If getSelectedModules(1) = "1" Then
                    ConSyncPanel.Visible = True
                    PictureBox4.Visible = True
                    ConSyncPanel.Enabled = False
                    If getSelectedModules(0) = "0" Then
                        ConSyncPanel.Location = New Point(18, 23)
                        PictureBox4.Location = New Point(9, 12)
                    Else
                        ConSyncPanel.Location = New Point(18, 99)
                        PictureBox4.Location = New Point(9, 86)
                    End If
                    PictureBox4.BringToFront()
                Else
                    ConSyncPanel.Visible = False
                    PictureBox4.Visible = False
                End If
                ' If the tray's own auto-sync workers are busy, the form is hidden at once and
                ' Timer2 is never armed, so the group list is not loaded on this opening.
                If trayIcon.CalendarAutoSyncWorker.IsBusy Or trayIcon.ContactsAutoSyncWorker.IsBusy Then
                    MsgBox("Auto-Sync is going on please wait")
                    Me.Hide()
                Else
                    ' On a first sync the settings tab is shown with toggles taken from the
                    ' registry. Otherwise the sync tab is shown straight away; both branches still
                    ' start Timer2 to load the group list.
                    If Util.isFirstSync() Then
                        is_first = True
                        setPanel.Visible = True
                        setPanel.Location = New Point(2, 31)
                        setPanel.Show()
                        If getSelectedModules(0) = "1" Then
                            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
                            calMDSelect.Tag = True
                            NameList.Visible = True
                            Label2.Enabled = True
                        Else
                            Label2.Enabled = False
                            calMDSelect.Tag = False
                            NameList.Visible = False
                            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
                        End If
                        If getSelectedModules(1) = "1" Then
                            conMd.Tag = True
                            Panel2.Visible = True
                            Label4.Enabled = True
                            conMd.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
                        Else
                            Label4.Enabled = False
                            Panel2.Visible = False
                            conMd.Tag = False
                            conMd.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
                        End If
                        transSyncpanel.Hide()
                        calListPanel.Hide()
                        syncLbl.ForeColor = lblFontDisableColor
                        setLbl.ForeColor = Color.Black
                        updateLabel.ForeColor = lblFontDisableColor
                        setLin.BackColor = Color.DarkGray
                        synLin.BackColor = Color.Transparent
                        updateLine.BackColor = Color.Transparent
                        ProcessImg.Location = New Point(148, 92)
                        ProcessImg.BringToFront()
                        Signoutbtn.Enabled = False
                        syncLbl.Enabled = False
                        Timer2.Enabled = True
                        Timer2.Interval = 2000
                    Else
                        is_first = False
                        setPanel.Hide()
                        calListPanel.Hide()
                        transSyncpanel.Location = New Point(0, 0)
                        transSyncpanel.Show()
                        syncLbl.ForeColor = Color.Black
                        setLbl.ForeColor = lblFontDisableColor
                        updateLabel.ForeColor = lblFontDisableColor
                        calLt.Show()
                        conLt.Show()
                        setLin.BackColor = Color.Transparent
                        synLin.BackColor = Color.DarkGray
                        updateLine.BackColor = Color.Transparent
                        ProcessImg.Location = New Point(148, 92)
                        ProcessImg.BringToFront()
                        Signoutbtn.Enabled = False
                        Timer2.Enabled = True
                        Timer2.Interval = 2000
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception during load is written to the log three times (stack trace, source,
            ' message) and the form stays in whatever partly configured state it reached.
            Util.InitialLog("Pelvivo.sync : Syncform load exp " + ex.StackTrace, 0)
            Util.InitialLog("Pelvivo.sync : Syncform load exp " + ex.Source, 0)
            Util.InitialLog("Pelvivo.sync : Syncform load exp " + ex.Message, 0)
        End Try

    End Sub
    ''' <summary>
    ''' A group label's Name is the group id and its check picture in GrpList is named id &amp;
    ''' "_img". If that picture is missing the lookup yields Nothing and reading its Tag throws. The
    ''' new state is stored through updateGrpDB under id &amp; "_GRP" as "0" or "1".
    ''' </summary>
    Public Sub grp_lbl_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim lbl_obj = CType(sender, Label)
        Dim pic_obj = CType(GrpList.Controls.Item(lbl_obj.Name & "_img"), PictureBox)
        If pic_obj.Tag = True Then
            pic_obj.Image = Image.FromFile(Util.img_loc & "uncheck.png")
            pic_obj.Tag = False
            Util.calendarObject.updateGrpDB(lbl_obj.Name & "_GRP", "0")
        Else
            pic_obj.Image = Image.FromFile(Util.img_loc & "check.png")
            pic_obj.Tag = True
            Util.calendarObject.updateGrpDB(lbl_obj.Name & "_GRP", "1")
        End If
    End Sub

    ''' <summary>
    ''' The id is recovered by splitting the picture name at "_" and taking the first part, so
    ''' "abc_img" gives "abc". getAllGroupCalendar already cut each key at its first underscore, so
    ''' the id itself never contains one.
    ''' </summary>
    Public Sub grp_pic_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim cur_pic_obj = CType(sender, PictureBox)
        Dim pic_obj_array = Regex.Split(cur_pic_obj.Name, "_")
        If cur_pic_obj.Tag = True Then
            cur_pic_obj.Image = Image.FromFile(Util.img_loc & "uncheck.png")
            Util.calendarObject.updateGrpDB(pic_obj_array(0) & "_GRP", "0")
            cur_pic_obj.Tag = False
        Else
            cur_pic_obj.Image = Image.FromFile(Util.img_loc & "check.png")
            cur_pic_obj.Tag = True
            Util.calendarObject.updateGrpDB(pic_obj_array(0) & "_GRP", "1")
        End If
    End Sub
    ''' <summary>
    ''' Same toggle as grp_lbl_click but for the app calendar list in AppList, stored under id &amp;
    ''' "_APP".
    ''' </summary>
    Public Sub app_lbl_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim lbl_obj = CType(sender, Label)
        Dim pic_obj = CType(AppList.Controls.Item(lbl_obj.Name & "_img"), PictureBox)
        If pic_obj.Tag = True Then
            pic_obj.Image = Image.FromFile(Util.img_loc & "uncheck.png")
            pic_obj.Tag = False
            Util.calendarObject.updateGrpDB(lbl_obj.Name & "_APP", "0")
        Else
            pic_obj.Image = Image.FromFile(Util.img_loc & "check.png")
            pic_obj.Tag = True
            Util.calendarObject.updateGrpDB(lbl_obj.Name & "_APP", "1")
        End If
    End Sub

    ''' <summary>
    ''' Picture-side counterpart of app_lbl_click; the id is taken from the text before the first
    ''' underscore of the picture name.
    ''' </summary>
    Public Sub app_pic_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim cur_pic_obj = CType(sender, PictureBox)
        Dim pic_obj_array = Regex.Split(cur_pic_obj.Name, "_")
        If cur_pic_obj.Tag = True Then
            cur_pic_obj.Image = Image.FromFile(Util.img_loc & "uncheck.png")
            cur_pic_obj.Tag = False
            Util.calendarObject.updateGrpDB(pic_obj_array(0) & "_APP", "0")
        Else
            cur_pic_obj.Image = Image.FromFile(Util.img_loc & "check.png")
            cur_pic_obj.Tag = True
            Util.calendarObject.updateGrpDB(pic_obj_array(0) & "_APP", "1")
        End If
    End Sub

    ''' <summary>
    ''' The hover image is only swapped in while the button is enabled, so the disabled image set
    ''' during a sync is not overwritten by mouse movement.
    ''' </summary>
    Private Sub SyncAllbtn_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles SyncAllbtn.MouseHover
        If SyncAllbtn.Enabled = True Then
            Dim syncAllbtnHover = Image.FromFile(Util.img_loc & "btn-sync-hover.png")
            SyncAllbtn.Image = syncAllbtnHover
        End If
    End Sub
    Private Sub SyncAllbtn_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles SyncAllbtn.MouseLeave
        If SyncAllbtn.Enabled = True Then
            Dim syncAllbtnImage = Image.FromFile(Util.img_loc & "btn-sync.png")
            SyncAllbtn.Image = syncAllbtnImage
        End If
    End Sub

    ''' <summary>
    ''' Giving the scrolling panel focus when the mouse enters it lets the mouse wheel scroll it
    ''' without a click first.
    ''' </summary>
    Private Sub panel_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles panel.MouseEnter
        panel.Select()
    End Sub

    ''' <summary>
    ''' Builds the sync-tab calendar rows inside calLt: a header row named "mycal" whose "Sync"
    ''' label runs defcalSync_lbl_click, then one row per stored group. It resets Util.idArr to the
    ''' group keys in enumeration order; the sync chain indexes into that array and finds each row
    ''' by key &amp; "_panel" and key &amp; "_sts". Returns True unless an exception was logged.
    ''' </summary>
    Function getCalListFromDb() As Boolean

        Dim extractpath = Application.StartupPath & "\data\" & Util.EvdezaUserId
        Dim getCalListDone As Boolean
        Dim pan_x = 33
        Dim pan_y = 23
        ' A "STATUS" key in the result is treated as "no groups", and then only the header row is
        ' drawn.
        selectList = Util.calendarObject.getGroupsInDB()
        Try
            calLt.Controls.Clear()
            calLt.Size = New Size(340, 24)
            Dim lblname As New Label()
            Dim lblvalue As New Label()
            Dim cln_movePanel As New Panel
            cln_movePanel.Size = New Size(300, 20)
            cln_movePanel.Location = New Point(33, 3)
            cln_movePanel.Name = "mycal"
            ' Later lookups use "defcal"; the string indexer of a control collection matches names
            ' without regard to case, so they still find this label.
            lblvalue.Name = "defCal"
            lblvalue.Font = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point, 0)
            lblvalue.ForeColor = Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(188, Byte), Integer), CType(CType(212, Byte), Integer))
            lblvalue.Text = "Sync"
            lblvalue.Location = New Point(160, 2)
            lblname.Text = "My Calendars "
            lblname.Font = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point, 0)
            lblname.Location = New Point(2, 2)
            AddHandler lblvalue.Click, AddressOf defcalSync_lbl_click
            cln_movePanel.Controls.Add(lblvalue)
            cln_movePanel.Controls.Add(lblname)
            calLt.Controls.Add(cln_movePanel)
            If Not selectList.Contains("STATUS") And selectList.Count > 0 Then
                Dim selectListEnum = selectList.Keys.GetEnumerator()
                Dim calSyncptr = 0
                ' A fresh array is assigned before the loop, so rows from an earlier build never
                ' leave stale indexes behind for the sync chain.
                Util.idArr = New JsonArray
                CalSyncPanel.Location = New Point(18, 23)
                PictureBox5.Visible = True
                PictureBox5.Location = New Point(9, 11)
                While selectListEnum.MoveNext()
                    calSyncptr += 1
                    Dim var As Object = selectListEnum.Current
                    Dim value As Object = selectList(var.ToString())
                    Dim varPart = Regex.Split(var.ToString(), "_")
                    Dim itempanel = New Panel
                    Dim itemimg = New Label()
                    Dim itemstatus = New Label()
                    Dim varpart_name As Object
                    Dim varpartvalue As Object
                    varpart_name = var.ToString
                    varpartvalue = value.ToString
                    ' Rows start at y=23 and step 22 px, so three groups sit at 23, 45 and 67,
                    ' while calLt grows 25 px per row from 24 (three rows give 99).
                    If (calSyncptr = 1) Then
                        pan_y = pan_y
                    Else
                        pan_y = pan_y + 22
                    End If
                    itempanel.Location = New Point(pan_x, pan_y)
                    itempanel.Size = New Size(300, 20)
                    itemimg.Location = New Point(2, 2)
                    itemstatus.Location = New Point(160, 2)
                    itempanel.Name = varpart_name & "_panel"
                    itemstatus.Name = varpart_name & "_sts"
                    itemstatus.AutoSize = True
                    itemstatus.Font = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point, 0)
                    itemimg.Font = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point, 0)
                    itemstatus.ForeColor = syncLabelStart
                    ' Names longer than 30 characters are cut to 25 plus "...", so a 31-character
                    ' name shows as 28 characters. Names of 26 to 30 characters are shown whole.
                    If varpartvalue.Length > 30 Then
                        itemimg.Text = varpartvalue.Substring(0, 25) & "..."
                    Else
                        itemimg.Text = varpartvalue
                    End If
                    itemstatus.Text = "Sync"
                    itempanel.Controls.Add(itemimg)
                    itempanel.Controls.Add(itemstatus)
                    AddHandler itemstatus.Click, AddressOf sts_lbl_click
                    itemstatus.Cursor = Cursors.Hand
                    calLt.Height += 25
                    calLt.Controls.Add(itempanel)
                    calLt.Refresh()
                    ' The full key is stored, not the split part, because the row controls were
                    ' named from the full key.
                    Util.idArr.Put(var.ToString)
                End While
                ' Label14 is the contacts status label; rebuilding the calendar list also resets
                ' it to its clickable "Sync" state.
                Label14.ForeColor = syncLabelStart
                Label14.Text = "Sync"
            End If
            calLt.Visible = True
            ' The calendar panel is sized 30 px taller than its list and the contacts block is
            ' pushed below it. With three rows, calLt is 99, CalSyncPanel 129, ConSyncPanel top
            ' 174 and its icon top 159.
            CalSyncPanel.Height = calLt.Height + 30
            ConSyncPanel.Top = CalSyncPanel.Height + 45
            PictureBox4.Top = CalSyncPanel.Height + 30
            getCalListDone = True
        Catch ex As Exception
            Util.InitialLog("Pelvivo.sync : Error in getCalListFromDb " & ex.StackTrace, 0)
            Util.InitialLog("Pelvivo.sync : Error in getCalListFromDb " & ex.Source, 0)
            Util.InitialLog("Pelvivo.sync : Error in getCalListFromDb " & ex.ToString, 0)
        End Try
        Return getCalListDone
    End Function
    ''' <summary>
    ''' Syncs one group calendar when its row label is clicked. It runs on the UI thread, so the
    ''' window does not respond until GroupEventSync returns, and it does nothing while the sync-all
    ''' chain is running.
    ''' </summary>
    Public Sub sts_lbl_click(ByVal sender As Object, ByVal e As EventArgs)
        If Not SyncAllBckWorker.IsBusy Then
            Dim lbl_obj = CType(sender, Label)
            lbl_obj.ForeColor = syncLabelStart
            lbl_obj.Text = "Synching ... "
            ' Splitting the label name on "_sts" yields the group key in element 0.
            Dim eleName = Regex.Split(lbl_obj.Name, "_sts")
            Dim getstatusobj = Util.calendarObject.GroupCalendarAvailability(eleName(0))
            lbl_obj.ForeColor = syncLabelCompleted
            ' GroupCalendarAvailability returns flags: when GrpEventSync is True the group is
            ' synced. Otherwise the two presence flags decide which "missing" message is shown.
            If CType(getstatusobj("GrpEventSync"), Boolean) = True Then
                Dim syncevent_obj As New JsonObject
                syncevent_obj = Util.calendarObject.GroupEventSync(eleName(0).ToString)
                If CType(syncevent_obj("RESULT"), String).Equals("SUCCESS") Then
                    lbl_obj.Text = "Completed"
                Else
                    lbl_obj.Text = "Completed "
                End If
            Else
                If CType(getstatusobj("GrpInOutlook"), Boolean) = False And CType(getstatusobj("GrpInEvdeza"), Boolean) = False Then
                    lbl_obj.Text = "Deleted from Outlook and Evdeza"
                Else
                    ' Only the "Deleted from Outlook" case disables the label, so that row can no
                    ' longer be clicked.
                    If CType(getstatusobj("GrpInOutlook"), Boolean) = False Then
                        lbl_obj.Text = "Deleted from Outlook"
                        lbl_obj.Enabled = False
                    ElseIf CType(getstatusobj("GrpInEvdeza"), Boolean) = False Then
                        lbl_obj.Text = "Not available in Evdeza"
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Syncs the default calendars through Util.calendarObject.mainfun on the UI thread and shows
    ''' "Completed" or "Failure " on the header row depending on its RESULT field.
    ''' </summary>
    Public Sub defcalSync_lbl_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim defCalObj As Label = DirectCast(CType(calLt.Controls("mycal"), Panel).Controls("defcal"), Label)
        defCalObj.ForeColor = syncLabelStart
        defCalObj.Text = "Synching ... "
        Dim outlook_status As New JsonObject
        outlook_status = Util.calendarObject.mainfun()
        defCalObj.ForeColor = syncLabelCompleted
        If CType(outlook_status("RESULT"), String).Equals("SUCCESS") Then
            defCalObj.Text = "Completed"
        Else

            defCalObj.Text = "Failure "
        End If
    End Sub
    ''' <summary>
    ''' Builds the settings-tab checklists from Util.ShowCalendarList. The "APP" and "GRP"
    ''' dictionaries map keys to display names, and each entry gets a check picture plus a name
    ''' label with click handlers. Checked state comes from ischeckedInGroupMapping: "0" and "NEW"
    ''' mean unchecked, "1" means checked, and any other value leaves the image and Tag unset.
    ''' Returns True unless an exception was logged.
    ''' </summary>
    Public Function getAllGroupCalendar() As Boolean
        Dim getGrpDone As Boolean
        Dim calListObj = New JsonObject
        calListObj = Util.ShowCalendarList()
        Dim grpCalDict As IDictionary
        Dim appCalDict As IDictionary
        Dim picName, lblName, lblValue, picValue As String
        ' App rows are placed 27 px apart from y=3, while AppList grows 19 px per row from 14.
        ' Three rows end at y=57 in a list 71 px high.
        Dim yValue = 3
        Try
            If calListObj.Contains("APP") Then
                appCalDict = calListObj("APP")
                If appCalDict.Count > 0 Then
                    AppNoData.Hide()
                    AppList.Controls.Clear()
                    AppList.Size = New Size(340, 14)
                    Dim appListEnum = appCalDict.Keys.GetEnumerator()
                    While appListEnum.MoveNext()
                        AppList.Height += 19
                        Dim var As Object = appListEnum.Current
                        Dim value As Object = appCalDict(var.ToString())
                        ' Control names use the key up to its first underscore; the dictionary
                        ' value is the name shown to the user.
                        picName = Regex.Split(var.ToString(), "_")(0)
                        picValue = value.ToString
                        lblName = picName
                        Dim itemcheck = New PictureBox
                        Dim itemname = New Label()
                        itemcheck.Location = New Point(5, yValue)
                        itemname.Location = New Point(24, yValue - 1)
                        itemcheck.Size = New Size(18, 19)
                        itemname.Size = New Size(290, 19)
                        itemcheck.Padding = New Padding(0, 0, 0, 10)
                        itemcheck.Name = picName & "_img"
                        itemname.Name = picName
                        itemname.Font = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point, 0)
                        ' Names longer than 50 characters are cut to 30 plus "...", so names of 31
                        ' to 50 characters still show whole.
                        If picValue.Length > 50 Then
                            itemname.Text = picValue.Substring(0, 30) + "..."
                        Else
                            itemname.Text = picValue
                        End If
                        Dim appSelectStatus = Util.calendarObject.ischeckedInGroupMapping(picName, picValue, True)
                        If (String.Compare(appSelectStatus, "0") = 0) Or (String.Compare(appSelectStatus, "NEW") = 0) Then
                            itemcheck.Tag = False
                            itemcheck.Image = Image.FromFile(Util.img_loc & "uncheck.png")
                        ElseIf (String.Compare(appSelectStatus, "1") = 0) Then
                            itemcheck.Tag = True
                            itemcheck.Image = Image.FromFile(Util.img_loc & "check.png")
                        End If
                        AddHandler itemcheck.Click, AddressOf app_pic_click
                        AddHandler itemname.Click, AddressOf app_lbl_click
                        itemname.BringToFront()
                        itemcheck.SendToBack()
                        AppList.Controls.Add(itemcheck)
                        AppList.Controls.Add(itemname)
                        yValue += 27
                    End While
                    AppCalListPanel.Height = AppList.Height + 10
                Else
                    AppList.Controls.Clear()
                    AppList.Size = New Size(340, 30)
                    AppList.Hide()
                    AppNoData.Location = New Point(30, 20)
                    AppNoData.BringToFront()
                    ' With an empty app list the "no data" label is moved into the app panel at
                    ' (30,20) and shown in place of the list.
                    AppCalListPanel.Controls.Add(AppNoData)
                    AppNoData.Show()
                End If
            Else
                AppCalListPanel.Visible = False
            End If
            If calListObj.Contains("GRP") Then
                grpCalDict = calListObj("GRP")
                If grpCalDict.Count > 0 Then
                    GrpNoData.Hide()
                    GrpList.Controls.Clear()
                    GrpList.Size = New Size(340, 14)
                    Dim grpListEnum = grpCalDict.Keys.GetEnumerator()
                    ' Group rows step 22 px from y=3, and the list height is finally set to count
                    ' times 22, replacing the earlier 14 and 20; four groups give 88 px.
                    Dim grp_yValue As Object = 3
                    GrpList.Height = 20
                    ' The group panel sits at the top when there is no app section, and otherwise
                    ' 22 px below the app panel's height.
                    If Not calListObj.Contains("APP") Then
                        GroupCalListPanel.Location = New Point(15, 11)
                    Else
                        GroupCalListPanel.Location = New Point(15, AppCalListPanel.Height + 22)
                    End If
                    GrpList.Height = grpCalDict.Count * 22
                    While grpListEnum.MoveNext()
                        Dim var As Object = grpListEnum.Current
                        Dim value As Object = grpCalDict(var.ToString())
                        picName = Regex.Split(var.ToString(), "_")(0)
                        picValue = value.ToString
                        lblName = picName
                        Dim itemsel = New PictureBox
                        Dim itemname = New Label()
                        itemsel.Name = picName & "_img"
                        itemname.Name = picName
                        itemsel.Location = New Point(5, grp_yValue)
                        itemname.Location = New Point(24, grp_yValue - 1)
                        itemsel.Padding = New Padding(0, 0, 0, 10)
                        itemsel.Size = New Size(18, 19)
                        itemname.Size = New Size(290, 19)
                        itemname.Font = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point, 0)
                        If picValue.Length > 50 Then
                            itemname.Text = picValue.Substring(0, 30) + "..."
                        Else
                            itemname.Text = picValue
                        End If
                        Dim grpSelectStatus = Util.calendarObject.ischeckedInGroupMapping(picName, picValue, False)
                        If (String.Compare(grpSelectStatus, "0") = 0) Or (String.Compare(grpSelectStatus, "NEW") = 0) Then
                            itemsel.Tag = False
                            itemsel.Image = Image.FromFile(Util.img_loc & "uncheck.png")
                        ElseIf (String.Compare(grpSelectStatus, "1") = 0) Then
                            itemsel.Tag = True
                            itemsel.Image = Image.FromFile(Util.img_loc & "check.png")
                        End If
                        AddHandler itemsel.Click, AddressOf grp_pic_click
                        AddHandler itemname.Click, AddressOf grp_lbl_click
                        GrpList.Controls.Add(itemsel)
                        GrpList.Controls.Add(itemname)
                        grp_yValue += 22
                    End While
                    GroupCalListPanel.Height = GrpList.Height + 20
                Else
                    GrpList.Controls.Clear()
                    GrpList.Size = New Size(340, 30)
                    GrpList.Hide()
                    GroupCalListPanel.Location = New Point(20, AppCalListPanel.Height + 11)

                    ' An empty group section keeps the panel and adds 20 px to its current height
                    ' to make room for the "no data" label.
                    GroupCalListPanel.Height = GroupCalListPanel.Height + 20
                    GrpNoData.Location = New Point(30, 20)
                    GrpNoData.BringToFront()
                    GrpNoData.Show()
                    GroupCalListPanel.Controls.Add(GrpNoData)
                End If
            Else
                GroupCalListPanel.Visible = False
            End If
            getGrpDone = True
        Catch ex As Exception
            Util.InitialLog("Pelvivo.sync : Exception in getAllGroupCalendar " & ex.ToString, 0)
            Util.InitialLog("Pelvivo.sync : Exception in getAllGroupCalendar " & ex.StackTrace, 0)
            Util.InitialLog("Pelvivo.sync : Exception in getAllGroupCalendar " & ex.Source, 0)
        End Try
        Return getGrpDone
    End Function
    ''' <summary>
    ''' One-shot: the timer switches itself off, and the worker is only started if it is not already
    ''' running.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        If Not (Me.BackgroundWorker2.IsBusy) Then
            Me.BackgroundWorker2.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' The worker thread does no list work itself; Invoke runs getAllGroupCalendar on the UI thread
    ''' because it creates and moves controls. The thread just waits, so completion fires only after
    ''' the lists are built, and the returned flag is discarded.
    ''' </summary>
    Private Sub BackgroundWorker2_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker2.DoWork
        Dim bw2 As BackgroundWorker = CType(sender, BackgroundWorker)
        Dim getgrp_ret_msg As Object = Me.Invoke(New Func(Of Boolean)(AddressOf getAllGroupCalendar))
    End Sub
    ''' <summary>
    ''' Undoes the disabling done in SyncForm_Load, refreshes calSync/conSync and panel visibility
    ''' from the registry, then shows the settings tab on a first run or the sync tab otherwise.
    ''' </summary>
    Private Sub BackgroundWorker2_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker2.RunWorkerCompleted
        ProcessImg.Hide()
        Signoutbtn.Enabled = True
        syncLbl.Enabled = True
        conMd.Enabled = True
        calMDSelect.Enabled = True
        Dim getModules = Split(RegistryEntry.getModules(), ",")
        If getModules(0) = "0" Then
            calSync = False
            CalSyncPanel.Visible = False
            PictureBox5.Visible = False
        Else
            calSync = True
            CalSyncPanel.Visible = True
            PictureBox5.Visible = True
        End If
        If getModules(1) = "0" Then
            conSync = False
            ConSyncPanel.Visible = False
            PictureBox4.Visible = False
        Else
            conSync = True
            ConSyncPanel.Visible = True
            PictureBox4.Visible = True
        End If
        If is_first Then
            setPanel.Show()
            Label2.Enabled = True
            PictureBox1.Enabled = True
            Label4.Enabled = True
            PictureBox2.Enabled = True
            transSyncpanel.Hide()
            calListPanel.Hide()
            synLin.BackColor = Color.Transparent
            setLin.BackColor = Color.Black
            updateLine.BackColor = Color.Transparent
            syncLbl.ForeColor = lblFontDisableColor
            updateLabel.ForeColor = lblFontDisableColor
            setLbl.ForeColor = Color.Black
        Else
            setPanel.Hide()
            syncPanel.Show()
            synLin.BackColor = Color.Black
            setLin.BackColor = Color.Transparent
            updateLine.BackColor = Color.Transparent
            syncLbl.ForeColor = Color.Black
            setLbl.ForeColor = lblFontDisableColor
            updateLabel.ForeColor = lblFontDisableColor
            ' Adding calLt to CalSyncPanel moves it there from whatever container held it before.
            CalSyncPanel.Controls.Add(calLt)
            If getModules(0) = "0" Then
                calLt.Visible = False
            Else
                getCalListFromDb()
                calLt.Location = New Point(2, 19)
                calLt.Visible = True
                calLt.Refresh()
            End If
        End If
        ConSyncPanel.Enabled = True
        SyncAllbtn.Enabled = True
    End Sub
    ''' <summary>
    ''' Toggles the calendar module from its label and persists it by rebuilding the registry string
    ''' from the first eight split fields. The string must hold at least eight fields, and any field
    ''' past the eighth is dropped when it is written back.
    ''' </summary>
    Private Sub Label2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label2.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If calMDSelect.Tag = True Then
            calSync = False
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            calMDSelect.Tag = False
            Label8.Enabled = False
            Label10.Enabled = False
            setval = "0"
            NameList.Visible = False
        Else
            calSync = True
            NameList.Visible = True
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            calMDSelect.Tag = True
            Label8.Enabled = True
            Label10.Enabled = True
            setval = "1"
        End If
        getSelectedModules(0) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub
    ''' <summary>
    ''' Same toggle and persistence as Label2_Click, reached from the calendar module picture.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBox1.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If calMDSelect.Tag = True Then
            calSync = False
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            calMDSelect.Tag = False
            Label8.Enabled = False
            Label10.Enabled = False
            setval = "0"
            NameList.Visible = False
        Else
            calSync = True
            NameList.Visible = True
            calMDSelect.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            calMDSelect.Tag = True
            Label8.Enabled = True
            Label10.Enabled = True
            setval = "1"
        End If
        getSelectedModules(0) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub
    ''' <summary>
    ''' Logs the session out through SendReq and then closes this form.
    ''' </summary>
    Private Sub Signoutbtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Signoutbtn.Click
        SendReq.getLogout()
        Me.Close()
    End Sub
    Private Sub PictureBox10_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBox10.Click
        SendReq.getLogout()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Starts one step of the calendar sync chain, where i is an index into Util.idArr. Index 0
    ''' also greys the sync and sign-out images and locks the settings tab. Each finished step calls
    ''' this again with i+1, so with three calendars the worker runs for 0, 1, 2, and then 3 ends
    ''' the chain.
    ''' </summary>
    Public Sub callSyncAllWorker(ByVal i As Integer)
        If i = 0 Then
            SyncAllbtn.Image = Image.FromFile(Util.img_loc & "btn-sync-disable.png")
            Signoutbtn.Image = Image.FromFile(Util.img_loc & "btn-signout-disable.png")
            setLbl.Enabled = False
            setLin.Enabled = False
        End If

        ' A call made while the worker is busy is dropped. The chain's own call comes from
        ' RunWorkerCompleted, when the worker is no longer busy.
        If Not Me.SyncAllBckWorker.IsBusy Then
            Me.SyncAllBckWorker.RunWorkerAsync(i)
        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread and syncs a single group calendar. It returns [index, key, message] in
    ''' e.Result for the completion handler to place in that calendar's row.
    ''' </summary>
    Private Sub SyncAllBckWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles SyncAllBckWorker.DoWork
        Dim bw As BackgroundWorker = CType(sender, BackgroundWorker)
        Dim idArrIndex As Object = e.Argument
        Dim syncRetMsg As String = ""
        ' Reaching the end of the array sets e.Cancel, which makes the completion handler see
        ' Cancelled and restore the buttons instead of continuing.
        If idArrIndex = Util.idArr.Length Then
            e.Cancel = True
            SyncAllBckWorker.CancelAsync()
        Else
            Dim eleName As String = CType(Util.idArr.GetValue(idArrIndex), String)
            If bw.CancellationPending = True Then
                e.Cancel = True
            Else
                Dim accName = Regex.Split(eleName, "_")
                Dim getstatusobj = Util.calendarObject.GroupCalendarAvailability(eleName)
                If CType(getstatusobj("GrpEventSync"), Boolean) = True Then
                    Dim syncevent_obj As New JsonObject
                    syncevent_obj = Util.calendarObject.GroupEventSync(eleName.ToString)
                    If CType(syncevent_obj("RESULT"), String).Equals("SUCCESS") Then
                        syncRetMsg = "Completed"
                    Else
                        syncRetMsg = "Failed"
                    End If
                Else
                    If CType(getstatusobj("GrpInOutlook"), Boolean) = False And CType(getstatusobj("GrpInEvdeza"), Boolean) = False Then
                        syncRetMsg = "Deleted from Outlook and Evdeza"
                    Else
                        If CType(getstatusobj("GrpInOutlook"), Boolean) = False Then
                            syncRetMsg = "Deleted from Outlook"
                        ElseIf CType(getstatusobj("GrpInEvdeza"), Boolean) = False Then
                            syncRetMsg = "Not available in Evdeza"
                        End If

                    End If
                End If

                ' Element 0 carries the index forward so the completion handler can ask for the
                ' next one; element 1 is the key used to find the row controls.
                Dim arr As New JsonArray
                arr.Put(idArrIndex)
                arr.Put(eleName.ToString)
                arr.Put(syncRetMsg)
                e.Result = arr
                bw.ReportProgress(100)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Cancelled marks the end of the chain. The buttons are restored only if the contact worker is
    ''' idle; otherwise its own completion restores them.
    ''' </summary>
    Private Sub SyncAllBckWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles SyncAllBckWorker.RunWorkerCompleted
        If e.Cancelled = True Then
            SyncAllBckWorker.CancelAsync()
            If Not ContactsAutoSyncWorker.IsBusy Then
                SyncAllbtn.Image = Image.FromFile(Util.img_loc & "btn-sync.png")
                Signoutbtn.Image = Image.FromFile(Util.img_loc & "btn-signout.png")
                setLbl.Enabled = True
                setLin.Enabled = True
                syncPanel.Enabled = True
            End If
        Else
            ' When DoWork threw, e.Error is set, no row is updated and no further step is
            ' requested, so the chain stops there.
            If e.Error Is Nothing Then
                Dim resultobj As JsonArray = CType(e.Result, JsonArray)
                ' The row is found by the names getCalListFromDb gave it: the panel key & "_panel"
                ' and inside it the label key & "_sts".
                Dim lblObj = DirectCast(CType((calLt.Controls.Item(resultobj(1) & "_panel")), Panel).Controls.Item(resultobj(1) & "_sts"), Label)
                lblObj.ForeColor = syncLabelCompleted
                lblObj.Text = CType(resultobj(2), String).ToString
                callSyncAllWorker(resultobj(0) + 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same default-calendar sync as defcalSync_lbl_click, but on success it also restores the
    ''' sync/sign-out images and the settings tab. When mainfun reports MSG "OUTLOOK_CLOSED" it
    ''' shows an error and closes the tray icon. The returned string is "Completed" in every case.
    ''' </summary>
    Function syncDefaultCalednars() As String
        Dim defCalObj As Label = DirectCast(CType(calLt.Controls("mycal"), Panel).Controls("defcal"), Label)
        defCalObj.ForeColor = syncLabelStart
        defCalObj.Text = "Synching ... "
        Dim outlook_status As New JsonObject
        outlook_status = Util.calendarObject.mainfun()
        defCalObj.ForeColor = syncLabelCompleted
        If CType(outlook_status("RESULT"), String).Equals("SUCCESS") Then
            defCalObj.Text = "Completed"

            SyncAllbtn.Image = Image.FromFile(Util.img_loc & "btn-sync.png")
            Signoutbtn.Image = Image.FromFile(Util.img_loc & "btn-signout.png")
            setLbl.Enabled = True
            setLin.Enabled = True
        Else
            If outlook_status.Contains("MSG") And outlook_status("MSG").Equals("OUTLOOK_CLOSED") Then
                Util.sMsgDlg("Error while accessing Outlook data", 0)
                trayIcon.Close()

            Else

                defCalObj.Text = "Failure "
            End If
        End If

        Return "Completed"

    End Function
    ''' <summary>
    ''' When either module is enabled the form hides and, once both sync workers are idle, the
    ''' tray's Timer7 is armed for 1,800,000 ms (30 minutes). While a sync is still running,
    ''' AutoSync re-checks every 20 seconds instead. With no module enabled the form is closed.
    ''' </summary>
    Public Sub EnableAutoSync()
        If calSync = True Or conSync = True Then
            Me.Hide()
            If Not ContactsAutoSyncWorker.IsBusy And Not SyncAllBckWorker.IsBusy Then
                trayIcon.Timer7.Interval = 1800000
                trayIcon.Timer7.Enabled = True
            Else
                AutoSync.Enabled = True
                AutoSync.Interval = 20000
            End If
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' An argument of 1 means "finish now": DoWork sets e.Cancel so the completion handler takes
    ''' its cancelled branch. Any other argument, including none (Nothing is not equal to 1), runs
    ''' the contact sync on this worker thread through Outlook interop.
    ''' </summary>
    Private Sub ContactsAutoSyncWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles ContactsAutoSyncWorker.DoWork
        Dim sync_work As BackgroundWorker = CType(sender, BackgroundWorker)
        Dim dwsyncRes_obj As New JsonObject
        If e.Argument = 1 Then
            e.Cancel = True
            ContactsAutoSyncWorker.CancelAsync()
        Else
            Try
                Dim tfolderName As String = Util.sGetEvdezaUserFldr()
                Dim SyncApp1 As New businesscontacts.MainClass()
                Util.createOutlookApp()
                Dim outnamespace As Microsoft.Office.Interop.Outlook.NameSpace = Util.OutlookApp.GetNamespace("MAPI")
                Dim outfldr As Microsoft.Office.Interop.Outlook.Folder = outnamespace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                calSync = True
                ' Contacts are only synced when a profile is stored and it matches the Outlook
                ' profile currently open. Otherwise the user is told which profile to select and
                ' is logged out.
                If Not String.IsNullOrEmpty(Util.getProfile) And String.Compare(outnamespace.CurrentProfileName, Util.getProfile) = 0 Then
                    calSync = True
                    dwsyncRes_obj = SyncApp1.businesscontactsync(Util.OutlookApp, Util.evdezaAuthToken, CType("1", Short), tfolderName, Util.SCHM_URL + Util.CON_URL, Util.EvdezaUserId)
                    Util.InitialLog("Pelvivo.sync : CONTACT PROCESS MESSAGE : Completed", 0)
                Else
                    calSync = True
                    Util.sMsgDlg("You have already synced with " + Util.getProfile + " profile in outlook. Please select that profile in outlook to do sync", 0)
                    SendReq.getLogout()
                End If
                sync_work.ReportProgress(100)
            Catch exp As Exception
                If exp.Message.Contains("The RPC server is unavailable.") Then
                    ' If the MSG lookup yields Nothing, the If operator substitutes
                    ' "OUTLOOK_CLOSED", so an RPC failure with no message still prompts the user
                    ' to open Outlook.
                    If String.Equals(If(dwsyncRes_obj("MSG"), "OUTLOOK_CLOSED").ToString, "OUTLOOK_CLOSED") Then
                        MsgBox("Kindly open Microsoft Outlook to start sync.")
                    End If
                Else
                    Util.InitialLog("Pelvivo.sync : some error occured while sync. kindly wait " + exp.Message, 0)
                    Util.InitialLog("Pelvivo.sync : some error occured while sync. kindly wait " + exp.StackTrace, 0)
                    Util.InitialLog("Pelvivo.sync : some error occured while sync. kindly wait " + exp.ToString, 0)
                End If
                ' Every exception path ends the session and closes the plugin, whatever the cause.
                SendReq.getLogout()
                Util.closePlugin()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Two-phase finish. After a real run Label14 shows "Completed" and the worker is restarted
    ''' with argument 1, which cancels at once. That second completion arrives as Cancelled and
    ''' restores the buttons. Restarting here works because the worker is no longer busy when this
    ''' handler runs.
    ''' </summary>
    Private Sub ContactsAutoSyncWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ContactsAutoSyncWorker.RunWorkerCompleted
        If e.Cancelled Then
            SyncAllbtn.Image = Image.FromFile(Util.img_loc & "btn-sync.png")
            Signoutbtn.Image = Image.FromFile(Util.img_loc & "btn-signout.png")
            setLbl.Enabled = True
            setLin.Enabled = True
            syncPanel.Enabled = True
        Else
            Label14.ForeColor = syncLabelCompleted
            Label14.Text = "Completed"
            ContactsAutoSyncWorker.RunWorkerAsync(1)
        End If
    End Sub
    Private Sub Label13_Click_1(sender As Object, e As EventArgs)
        EnableAutoSync()
        Me.Hide()
    End Sub
    ''' <summary>
    ''' The colour follows Label2.Tag, not the new Enabled value, so callers set the Tag before
    ''' changing Enabled; a Tag of Nothing gives grey.
    ''' </summary>
    Private Sub Label2_enabledchanged(ByVal sender As Object, ByVal e As EventArgs) Handles Label2.EnabledChanged
        If Label2.Tag Then
            Label2.ForeColor = Color.Black
        Else
            Label2.ForeColor = Color.Gray
        End If
    End Sub
    ''' <summary>
    ''' Main calendar module switch; sender is used late-bound as the toggle picture. Label2.Tag is
    ''' written before Label2.Enabled so the EnabledChanged handler already sees the new state when
    ''' it recolours the label.
    ''' </summary>
    Private Sub calMDSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles calMDSelect.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If sender.Tag = True Then
            calSync = False
            sender.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            sender.Tag = False
            Label2.Tag = False
            Label2.Enabled = False
            PictureBox1.Enabled = False
            Label8.Enabled = False
            Label7.Visible = False
            Label10.Enabled = False
            setval = "0"
            ' disableCheckBox swaps in greyed images but leaves every Tag as it is, so
            ' enableCheckBox can restore the same checked state later.
            NameList.Visible = False : disableCheckBox()
        Else
            calSync = True
            Label2.Tag = True
            NameList.Visible = True
            sender.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            sender.Tag = True
            Label2.Enabled = True
            PictureBox1.Enabled = True
            Label7.Visible = True
            Label8.Enabled = True
            Label10.Enabled = True
            GroupCalListPanel.Enabled = True
            AppCalListPanel.Enabled = True
            setval = "1"

            enableCheckBox()
        End If
        ' Only field 0 changes; the other seven split fields are written back unchanged, which
        ' needs at least eight fields.
        getSelectedModules(0) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub
    ''' <summary>
    ''' Toggles the contacts module from its label, updating only conSync, the toggle image and Tag,
    ''' and registry field 1.
    ''' </summary>
    Private Sub Label4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label4.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If conMd.Tag = True Then
            conSync = False
            conMd.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            conMd.Tag = False
            setval = "0"
        Else
            conSync = True
            conMd.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            conMd.Tag = True
            setval = "1"
        End If
        getSelectedModules(1) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub
    ''' <summary>
    ''' Main contacts module switch; Label4.Tag is set before Label4.Enabled so
    ''' Label4_EnabledChanged picks the matching colour.
    ''' </summary>
    Private Sub conMd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles conMd.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If sender.Tag = True Then
            conSync = False
            Label4.Tag = False
            Label4.Enabled = False
            sender.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            sender.Tag = False
            setval = "0"
            Panel2.Visible = False
        Else
            conSync = True
            Label4.Tag = True
            Label4.Enabled = True
            sender.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            sender.Tag = True
            setval = "1"
            Panel2.Visible = True
        End If
        getSelectedModules(1) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub

    Private Sub syncPanel_MouseEnter(sender As Object, e As EventArgs) Handles syncPanel.MouseEnter
        syncPanel.Select()
    End Sub
    ''' <summary>
    ''' Argument 0 is not 1, so DoWork runs a real contact sync rather than the cancel step.
    ''' </summary>
    Private Sub Label14_Click(sender As Object, e As EventArgs) Handles Label14.Click
        If Not ContactsAutoSyncWorker.IsBusy Then
            Label14.Text = "Synching ... "
            ContactsAutoSyncWorker.RunWorkerAsync(0)
        End If
    End Sub
    ''' <summary>
    ''' Marks every calendar row and the contacts label as initiated. Returns False if any row
    ''' cannot be found, because the exception is swallowed before the flag is set.
    ''' </summary>
    Function disableSyncImg() As Boolean
        Dim calImgClear As Boolean
        Try
            Dim calCount = Util.idArr.Count - 1
            For i As Integer = 0 To calCount Step 1
                DirectCast(CType((calLt.Controls.Item(Util.idArr.Item(i) & "_panel")), Panel).Controls.Item(Util.idArr.Item(i) & "_sts"), Label).Text = "Sync process initiated ..."
            Next
            Label14.Text = "Sync process initiated ..."
            calImgClear = True
        Catch ex As Exception

        End Try
        Return calImgClear
    End Function
    ''' <summary>
    ''' Walks both checklists and shows each picture's greyed checked or unchecked image according
    ''' to its Tag; the return value is never assigned.
    ''' </summary>
    Function disableCheckBox()
        For Each c As Control In AppList.Controls
            If TypeOf c Is PictureBox Then
                Dim uncheckPic = CType(c, PictureBox)
                If uncheckPic.Tag = True Then
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "check-disable.png")
                Else
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "uncheck-disable.png")
                End If
            End If
        Next
        For Each c As Control In GrpList.Controls
            If TypeOf c Is PictureBox Then
                Dim uncheckPic = CType(c, PictureBox)
                If uncheckPic.Tag = True Then
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "check-disable.png")
                Else
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "uncheck-disable.png")
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Inverse of disableCheckBox: restores the normal checked or unchecked images from each
    ''' picture's Tag.
    ''' </summary>
    Function enableCheckBox()
        For Each c As Control In AppList.Controls
            If TypeOf c Is PictureBox Then
                Dim uncheckPic = CType(c, PictureBox)
                If uncheckPic.Tag = True Then
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "check.png")
                Else
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "uncheck.png")
                End If
            End If
        Next
        For Each c As Control In GrpList.Controls
            If TypeOf c Is PictureBox Then
                Dim uncheckPic = CType(c, PictureBox)
                If uncheckPic.Tag = True Then
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "check.png")
                Else
                    uncheckPic.Image = Image.FromFile(Util.img_loc & "uncheck.png")
                End If
            End If
        Next
    End Function
    Private Sub Label7_Click(sender As Object, e As EventArgs) Handles Label7.Click
        ShowCalList()
    End Sub
    ''' <summary>
    ''' Back from the calendar list to the sync tab, ignored while BackgroundWorker2 is loading. It
    ''' lays out the calendar and contacts panels from the registry flags much as syncLbl_Click
    ''' does, but only shows the calendar panel when the rows were rebuilt without error.
    ''' </summary>
    Private Sub bckbtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bckbtn.Click
        If BackgroundWorker2.IsBusy Then

        Else
            calListPanel.Hide()
            setPanel.Hide()
            transSyncpanel.Location = New Point(0, 0)
            transSyncpanel.Show()
            synLin.BackColor = Color.Black
            setLin.BackColor = Color.Transparent
            updateLine.BackColor = Color.Transparent
            updateLabel.ForeColor = lblFontDisableColor
            syncLbl.ForeColor = Color.Black
            setLbl.ForeColor = lblFontDisableColor
            syncPanel.Visible = True
            syncPanel.AutoScroll = True
            syncPanel.HorizontalScroll.Enabled = False
            syncPanel.HorizontalScroll.Visible = False
            updateLabel.Visible = True
            Dim getSelectedModules As Object = Split(RegistryEntry.getModules(), ",")
            If getSelectedModules(0) = "1" Then
                If getCalListFromDb() Then
                    calLt.Visible = True
                    CalSyncPanel.Visible = True
                    PictureBox5.Visible = True
                End If
            Else
                calLt.Controls.Clear()
                calLt.Visible = False
                ' Converting the Point gives a Size of 350 by 55 for the emptied calendar panel.
                CalSyncPanel.Size = CType(New Point(350, 55), Size)
            End If
            If getSelectedModules(1) = "1" Then
                conLt.Visible = True
                If getSelectedModules(0) = "1" Then
                    ConSyncPanel.Top = CalSyncPanel.Height + 45
                    PictureBox4.Top = CalSyncPanel.Height + 30
                Else
                    ConSyncPanel.Location = New Point(350, 55)
                End If
                ConSyncPanel.Visible = True
                PictureBox4.Visible = True
            Else
                conLt.Visible = False
                ConSyncPanel.Visible = False
                PictureBox4.Visible = False
            End If
            If getSelectedModules(0) = "0" And getSelectedModules(1) = "0" Then
                SyncAllbtn.Enabled = False
            Else
                SyncAllbtn.Enabled = True
            End If

        End If

    End Sub
    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
    End Sub
    ''' <summary>
    ''' Sync-all entry point. It locks the UI, syncs the default calendars synchronously on the UI
    ''' thread, marks each group row "Synching ..." and starts the calendar chain at index 0. The
    ''' contact worker runs alongside it, then tasks, notes and mail are triggered by their flags.
    ''' The UI is unlocked again by the cancelled branches of the two worker completion handlers.
    ''' </summary>
    Private Sub SyncAllbtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SyncAllbtn.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        SyncAllbtn.Image = Image.FromFile(Util.img_loc & "btn-sync-disable.png")
        Signoutbtn.Image = Image.FromFile(Util.img_loc & "btn-signout-disable.png")
        setLbl.Enabled = False
        setLin.Enabled = False
        syncPanel.Enabled = False
        If getSelectedModules(0) = "1" Then
            Dim defCalObj As Label = DirectCast(CType(calLt.Controls("mycal"), Panel).Controls("defcal"), Label)
            defCalObj.ForeColor = syncLabelStart
            defCalObj.Text = "Synching ... "
            Dim outlook_status As New JsonObject
            outlook_status = Util.calendarObject.mainfun()
            defCalObj.ForeColor = syncLabelCompleted
            If CType(outlook_status("RESULT"), String).Equals("SUCCESS") Then
                defCalObj.Text = "Completed"
            Else
                If outlook_status.Contains("MSG") And outlook_status("MSG").Equals("OUTLOOK_CLOSED") Then
                    Util.sMsgDlg("Error while accessing Outlook data", 0)
                    trayIcon.Close()
                Else
                    defCalObj.Text = "Failure "
                End If
            End If
            Dim calCount = Util.idArr.Count - 1
            For i As Integer = 0 To calCount Step 1
                DirectCast(CType((calLt.Controls.Item(Util.idArr.Item(i) & "_panel")), Panel).Controls.Item(Util.idArr.Item(i) & "_sts"), Label).Text = "Synching ..."
            Next

            ' With at least one calendar ticked, the chain starts at index 0; a busy worker means
            ' a chain is already running.
            If Not Util.idArr.Length <= 0 Then
                If Not SyncAllBckWorker.IsBusy And getSelectedModules(0) = "1" Then

                    callSyncAllWorker(0)
                End If
            ElseIf Not SyncAllBckWorker.IsBusy Then
                callSyncAllWorker(0) ' with no calendar ticked the worker ends at once, and its end gives the window back
            End If
        End If
        If getSelectedModules(1).Equals("1") Then
            If Not ContactsAutoSyncWorker.IsBusy Then
                Label14.Text = "Synching ..."
                Label14.ForeColor = syncLabelStart
                ' Called with no argument, so e.Argument is Nothing, which does not equal 1, and
                ' the contact sync runs.
                ContactsAutoSyncWorker.RunWorkerAsync()
            End If
        End If
        If getSelectedModules(2) = "1" Then Util.Task_Sync_Function()
        ' Notes sync is called on every click, with no module flag checked.
        Util.Notes_Sync_Function()
        If getSelectedModules(5) = "1" Then Util.mailfetch()
    End Sub

    Private Sub Label17_Click(sender As Object, e As EventArgs)
        setPanel.Visible = True
        setPanel.Location = New Point(2, 31)
        synLin.BackColor = Color.Transparent
        setLin.BackColor = Color.Black
        updateLine.BackColor = Color.Transparent
        updateLabel.ForeColor = lblFontDisableColor
        syncLbl.ForeColor = lblFontDisableColor
        setLbl.ForeColor = Color.Black
        SyncAllbtn.Visible = False
    End Sub
    Private Sub Label18_Click(sender As Object, e As EventArgs)
        setPanel.Visible = True
        setPanel.Location = New Point(2, 31)
        synLin.BackColor = Color.Transparent
        updateLine.BackColor = Color.Transparent
        setLin.BackColor = Color.Black
        syncLbl.ForeColor = lblFontDisableColor
        updateLabel.ForeColor = lblFontDisableColor
        setLbl.ForeColor = Color.Black
        SyncAllbtn.Visible = False
    End Sub

    Private Sub Label13_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Colour follows Label4.Tag, set by conMd_Click before it changes Enabled; a Tag of Nothing
    ''' gives grey.
    ''' </summary>
    Private Sub Label4_EnabledChanged(sender As Object, e As EventArgs) Handles Label4.EnabledChanged
        If Label4.Tag Then
            Label4.ForeColor = Color.Black
        Else
            Label4.ForeColor = Color.Gray
        End If
    End Sub

    ''' <summary>
    ''' Toggles contacts from the picture beside the label and persists registry field 1. Unlike
    ''' conMd_Click, it leaves Label4's Tag and Enabled as they are.
    ''' </summary>
    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        Dim getSelectedModules = Split(RegistryEntry.getModules(), ",")
        Dim setval As String
        If conMd.Tag = True Then
            Panel2.Visible = False
            conSync = False
            conMd.Image = Image.FromFile(Util.img_loc & "btn-disable.png")
            conMd.Tag = False
            setval = "0"
        Else
            Panel2.Visible = True
            conSync = True
            conMd.Image = Image.FromFile(Util.img_loc & "btn-enable.png")
            conMd.Tag = True
            setval = "1"
        End If
        getSelectedModules(1) = setval
        Util.updateModules(getSelectedModules(0) + "," + getSelectedModules(1) + "," + getSelectedModules(2) + "," + getSelectedModules(3) + "," + getSelectedModules(4) + "," + getSelectedModules(5) + "," + getSelectedModules(6) + "," + getSelectedModules(7))
    End Sub
    Public Shared Sub DrawStringDisabled(ByVal graphics As System.Drawing.Graphics, ByVal s As String, ByVal font As System.Drawing.Font, ByVal color As System.Drawing.Color, ByVal layoutRectangle As System.Drawing.RectangleF, ByVal format As System.Drawing.StringFormat)
    End Sub

    ''' <summary>
    ''' Update tab, ignored while the group list is loading. Util.checkUpdate supplies
    ''' isUpdAvailable, Type, Version and URL. The installer name is the URL segment containing
    ''' ".exe", so ".../a/setup.exe" gives "setup.exe". If several segments match, the last one
    ''' wins.
    ''' </summary>
    Private Sub updateLabel_Click(sender As Object, e As EventArgs) Handles updateLabel.Click
        If Not BackgroundWorker2.IsBusy Then
            Dim updResult As New JsonObject
            Dim updAva As Boolean
            updResult = Util.checkUpdate(False)
            updAva = updResult("isUpdAvailable")
            verNo.Text = " " & Util.PLUGINVERSION & "  "
            If updAva = True Then
                updateBtn.Enabled = True
                Dim updType As String = updResult("Type")
                ' This local shadows the latestVersion field. Converting to Double and back to
                ' text drops trailing zeros, so 2.10 is shown as 2.1.
                Dim latestVersion As Double = updResult("Version")
                downloadUrl = updResult("URL")
                Dim str() As String = Regex.Split(downloadUrl, "/")
                Dim loopTo As Integer = str.Length - 1

                For i As Integer = 0 To loopTo Step 1
                    Dim sepstr As Object = str(i)
                    If sepstr.Contains(".exe") Then
                        exeFileName = IO.Path.GetFileName(CType(sepstr, String))
                    End If
                Next
                Label13.Text = "Version " + CType(latestVersion, String) + " available"
                updNews.Show()
            Else
                updNews.Hide()
            End If
            setPanel.Hide()
            transSyncpanel.Hide()
            updatePanel.Show()
            updatePanel.Location = New Point(2, 31)

            updateLine.BackColor = Color.Black
            setLin.BackColor = Color.Transparent
            synLin.BackColor = Color.Transparent
            updateLabel.ForeColor = Color.Black
            syncLbl.ForeColor = lblFontDisableColor
            setLbl.ForeColor = lblFontDisableColor
        End If
    End Sub

    ''' <summary>
    ''' Locks the settings and sync tabs and the button itself while the installer downloads; the
    ''' completion handler unlocks them only on failure.
    ''' </summary>
    Private Sub updateBtn_Click(sender As Object, e As EventArgs) Handles updateBtn.Click
        updProcessBar.Visible = True
        If Not updateExe.IsBusy Then
            setLbl.Enabled = False
            updateBtn.Enabled = False
            syncLbl.Enabled = False
            updateExe.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Blocks this worker thread until the file is fully saved in the application folder under the
    ''' name found by updateLabel_Click. A failure surfaces as e.Error in the completion handler.
    ''' </summary>
    Private Sub updateExe_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles updateExe.DoWork
        Dim dwnldfilepath As String = Nothing
        Dim Client As New System.Net.WebClient
        dwnldfilepath = downloadUrl
        Client.DownloadFile(dwnldfilepath, Application.StartupPath & "\" & exeFileName)

    End Sub
    ''' <summary>
    ''' On failure the error is logged and the controls are unlocked. On success the tray icon, this
    ''' form and the login form are closed before the downloaded installer is started.
    ''' </summary>
    Private Sub updateExe_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles updateExe.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            Util.InitialLog("Pelvivo.sync : Update download failed " & e.Error.Message, 0)
            updProcessBar.Visible = False
            setLbl.Enabled = True
            updateBtn.Enabled = True
            syncLbl.Enabled = True
            Return
        End If
        trayIcon.Close()
        Me.Close()
        LoginFormNew.Close()
        System.Diagnostics.Process.Start(Application.StartupPath & "\" & exeFileName)
    End Sub

    Private Sub setPanel_Paint(sender As Object, e As PaintEventArgs) Handles setPanel.Paint

    End Sub

    Private Sub PictureBox6_Click(sender As Object, e As EventArgs) Handles PictureBox6.Click
        SendReq.getLogout()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Polling loop armed by EnableAutoSync: while either sync worker is busy it re-arms itself for
    ''' another 20 seconds. Once both are idle it hands over to the tray's 30-minute Timer7.
    ''' </summary>
    Private Sub AutoSync_Tick(sender As Object, e As EventArgs) Handles AutoSync.Tick
        AutoSync.Enabled = False
        If Not ContactsAutoSyncWorker.IsBusy And Not SyncAllBckWorker.IsBusy Then
            trayIcon.Timer7.Interval = 1800000
            trayIcon.Timer7.Enabled = True
        Else
            AutoSync.Enabled = True
            AutoSync.Interval = 20000
        End If
    End Sub

    Private Sub updatePanel_Paint(sender As Object, e As PaintEventArgs) Handles updatePanel.Paint

    End Sub
End Class
