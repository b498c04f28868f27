Imports System.Threading

Public Class StartupTests

    ''' <summary>
    ''' Pumps messages until the condition holds or the seconds (ten unless given) pass.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' The condition is checked before any pumping, so a condition already true returns True at
        ' once.
        While Not condition()
            If Now > deadline Then
                Return False
            End If
            ' Pumps this thread's messages so windows, timers and dialogs on it keep running while
            ' the test waits.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

    <Fact>
    Public Sub TheProgramOpensOnTheDisksPageAndEndsWhenTheWindowCloses()
        ' Main runs its own message loop on this thread; the window belongs to it, so the checks
        ' below go through Invoke.
        Dim program As New Thread(AddressOf Launcher.Main)
        program.Start()
        Assert.True(WaitFor(Function() Launcher._mainWindow IsNot Nothing AndAlso Launcher._mainWindow.IsHandleCreated))
        Dim window As MainWnd = Launcher._mainWindow
        Dim started As Func(Of Boolean) = Function() window.Enabled AndAlso Not Application.OpenForms.OfType(Of SplashScreen)().Single().Visible
        ' started reads window state, so Invoke runs it on the program thread on each poll.
        Assert.True(WaitFor(Function() CBool(window.Invoke(started))))

        window.Invoke(Sub()
                          Assert.Equal(1, window.MainPages.TabPages.Count)
                          Assert.Same(window.TabDisks, window.MainPages.TabPages(0))
                          Assert.Contains(StringTable.GetString(-1707693645), window.RichTextBoxDisks.Rtf)
                          Assert.Contains(StringTable.GetString(-1707696062), window.RichTextVolumes.Rtf)
                      End Sub)

        window.Invoke(Sub() window.Close())
        ' Main returns once its window closes, so the thread must end within ten seconds.
        Assert.True(program.Join(10000))
    End Sub

    <Fact>
    Public Sub TheLicenceDialogRefusesAKeyAndStaysOpen()
        Using answerer As New DialogAnswerer("OK")
            Using dialog As New LicenseDialog()
                dialog.Show()
                dialog.TextBoxKey.Text = "ABCDE-FGHIJPP-PPPPP-PPPPPP"
                dialog.OK_Button.PerformClick()
                ' The refusal shows a message box, which the answerer closes with OK and records.
                Assert.True(WaitFor(Function() answerer.Seen.Count > 0))
                Assert.StartsWith(My.Resources.InvalidProductKeyTitle & ": Invalid Product Key. Reason: ", answerer.Seen(0))
                ' The refused key leaves the dialog shown with no result set, so the user can try
                ' again.
                Assert.True(dialog.Visible)
                Assert.Equal(DialogResult.None, dialog.DialogResult)
            End Using
        End Using
    End Sub

End Class
