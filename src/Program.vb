''' <summary>
''' Runs the message loop on the main window's default instance until that window closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(FolderBackupManagement)
    End Sub
End Module
