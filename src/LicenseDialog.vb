''' <summary>
''' Shows a product-key entry dialog: OK checks the typed key with Identity.CheckKey, saves it and
''' closes with an OK result only when the check passes, otherwise shows the reason and stays open;
''' Cancel closes with a Cancel result.
''' </summary>
Public Class LicenseDialog
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Starts empty; it is shown after "Reason:" when the check fails.
        Dim msg As String = String.Empty
        If Identity.CheckKey(TextBoxKey.Text, msg) Then
            Identity.SaveKey(TextBoxKey.Text)
            ' Set before Close so that the caller of ShowDialog reads OK.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show(Me, "Invalid Product Key. Reason: " + msg, My.Resources.InvalidProductKeyTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LicenseDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        LabelText1.Text = My.Resources.PleaseEnterProductKeyStr
        LabelText2.Text = My.Resources.YouAreTryingToEnterAProKeyStr
    End Sub

    ''' <summary>
    ''' Clicking this label opens the order page for users who have no key.
    ''' </summary>
    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
        AppHost.StartProcess(Me, Labels.OrderPageNoKeyURL)
    End Sub
End Class
