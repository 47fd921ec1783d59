''' <summary>
''' The trial period, counted from the install date (the DataProviders folder's write time).
''' </summary>
Friend NotInheritable Class DbRegFunctions
    Private Sub New()
    End Sub

    Private Const TrialDays As Integer = 30

    Friend Shared Property InstallDate As Date = Date.Today

    Friend Shared Function GetDaysLeft() As Integer
        Return Math.Max(0, TrialDays - CInt(Date.Today.Subtract(InstallDate.Date).TotalDays))
    End Function
End Class
