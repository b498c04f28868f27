''' <summary>
''' Fills four rich text boxes on the main window with RTF markup looked up from the string table by
''' numeric key.
''' </summary>
Friend Module RtfTextInitializer
    Friend Sub LoadRtfContent()
        ' Launcher._mainWindow must already be set before this runs, or the first call throws.
        Launcher._mainWindow.GetDisksRichTextBox().Rtf = StringTable.GetString(-1707693645)
        Launcher._mainWindow.GetSpacedbRichTextBox().Rtf = StringTable.GetString(-1707694359)
        Launcher._mainWindow.GetDeepScanRichTextBox().Rtf = StringTable.GetString(-1707695416)
        Launcher._mainWindow.GetVolumesRichTextBox().Rtf = StringTable.GetString(-1707696062)
    End Sub
End Module
