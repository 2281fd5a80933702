''' <summary>
''' Starts the application and runs the Main form's message loop until it closes.
''' </summary>
Module Program

    Sub Main()
        Application.Run(New Main())
    End Sub

End Module
