Module Launcher

    Friend _mainWindow As StorageSpacesRecovery.MainWnd = Nothing

    ''' <summary>
    ''' Shows tl topmost for about two seconds before the main dialog. Session.rc and Session.rd
    ''' bracket the dialog.
    ''' </summary>
    <STAThread()> Public Sub Main()

        Application.EnableVisualStyles()
        AppConfig.atp("Select three disks as pool members to add to list")
        AppConfig.atr("Storage spaces recovery")

        AppConfig.asr(True)

        Dim majorVersion As Integer = DeviceProbe.alp()
        AppConfig.atj(majorVersion.ToString)
        AppConfig.aul()

        My.Forms.SplashScreen.TopMost = True
        Dim startTime As DateTime = Now
        My.Forms.SplashScreen.Show()
        Session.rc()

        ' DoEvents keeps tl painting during the wait.
        Do

            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop Until Now.Subtract(startTime).TotalSeconds >= 2

        My.Forms.MainWnd.ShowDialog()
        Session.rd()
        Application.Exit()

    End Sub

End Module
