''' <summary>
''' Entry point that turns on visual styles, then runs FormManager until it closes.
''' </summary>
Friend Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New FormManager)
    End Sub
End Module
