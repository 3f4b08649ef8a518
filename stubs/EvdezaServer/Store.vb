' Stand-in for the Evdeza service's database: one plain JSON file, read at start and rewritten on each change; not the real store.
Public Module Store
    Public Data As JObject
    Public Lock As New Object  ' every route handler runs under SyncLock Store.Lock
    Private File As String

    Public Sub Load(ByVal dataFile As String)
        File = dataFile
        Data = JObject.Parse(IO.File.ReadAllText(dataFile))
    End Sub

    Public Sub Save()
        SyncLock Lock
            IO.File.WriteAllText(File, Data.ToString(Newtonsoft.Json.Formatting.Indented))
        End SyncLock
    End Sub

    ' The array under a root key, created when missing.
    Public Function List(ByVal key As String) As JArray
        If Data(key) Is Nothing Then Data(key) = New JArray()
        Return CType(Data(key), JArray)
    End Function

    ' The object under a root key, created when missing.
    Public Function Obj(ByVal key As String) As JObject
        If Data(key) Is Nothing Then Data(key) = New JObject()
        Return CType(Data(key), JObject)
    End Function

    ' First item of List(key) whose field equals value (as text), or Nothing.
    Public Function Find(ByVal key As String, ByVal field As String, ByVal value As String) As JObject
        Return List(key).OfType(Of JObject).FirstOrDefault(Function(o) CStr(o(field)) = value)
    End Function

    ' The items of List(key) that belong to the user uid.
    Public Function Mine(ByVal key As String, ByVal uid As String) As List(Of JObject)
        Return List(key).OfType(Of JObject).Where(Function(o) CStr(o("uid")) = uid).ToList()
    End Function

    ' Server time in milliseconds since 1970 (UTC).
    Public Function Millis() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
    End Function

    ' A fresh numeric id (counter "nextId" in the data file).
    Public Function NewId() As String
        Dim n As Long = If(Data("nextId") Is Nothing, 100000, CLng(Data("nextId"))) + 1
        Data("nextId") = n
        Return CStr(n)
    End Function

    ' The folder of the data file (for files it names).
    Public Function Folder() As String
        Return IO.Path.GetDirectoryName(IO.Path.GetFullPath(File))
    End Function
End Module
