' Stand-in for Microsoft Outlook's object model (Microsoft.Office.Interop.Outlook), written from the project's callers; not the real Outlook.
' Store: one JSON file named by the environment variable OUTLOOK_STORE: {"Profile","Version","ProductCode","Folders":[{"Name","EntryID","Folders":[..],"Items":[..]}]};
' each item is an object with "MessageClass" (IPM.Appointment/Contact/Task/StickyNote) and its properties by name (dates "yyyy-MM-ddTHH:mm:ss", local time). See sample-store.json.
Namespace Microsoft.Office.Interop.Outlook

    Friend Module Store
        Friend Root As JObject, StorePath As String, Stamp As Date
        Friend Ser As JsonSerializer = JsonSerializer.Create(New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified, .NullValueHandling = NullValueHandling.Ignore, .ContractResolver = New FieldNames})
        Friend ReadOnly Defaults As New Dictionary(Of Integer, String) From {{3, "Deleted Items"}, {6, "Inbox"}, {9, "Calendar"}, {10, "Contacts"}, {12, "Notes"}, {13, "Tasks"}}
        Friend ReadOnly Kinds As New Dictionary(Of String, Type) From {{"IPM.Appointment", GetType(AppointmentItem)}, {"IPM.Contact", GetType(ContactItem)}, {"IPM.Task", GetType(TaskItem)}, {"IPM.StickyNote", GetType(NoteItem)}}

        ' Reads the file when first used or when it changed on disk; a missing file is a closed Outlook.
        Friend Function Data() As JObject
            Dim p As String = Environment.GetEnvironmentVariable("OUTLOOK_STORE")
            If String.IsNullOrEmpty(p) OrElse Not IO.File.Exists(p) Then Throw New COMException("The RPC server is unavailable.", &H800706BA)
            If Root Is Nothing OrElse p <> StorePath OrElse IO.File.GetLastWriteTimeUtc(p) <> Stamp Then
                Root = JObject.Parse(IO.File.ReadAllText(p)) : StorePath = p
                For Each n As String In Defaults.Values
                    If Top(n) Is Nothing Then NewFolder(Root, n)
                Next
                For Each f As JObject In All(Root)
                    If f("Items") Is Nothing Then f("Items") = New JArray
                    If f("Folders") Is Nothing Then f("Folders") = New JArray
                    If CStr(f("EntryID")) = "" Then f("EntryID") = NewId()
                    For Each j As JObject In f("Items")
                        If CStr(j("EntryID")) = "" Then j("EntryID") = NewId() : j("CreationTime") = OlItemBase.NowSecond() : j("LastModificationTime") = j("CreationTime")
                    Next
                Next
                Write()
            End If
            Return Root
        End Function

        Friend Sub Write()
            IO.File.WriteAllText(StorePath, Root.ToString(Formatting.Indented))
            Stamp = IO.File.GetLastWriteTimeUtc(StorePath)
        End Sub

        Friend Function NewId() As String
            Return "00000000" & Guid.NewGuid().ToString("N").ToUpper()
        End Function

        Friend Function NewFolder(parent As JObject, name As String) As JObject
            Dim f As New JObject From {{"Name", name}, {"EntryID", NewId()}, {"Folders", New JArray}, {"Items", New JArray}}
            If parent("Folders") Is Nothing Then parent("Folders") = New JArray
            CType(parent("Folders"), JArray).Add(f)
            Return f
        End Function

        Friend Function Top(name As String) As JObject
            Return Root("Folders")?.Cast(Of JObject).FirstOrDefault(Function(f) CStr(f("Name")) = name)
        End Function

        Friend Iterator Function All(p As JObject) As IEnumerable(Of JObject)
            If p("Folders") Is Nothing Then Return
            For Each f As JObject In p("Folders")
                Yield f
                For Each g In All(f)
                    Yield g
                Next
            Next
        End Function

        Friend Function NotFound() As COMException
            Return New COMException("The attempted operation failed.  An object could not be found.", &H8004010F)
        End Function

        Friend Function MakeItem(j As JObject, fld As JObject) As OlItemBase
            Dim t As Type = If(Kinds.ContainsKey(CStr(j("MessageClass"))), Kinds(CStr(j("MessageClass"))), GetType(NoteItem))
            Dim it As OlItemBase = j.ToObject(t, Ser)
            it.Fld = fld
            Return it
        End Function
    End Module

    ' JSON names are the property names (auto-property backing fields lose their "_").
    Friend Class FieldNames : Inherits Serialization.DefaultContractResolver
        Protected Overrides Function ResolvePropertyName(n As String) As String
            Return n.TrimStart("_"c)
        End Function
        ' Fields mode would skip constructors; run them so that fields missing from the file keep their defaults.
        Protected Overrides Function CreateObjectContract(t As Type) As Serialization.JsonObjectContract
            Dim c = MyBase.CreateObjectContract(t)
            If t.GetConstructor(Type.EmptyTypes) IsNot Nothing Then c.DefaultCreator = Function() Activator.CreateInstance(t)
            Return c
        End Function
    End Class

    <ComVisible(True), ProgId("Outlook.Application")>
    Public Class Application
        ''' <summary>
        ''' The type argument is ignored in this stub; Outlook supports only "MAPI" as a namespace
        ''' type.
        ''' </summary>
        Public Function GetNamespace(type As String) As [NameSpace]
            Data()
            Return New [NameSpace]
        End Function
        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Session As [NameSpace]
            Get
                Return GetNamespace("MAPI")
            End Get
        End Property
        Public ReadOnly Property TimeZones As New TimeZones
        Public ReadOnly Property Version As String
            Get
                Return CStr(Data()("Version"))
            End Get
        End Property
        Public ReadOnly Property ProductCode As String
            Get
                Return CStr(Data()("ProductCode"))
            End Get
        End Property
        Public ReadOnly Property DefaultProfileName As String
            Get
                Return CStr(Data()("Profile"))
            End Get
        End Property
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property CurrentProfileName As String
            Get
                Return CStr(Data()("Profile"))
            End Get
        End Property
        ''' <summary>
        ''' Returns the NameSpace object itself, unlike Outlook, which gives the underlying MAPI
        ''' session as an IUnknown.
        ''' </summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property SyncObjects As New SyncObjects
        ''' <summary>
        ''' Only the six folder types in Defaults exist here, so any other value, such as Sent Mail
        ''' or Drafts, throws KeyNotFoundException, while Outlook returns those folders.
        ''' </summary>
        Public Function GetDefaultFolder(folderType As OlDefaultFolders) As MAPIFolder
            Data()
            Return New Folder(Top(Defaults(folderType)))
        End Function
        Public Function GetFolderFromID(id As Object) As MAPIFolder
            Dim f = All(Data()).FirstOrDefault(Function(x) CStr(x("EntryID")) = CStr(id))
            If f Is Nothing Then Throw NotFound()
            Return New Folder(f)
        End Function
        Public Function GetItemFromID(id As Object) As Object
            For Each f In All(Data())
                For Each j As JObject In f("Items")
                    If CStr(j("EntryID")) = CStr(id) Then Return MakeItem(j, f)
                Next
            Next
            Throw NotFound()
        End Function
    End Class

    Public Class MAPIFolder
        Friend F As JObject
        Friend Sub New(f As JObject)
            Me.F = f
        End Sub
        Public Property Name As String
            Get
                Return CStr(F("Name"))
            End Get
            Set(v As String)
                If v <> Name Then F("Name") = v : Write()
            End Set
        End Property
        Public ReadOnly Property EntryID As String
            Get
                Return CStr(F("EntryID"))
            End Get
        End Property
        Public ReadOnly Property Items As Items
            Get
                Return New Items(F, Nothing)
            End Get
        End Property
        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(F)
            End Get
        End Property
        ' Like Outlook: a folder goes to "Deleted Items"; deleted from there, it is gone.
        Public Sub Delete()
            ' Any folder can be deleted here, default folders included; Outlook refuses to delete
            ' its default folders.
            Dim bin As JObject = Top("Deleted Items")
            Dim inBin As Boolean = All(bin).Contains(F)
            F.Remove()
            If Not inBin Then CType(bin("Folders"), JArray).Add(F)
            Write()
        End Sub
    End Class

    Public Class Folder : Inherits MAPIFolder
        Friend Sub New(f As JObject)
            MyBase.New(f)
        End Sub
    End Class

    Public Class Folders : Implements IEnumerable
        Private ReadOnly P As JObject
        Friend Sub New(p As JObject)
            Me.P = p
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return P("Folders").Count()
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As MAPIFolder
            Get
                ' Only a numeric index works here, because a folder name fails in CInt; Outlook's
                ' Folders also looks folders up by name.
                Return New Folder(CType(P("Folders")(CInt(index) - 1), JObject))
            End Get
        End Property
        Public Function Add(name As String) As MAPIFolder
            Dim f = NewFolder(P, name)
            Write()
            Return New Folder(f)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return P("Folders").Select(Function(f) New Folder(f)).GetEnumerator()
        End Function
    End Class

    ' Items of a folder, optionally filtered by Restrict("[Prop] = 'value'"); a new item joins the folder on its first Save.
    Public Class Items : Implements IEnumerable
        Private ReadOnly F As JObject, Filter As Text.RegularExpressions.Match
        Friend Sub New(f As JObject, filter As Text.RegularExpressions.Match)
            Me.F = f : Me.Filter = filter
        End Sub
        Private Function List() As List(Of OlItemBase)
            Return F("Items").Cast(Of JObject).Where(Function(j) Filter Is Nothing OrElse CStr(j(Filter.Groups(1).Value)) = Filter.Groups(2).Value).Select(Function(j) MakeItem(j, F)).ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As Object
            Get
                ' Only a numeric index works here, while Outlook's Items also accepts the value of
                ' an item's default property.
                Return List()(CInt(index) - 1)
            End Get
        End Property
        Public Function Restrict(filter As String) As Items
            ' Only a single "[Prop] = 'value'" equality is understood here, with none of the AND,
            ' OR or other comparisons that Outlook's Restrict allows. A filter that does not fit
            ' the pattern is not rejected. Both groups read "", j("") is Nothing, and VB's "="
            ' treats Nothing as "", so every item passes, whereas Outlook raises an error for an
            ' invalid condition.
            Return New Items(F, Text.RegularExpressions.Regex.Match(filter, "\[(\w+)\]\s*=\s*'([^']*)'"))
        End Function
        Public Function Add(Optional type As Object = Nothing) As Object
            ' Without an argument the type becomes 0, which maps to IPM.Note. That class has no
            ' entry in Kinds, so this throws. Mail and journal (4) items cannot be made here
            ' either, and 6 or 7 is out of range. Outlook creates all of these, and with no
            ' argument it creates the folder's default item type.
            Dim mc As String = If(TypeOf type Is String, CStr(type), {"IPM.Note", "IPM.Appointment", "IPM.Contact", "IPM.Task", "", "IPM.StickyNote"}(CInt(type)))
            Dim it As OlItemBase = Activator.CreateInstance(Kinds(mc))
            it.Fld = F
            Return it
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    ' Every item is a working copy: edits reach the store only through Save, Close(olSave), Move or Delete.
    <JsonObject(MemberSerialization.Fields)>
    Public MustInherit Class OlItemBase
        <JsonIgnore> Friend Fld As JObject
        Public ReadOnly Property MessageClass As String
        Public ReadOnly Property EntryID As String = ""
        Public ReadOnly Property CreationTime As Date = #1/1/4501#
        Public ReadOnly Property LastModificationTime As Date = #1/1/4501#
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Protected Sub New(messageClass As String)
            _MessageClass = messageClass
            For Each f In Me.GetType().GetFields().Where(Function(x) x.FieldType Is GetType(String))
                f.SetValue(Me, "")
            Next
        End Sub
        Public ReadOnly Property Parent As Object
            Get
                Return New Folder(Fld)
            End Get
        End Property
        Private Function Stored() As JObject
            Return Fld("Items").Cast(Of JObject).FirstOrDefault(Function(j) CStr(j("EntryID")) = _EntryID)
        End Function
        Friend Shared Function NowSecond() As Date
            Dim t As Date = DateTime.SpecifyKind(Date.Now, DateTimeKind.Unspecified)
            Return t.AddTicks(-(t.Ticks Mod TimeSpan.TicksPerSecond))
        End Function
        Friend Sub Touch()
            _LastModificationTime = NowSecond()
        End Sub
        Friend Sub Put()
            Dim j As JObject = JObject.FromObject(Me, Ser), old = Stored()
            If old Is Nothing Then CType(Fld("Items"), JArray).Add(j) Else old.Replace(j)
            Write()
        End Sub
        Public Overridable Sub Save()
            Dim t As Date = NowSecond()
            If _EntryID = "" Then _EntryID = NewId() : _CreationTime = t
            _LastModificationTime = If(t > _LastModificationTime OrElse _LastModificationTime.Year = 4501, t, _LastModificationTime.AddSeconds(1))
            Put()
        End Sub
        Friend Overridable Function Dirty() As Boolean
            Return _EntryID = "" OrElse Not JToken.DeepEquals(JObject.FromObject(Me, Ser), Stored())
        End Function
        ''' <summary>
        ''' olPromptForSave and olDiscard both just drop the edits here, while Outlook asks the user
        ''' before closing with olPromptForSave.
        ''' </summary>
        Public Sub Close(saveMode As OlInspectorClose)
            If saveMode = OlInspectorClose.olSave AndAlso Dirty() Then Save()
        End Sub
        Public Overridable Sub Delete()
            Dim old = Stored(), bin = Top("Deleted Items")
            If _EntryID = "" OrElse old Is Nothing Then Return
            old.Remove()
            If Fld IsNot bin Then CType(bin("Items"), JArray).Add(old) : Fld = bin
            Write()
        End Sub
        Public Function Move(destFldr As MAPIFolder) As Object
            Dim old = Stored()
            If old IsNot Nothing Then old.Remove()
            Dim it As OlItemBase = MakeItem(JObject.FromObject(Me, Ser), destFldr.F)
            it._EntryID = NewId()
            it.Put()
            Return it
        End Function
    End Class

    Public Class NoteItem : Inherits OlItemBase
        Public Sub New()
            MyBase.New("IPM.StickyNote")
        End Sub
    End Class

    Public Class ContactItem : Inherits OlItemBase
        Public Sub New()
            MyBase.New("IPM.Contact")
        End Sub
        Public FullName, FirstName, LastName, MiddleName, NickName, Email1Address, Email2Address, Email3Address As String
        Public MobileTelephoneNumber, HomeTelephoneNumber, BusinessTelephoneNumber, OtherTelephoneNumber, HomeFaxNumber, BusinessFaxNumber As String
        Public CompanyName, JobTitle, Profession, PersonalHomePage, WebPage, BusinessHomePage, Categories As String
        Public HomeAddressStreet, HomeAddressCity, HomeAddressState, HomeAddressPostalCode, HomeAddressCountry As String
        Public BusinessAddressStreet, BusinessAddressCity, BusinessAddressState, BusinessAddressPostalCode, BusinessAddressCountry As String
        Public Property Birthday As Date = #1/1/4501#
        Public Property Gender As OlGender
        Private Picture As String = ""  ' base64 JPEG bytes
        Public ReadOnly Property HasPicture As Boolean
            Get
                Return Picture <> ""
            End Get
        End Property
        Public Sub AddPicture(path As String)
            Picture = Convert.ToBase64String(IO.File.ReadAllBytes(path))
        End Sub
        Public ReadOnly Property Attachments As Attachments
            Get
                ' The collection holds at most the contact picture and has no Add or Remove, while
                ' Outlook's Attachments lists every attached file and supports both.
                Return New Attachments(Picture)
            End Get
        End Property
    End Class

    Public Class Attachments
        Private ReadOnly Picture As String
        Friend Sub New(picture As String)
            Me.Picture = picture
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return If(Picture = "", 0, 1)
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As Attachment
            Get
                If Picture = "" OrElse Not (CStr(index) = "ContactPicture.jpg" OrElse CStr(index) = "1") Then Throw NotFound()
                Return New Attachment With {.Bytes = Convert.FromBase64String(Picture)}
            End Get
        End Property
    End Class

    Public Class Attachment
        Friend Bytes As Byte()
        Public Sub SaveAsFile(path As String)
            IO.File.WriteAllBytes(path, Bytes)
        End Sub
    End Class

    Public Class TaskItem : Inherits OlItemBase
        Public Sub New()
            MyBase.New("IPM.Task")
        End Sub
        Public ContactNames, Owner, SchedulePlusPriority As String
        Public Property Status As OlTaskStatus
        Public Property PercentComplete As Integer
        Public Property StartDate As Date = #1/1/4501#
        Public Property DueDate As Date = #1/1/4501#
        Public Property Importance As OlImportance = OlImportance.olImportanceNormal
        Public Property ReminderSet As Boolean
        Public Property ReminderTime As Date = #1/1/4501#
        Friend Recurrence As RecurrencePattern
        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return Recurrence IsNot Nothing
            End Get
        End Property
        Public Function GetRecurrencePattern() As RecurrencePattern
            If Recurrence Is Nothing Then Recurrence = New RecurrencePattern(If(StartDate.Year = 4501, Date.Today, StartDate))
            Recurrence.Item = Me
            Return Recurrence
        End Function
    End Class

    Public Class AppointmentItem : Inherits OlItemBase
        Public Sub New()
            MyBase.New("IPM.Appointment")
        End Sub
        Public Property Location As String = ""
        Public Property Start As Date = Date.Today.AddHours(Date.Now.Hour + 1)
        Public Property [End] As Date = Start.AddMinutes(30)
        Public Property AllDayEvent As Boolean
        Public Property ReminderSet As Boolean = True
        Public Property ReminderMinutesBeforeStart As Integer = 15
        Public Property ReminderOverrideDefault As Boolean
        Public Property Importance As OlImportance = OlImportance.olImportanceNormal
        Public Property BusyStatus As OlBusyStatus = OlBusyStatus.olBusy
        Public Property Sensitivity As OlSensitivity
        Public ReadOnly Property Organizer As String = ""
        Private RecipientList As New List(Of Recipient)
        Private StartTZ As String = TimeZones.Local.Id, EndTZ As String = TimeZones.Local.Id
        Friend Recurrence As RecurrencePattern
        <JsonIgnore> Friend Master As AppointmentItem, OriginalDate As Date
        Public ReadOnly Property Recipients As Recipients
            Get
                Return New Recipients(RecipientList)
            End Get
        End Property
        Public Property StartTimeZone As TimeZone
            Get
                Return New TimeZone(TimeZones.Find(StartTZ))
            End Get
            Set(v As TimeZone)
                StartTZ = v.ID
            End Set
        End Property
        Public Property EndTimeZone As TimeZone
            Get
                Return New TimeZone(TimeZones.Find(EndTZ))
            End Get
            Set(v As TimeZone)
                EndTZ = v.ID
            End Set
        End Property
        Private Shared Function Conv(d As Date, src As TimeZoneInfo, dst As TimeZoneInfo) As Date
            Return DateTime.SpecifyKind(TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(d, DateTimeKind.Unspecified), src, dst), DateTimeKind.Unspecified)
        End Function
        Public Property StartUTC As Date
            Get
                Return Conv(Start, TimeZones.Local, TimeZoneInfo.Utc)
            End Get
            Set(v As Date)
                Start = Conv(v, TimeZoneInfo.Utc, TimeZones.Local)
            End Set
        End Property
        Public Property EndUTC As Date
            Get
                Return Conv([End], TimeZones.Local, TimeZoneInfo.Utc)
            End Get
            Set(v As Date)
                [End] = Conv(v, TimeZoneInfo.Utc, TimeZones.Local)
            End Set
        End Property
        Public Property StartInStartTimeZone As Date
            Get
                Return Conv(Start, TimeZones.Local, TimeZones.Find(StartTZ))
            End Get
            Set(v As Date)
                Start = Conv(v, TimeZones.Find(StartTZ), TimeZones.Local)
            End Set
        End Property
        Public Property EndInEndTimeZone As Date
            Get
                Return Conv([End], TimeZones.Local, TimeZones.Find(EndTZ))
            End Get
            Set(v As Date)
                [End] = Conv(v, TimeZones.Find(EndTZ), TimeZones.Local)
            End Set
        End Property
        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return Recurrence IsNot Nothing
            End Get
        End Property
        Public Function GetRecurrencePattern() As RecurrencePattern
            If Recurrence Is Nothing Then Recurrence = New RecurrencePattern(Start)
            Recurrence.Item = Me
            Return Recurrence
        End Function
        Public Sub ClearRecurrencePattern()
            Recurrence = Nothing
        End Sub
        ' An occurrence saves or deletes itself as an exception of its series.
        Public Overrides Sub Save()
            If _Organizer = "" Then _Organizer = CStr(Data()("Profile"))
            If Master Is Nothing Then MyBase.Save() : Return
            Touch()
            Master.GetRecurrencePattern().SetException(OriginalDate, False, Me)
            Master.Save()
        End Sub
        Friend Overrides Function Dirty() As Boolean
            If Master Is Nothing Then Return MyBase.Dirty()
            Dim e = Master.GetRecurrencePattern().Exceptions.Cast(Of OccurrenceException).FirstOrDefault(Function(x) x.OriginalDate = OriginalDate)
            Return e Is Nothing OrElse Not JToken.DeepEquals(JObject.FromObject(Me, Ser), JObject.FromObject(e.AppointmentItem, Ser))
        End Function
        Public Overrides Sub Delete()
            If Master Is Nothing Then MyBase.Delete() : Return
            Master.GetRecurrencePattern().SetException(OriginalDate, True, Nothing)
            Master.Save()
        End Sub
    End Class

    ' A 1-based read-only collection, as Outlook's are.
    Public Class OlList(Of T) : Implements IEnumerable
        Private ReadOnly L As List(Of T)
        Friend Sub New(l As List(Of T))
            Me.L = l
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As T
            Get
                Return L(CInt(index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class Recipients : Inherits OlList(Of Recipient)
        Friend Sub New(l As List(Of Recipient))
            MyBase.New(l)
        End Sub
    End Class

    Public Class Recipient
        Public Property Name As String = ""
        Public Property Address As String = ""
    End Class

    <JsonObject(MemberSerialization.Fields)>
    Public Class RecurrencePattern
        <JsonIgnore> Friend Item As Object
        Public Property RecurrenceType As OlRecurrenceType = OlRecurrenceType.olRecursWeekly
        Public Property DayOfWeekMask As OlDaysOfWeek
        Public Property DayOfMonth As Integer
        Public Property MonthOfYear As Integer
        Public Property Instance As Integer = 1
        Public Property Interval As Integer = 1
        Public Property PatternStartDate As Date
        Private _NoEndDate As Boolean = True, _Occurrences As Integer, _PatternEndDate As Date = #12/31/4500#
        Private ExceptionList As New List(Of OccurrenceException)
        Public Sub New()
            Me.New(Date.Today)
        End Sub
        Public Sub New(start As Date)
            PatternStartDate = start.Date : DayOfWeekMask = 1 << start.DayOfWeek : DayOfMonth = start.Day : MonthOfYear = start.Month
        End Sub
        Public Property NoEndDate As Boolean
            Get
                Return _NoEndDate
            End Get
            Set(v As Boolean)
                _NoEndDate = v
            End Set
        End Property
        Public Property Occurrences As Integer
            Get
                Return _Occurrences
            End Get
            Set(v As Integer)
                If v <> _Occurrences Then _Occurrences = v : _NoEndDate = False
            End Set
        End Property
        Public Property PatternEndDate As Date
            Get
                Return _PatternEndDate
            End Get
            Set(v As Date)
                If v <> _PatternEndDate Then _PatternEndDate = v : _NoEndDate = False
            End Set
        End Property
        Public ReadOnly Property StartTime As Date
            Get
                Return If(TypeOf Item Is AppointmentItem, Item.Start, PatternStartDate)
            End Get
        End Property
        Public ReadOnly Property EndTime As Date
            Get
                Return If(TypeOf Item Is AppointmentItem, Item.End, PatternStartDate)
            End Get
        End Property
        Public ReadOnly Property Exceptions As Exceptions
            Get
                Return New Exceptions(ExceptionList)
            End Get
        End Property
        Friend Sub SetException(original As Date, deleted As Boolean, appt As AppointmentItem)
            ExceptionList.RemoveAll(Function(e) e.OriginalDate.Date = original.Date)
            ExceptionList.Add(New OccurrenceException(original, deleted, If(appt Is Nothing, Nothing, JObject.FromObject(appt, Ser).ToObject(Of AppointmentItem)(Ser))))
        End Sub
        Public Function GetOccurrence(startDate As Date) As AppointmentItem
            ' Only the day of startDate is used here; Outlook also needs the time to match the
            ' occurrence's start and raises an error otherwise.
            Dim d As Date = startDate.Date, e = ExceptionList.FirstOrDefault(Function(x) x.OriginalDate.Date = d)
            If (e Is Nothing AndAlso Not Occurs(d)) OrElse (e IsNot Nothing AndAlso e.Deleted) OrElse Not TypeOf Item Is AppointmentItem Then Throw New COMException("You changed one of the recurrences of this item, and this instance no longer exists. Close any open items and try again.", &H80004005)
            Dim m As AppointmentItem = Item
            Dim o As AppointmentItem = JObject.FromObject(If(e?.AppointmentItem, m), Ser).ToObject(Of AppointmentItem)(Ser)
            o.Fld = m.Fld : o.Master = m : o.Recurrence = Nothing : o.OriginalDate = d + m.Start.TimeOfDay
            If e Is Nothing Then o.Start = o.OriginalDate : o.End = o.Start + (m.End - m.Start)
            Return o
        End Function
        ' Whether the series has an occurrence on day d (counting from PatternStartDate, up to Occurrences or PatternEndDate).
        Private Function Occurs(d As Date) As Boolean
            If d < PatternStartDate.Date OrElse (Not NoEndDate AndAlso Occurrences = 0 AndAlso d > PatternEndDate.Date) Then Return False
            Dim n As Integer = 0, x As Date = PatternStartDate.Date
            Do While x <= d
                If Hit(x) Then n += 1
                x = x.AddDays(1)
            Loop
            Return Hit(d) AndAlso (NoEndDate OrElse Occurrences = 0 OrElse n <= Occurrences)
        End Function
        Private Function Hit(x As Date) As Boolean
            Dim s As Date = PatternStartDate.Date, iv As Integer = Math.Max(1, Interval)
            Dim months As Integer = (x.Year - s.Year) * 12 + x.Month - s.Month
            Dim dow As Boolean = (DayOfWeekMask And (1 << x.DayOfWeek)) <> 0
            Dim nth As Boolean = (x.Day - 1) \ 7 + 1 = Instance OrElse (Instance = 5 AndAlso x.AddDays(7).Month <> x.Month)
            Select Case RecurrenceType
                Case OlRecurrenceType.olRecursDaily : Return (x - s).Days Mod iv = 0
                Case OlRecurrenceType.olRecursWeekly : Return dow AndAlso ((x.AddDays(-x.DayOfWeek) - s.AddDays(-s.DayOfWeek)).Days \ 7) Mod iv = 0
                Case OlRecurrenceType.olRecursMonthly : Return x.Day = DayOfMonth AndAlso months Mod iv = 0
                Case OlRecurrenceType.olRecursMonthNth : Return dow AndAlso nth AndAlso months Mod iv = 0
                Case OlRecurrenceType.olRecursYearly : Return x.Month = MonthOfYear AndAlso x.Day = DayOfMonth
                Case Else : Return x.Month = MonthOfYear AndAlso dow AndAlso nth
            End Select
        End Function
    End Class

    Public Class Exceptions : Inherits OlList(Of OccurrenceException)
        Friend Sub New(l As List(Of OccurrenceException))
            MyBase.New(l)
        End Sub
    End Class

    <JsonObject(MemberSerialization.Fields)>
    Public Class OccurrenceException
        Public ReadOnly Property OriginalDate As Date
        Public ReadOnly Property Deleted As Boolean
        Public ReadOnly Property AppointmentItem As AppointmentItem
        Public Sub New(originalDate As Date, deleted As Boolean, appointmentItem As AppointmentItem)
            _OriginalDate = originalDate : _Deleted = deleted : _AppointmentItem = appointmentItem
        End Sub
    End Class

    ' Zones of the host (TimeZoneInfo); ID is the host's zone id, Name is "(UTC+hh:mm) " & ID.
    Public Class TimeZones : Implements IEnumerable
        Friend Shared Function Find(id As String) As TimeZoneInfo
            Return TimeZoneInfo.FindSystemTimeZoneById(id)
        End Function
        Friend Shared Function Local() As TimeZoneInfo
            Return If(TimeZoneInfo.GetSystemTimeZones().Any(Function(z) z.Id = TimeZoneInfo.Local.Id), TimeZoneInfo.Local, TimeZoneInfo.Utc)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return TimeZoneInfo.GetSystemTimeZones().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As TimeZone
            Get
                Return New TimeZone(If(IsNumeric(index), TimeZoneInfo.GetSystemTimeZones()(CInt(index) - 1), Find(CStr(index))))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return TimeZoneInfo.GetSystemTimeZones().Select(Function(z) New TimeZone(z)).GetEnumerator()
        End Function
    End Class

    Public Class TimeZone
        Private ReadOnly Z As TimeZoneInfo
        Friend Sub New(z As TimeZoneInfo)
            Me.Z = z
        End Sub
        Public ReadOnly Property ID As String
            Get
                Return Z.Id
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return "(UTC" & If(Z.BaseUtcOffset < TimeSpan.Zero, "-", "+") & Z.BaseUtcOffset.ToString("hh\:mm") & ") " & Z.Id
            End Get
        End Property
    End Class

    Public Class SyncObjects
        Private ReadOnly One As New SyncObject
        ''' <summary>
        ''' Count is fixed at 1 and Item ignores its index, while Outlook has one SyncObject per
        ''' Send/Receive group.
        ''' </summary>
        Public ReadOnly Property Count As Integer = 1
        Default Public ReadOnly Property Item(index As Object) As SyncObject
            Get
                Return One
            End Get
        End Property
    End Class

    Public Class SyncObject
        Public Event SyncStart()
        Public Event Progress(State As OlSyncState, Description As String, Value As Integer, Max As Integer)
        Public Event SyncEnd()
        ''' <summary>
        ''' All three events are raised synchronously before Start returns, and nothing is
        ''' synchronized; Outlook's Start begins the Send/Receive in the background.
        ''' </summary>
        Public Sub Start()
            RaiseEvent SyncStart()
            RaiseEvent Progress(OlSyncState.olSyncStarted, "Synchronizing", 100, 100)
            RaiseEvent SyncEnd()
        End Sub
    End Class

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderNotes = 12
        olFolderTasks = 13
    End Enum
    Public Enum OlItemType
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olNoteItem = 5
    End Enum
    Public Enum OlRecurrenceType
        olRecursDaily = 0
        olRecursWeekly = 1
        olRecursMonthly = 2
        olRecursMonthNth = 3
        olRecursYearly = 5
        olRecursYearNth = 6
    End Enum
    <Flags> Public Enum OlDaysOfWeek
        olSunday = 1
        olMonday = 2
        olTuesday = 4
        olWednesday = 8
        olThursday = 16
        olFriday = 32
        olSaturday = 64
    End Enum
    Public Enum OlSensitivity
        olNormal = 0
        olPersonal = 1
        olPrivate = 2
        olConfidential = 3
    End Enum
    Public Enum OlImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum
    Public Enum OlBusyStatus
        olFree = 0
        olTentative = 1
        olBusy = 2
        olOutOfOffice = 3
    End Enum
    Public Enum OlTaskStatus
        olTaskNotStarted = 0
        olTaskInProgress = 1
        olTaskComplete = 2
        olTaskWaiting = 3
        olTaskDeferred = 4
    End Enum
    Public Enum OlGender
        olUnspecified = 0
        olFemale = 1
        olMale = 2
    End Enum
    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum
    Public Enum OlSyncState
        olSyncStopped = 0
        olSyncStarted = 1
    End Enum
End Namespace
