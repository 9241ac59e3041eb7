''' <summary>
''' Runs the live update form as the application's main window until that form closes.
''' </summary>
Public Module Program
    Sub Main()
        Application.Run(New frmLiveUpdate)
    End Sub
End Module
