Friend NotInheritable Class TimeZoneHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Finds the time zone with the given id. Returns False, leaving zone unchanged, when the name
    ''' is empty or names no zone of this machine.
    ''' </summary>
    Friend Shared Function ParseToTimeZoneInfo(ByVal name As String, ByRef zone As TimeZoneInfo) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        Try
            zone = TimeZoneInfo.FindSystemTimeZoneById(name.Trim)
            Return True
        Catch ex As TimeZoneNotFoundException
        Catch ex As InvalidTimeZoneException
        End Try
        Return False
    End Function
End Class
