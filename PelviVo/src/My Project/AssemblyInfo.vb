' The Guid that trayIcon reads when it is made (trayIcon.myguid); the tray tests reach the forms' controls.
<Assembly: Runtime.InteropServices.Guid("6f1c2a4e-3b7d-4e8a-9c51-2d0e7f4b8a63")>
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("TrayTests")>
