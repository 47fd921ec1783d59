''' <summary>
''' The product code that the user entered, kept in the current user's registry.
''' </summary>
Friend NotInheritable Class DbRegRegistry
    Private Sub New()
    End Sub

    Private Const KeyName As String = "HKEY_CURRENT_USER\Software\Galtario\RealTimeToExcel"

    Friend Shared ReadOnly Property ProductCode As String
        Get
            Return CStr(Registry.GetValue(KeyName, "ProductCode", Nothing))
        End Get
    End Property

    Friend Shared Function IsCodeOK() As Boolean
        Dim code As String = ProductCode
        Return Not String.IsNullOrEmpty(code) AndAlso New PCode(code).VerifyCode()
    End Function
End Class
