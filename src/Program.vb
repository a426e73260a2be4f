''' <summary>
''' Start of the program: opens the demo window.
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New DemoForm())
    End Sub
End Module
