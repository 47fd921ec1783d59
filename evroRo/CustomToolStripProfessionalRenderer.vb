''' <summary>
''' The renderer of the main form's tool strip.
''' </summary>
Friend Class CustomToolStripProfessionalRenderer
    Inherits ToolStripProfessionalRenderer
End Class
