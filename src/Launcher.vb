Module Launcher

    Friend _mainWindow As StorageSpacesRecovery.MainWnd = Nothing

    ''' <summary>
    ''' Shows the splash screen topmost for about two seconds before the main dialog.
    ''' Session.StartServices and Session.StopServices bracket the dialog.
    ''' </summary>
    <STAThread()> Public Sub Main()

        Application.EnableVisualStyles()
        AppConfig.SetPrompt("Select three disks as pool members to add to list")
        AppConfig.SetTitle("Storage spaces recovery")

        AppConfig.SetInteractive(True)

        Dim majorVersion As Integer = DeviceProbe.GetMajorVersion()
        AppConfig.SetVersion(majorVersion.ToString)
        AppConfig.Commit()

        My.Forms.SplashScreen.TopMost = True
        Dim startTime As DateTime = Now
        My.Forms.SplashScreen.Show()
        Session.StartServices()

        ' DoEvents keeps the splash screen painting during the wait.
        Do

            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop Until Now.Subtract(startTime).TotalSeconds >= 2

        My.Forms.MainWnd.ShowDialog()
        Session.StopServices()
        Application.Exit()

    End Sub

End Module
