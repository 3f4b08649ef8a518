' The wizard's job through its own forms and handlers: Welcome -> Next -> module step -> Finish or Cancel.
Public Class WizardTests
    Shared Sub Click(f As Form, handler As String)
        f.GetType().GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, {f, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
    End Sub

    Shared Function ModuleStep() As Form
        Registry.CurrentUser.DeleteSubKeyTree("Software\PelviVo", False)
        Click(New JallaRio.Form1, "PictureBox2_MouseUp")
        Return Application.OpenForms("Modules")
    End Function

    <Fact>
    Public Sub FinishWithCalendarAndContactsWritesRegistry()
        Dim mods = ModuleStep()
        CType(mods.Controls.Find("CheckBox1", True)(0), CheckBox).Checked = True
        CType(mods.Controls.Find("CheckBox2", True)(0), CheckBox).Checked = True
        ' The values are written before Evdeza_Mail_Suite_Sync.exe is started; it is not beside the test host, so the start throws.
        Dim ex = Record.Exception(Sub() Click(mods, "PictureBox2_MouseUp"))
        Assert.IsType(Of ComponentModel.Win32Exception)(ex.InnerException)
        Dim key = Registry.CurrentUser.OpenSubKey("Software\PelviVo")
        Assert.Equal("1,1,0,0,0,0", key.GetValue("Modules"))
        Assert.Equal("0", key.GetValue("SyncTime"))
        Assert.Equal("False", key.GetValue("Migration"))
        Assert.Equal("False", key.GetValue("Outlook"))
        Assert.Equal("False", key.GetValue("EvdezaCalendar"))
        Assert.True(mods.IsDisposed)
        Registry.CurrentUser.DeleteSubKeyTree("Software\PelviVo", False)
    End Sub

    <Fact>
    Public Sub CancelOnModuleStepEndsWizardWithoutModules()
        Dim mods = ModuleStep()
        Click(mods, "CancelBtn_MouseUp")
        Assert.Equal(0, Application.OpenForms.Count)
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\PelviVo"))
    End Sub
End Class
