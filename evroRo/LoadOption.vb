''' <summary>
''' One choice of the LoadOnSaturday and LoadOnSunday combo columns: its value and its name.
''' </summary>
Public Class LoadOption
    Public Property LoadOption As Integer
    Public Property Name As String
End Class
