Module Util
    ''' <summary>
    ''' The trailing separator lets handlers append bare file names.
    ''' </summary>
    Public img_loc As String = IO.Path.Combine(Application.StartupPath, "images", "install") & IO.Path.DirectorySeparatorChar
    Public StPath As String = Application.StartupPath
    Public evdezaCalendar As Boolean
    Public outlookInstalled As Boolean
    Public migrationAnswer As Boolean
    Public getsynctime As Integer
    Public MigrateBool As Boolean = False
End Module
