Module Util
    ''' <summary>
    ''' The trailing backslash lets handlers append bare file names.
    ''' </summary>
    Public img_loc As String = Application.StartupPath & "\images\install\"
    Public StPath As String = Application.StartupPath
    Public zc As Boolean
    Public ol As Boolean
    Public mig As Boolean
    Public getsynctime As Integer
    Public MigrateBool As Boolean = False
End Module
