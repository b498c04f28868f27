Module Launcher

    Friend _mainWindow As StorageSpacesRecovery.MainWnd = Nothing

    ''' <summary>
    ''' Shows tl topmost for about two seconds before the main dialog. Session.rc and Session.rd
    ''' bracket the dialog.
    ''' </summary>
    <STAThread()> Public Sub StartApplication()

        Application.EnableVisualStyles()
        AppConfig.atp("Select three disks as pool members to add to list")
        AppConfig.atr("Storage spaces recovery")

        AppConfig.asr(True)

        Dim deviceCount As Integer = DeviceProbe.alp()
        AppConfig.atj(deviceCount.ToString)
        AppConfig.aul()

        MyServices2.GetFormsHolder.tl.TopMost = True
        Dim startTime As DateTime = Now
        MyServices2.GetFormsHolder.tl.Show()
        Session.rc()

        ' DoEvents keeps tl painting during the wait.
        Do

            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop Until Now.Subtract(startTime).TotalSeconds >= 2

        MyServices2.GetFormsHolder.tk.ShowDialog()
        Session.rd()
        Application.Exit()

    End Sub

End Module
