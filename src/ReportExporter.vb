' Writes a parse-tree node to an XML file in the installation directory, then starts a helper
' program on that file. Both paths come from registry values. If a value or a path is missing, the
' user is asked whether to restart the application.
Imports System.IO
Imports System.Xml

Module ReportExporter
   ''' <summary>
   ''' The shared settings produce tab-indented, UTF-8 XML with CRLF line breaks.
   ''' </summary>
   Friend XmlSettings As New XmlWriterSettings With {.NewLineChars = vbCrLf, .Indent = True, .IndentChars = vbTab, .Encoding = System.Text.Encoding.UTF8}

   Private Sub missingRegistryMsg(ByVal ownerForm As System.Windows.Forms.Form)
      ' Answering No returns without restarting, which leaves the caller's browsing available.
      If (MessageBox.Show(ownerForm, "The Windows Registry values used by this tool could not be found.  Would you like to restart this software?" & vbCrLf & vbCrLf & "Choosing ""No"" will still allow you to browse to the programs on your system.", "Re-run?", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No) Then
         Return
      End If

      AppHost.RestartApplication(ownerForm, "Restarting application")
   End Sub

   'transfer a parse tree to a helper program for transforming or viewing
   Friend Function ExportConfig(ByVal node As LayoutXml.Node, ByVal ownerForm As System.Windows.Forms.Form) As Boolean
      Dim installDir As String = Nothing
      Dim helperPath As String = Nothing
      Try
         Dim myReg As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Recovery Explorer Standard")
         installDir = CStr(myReg.GetValue("Installation Dir"))
         helperPath = CStr(myReg.GetValue("Json Helper Filename"))
         myReg.Close()

         If Not Directory.Exists(installDir) Then Throw New Exception("Install directory not found")
         If Not File.Exists(helperPath) Then Throw New Exception("Json helper program not found")
      Catch
         missingRegistryMsg(ownerForm)
         Return False
      End Try

      Dim outputFileName As String = "strefaOutput.xml"
      ' Frames get their own file name, and each export overwrites the earlier file.
      If TypeOf node Is LayoutXml.Frame Then
         outputFileName = "strefaBlocks.xml"
      End If
      Dim outputPath As String = StringUtils.AppendSeparatorIfMissing(installDir) & outputFileName

      Using writer As XmlWriter = XmlWriter.Create(outputPath, XmlSettings)
         writer.WriteStartDocument()
         WriteHeaderComment(writer)
         node.WriteXml(writer)
         writer.WriteEndDocument()
      End Using
      ' The path is wrapped in quotes so that spaces in the installation directory survive as one
      ' argument.
      Process.Start(helperPath, ChrW(34) & outputPath & ChrW(34))
      Return True
   End Function

   Friend Sub WriteHeaderComment(ByVal writer As XmlWriter)
      writer.WriteComment(DeviceProbe.DescribeSystem())
   End Sub

End Module
