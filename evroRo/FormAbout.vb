Friend Class FormAbout

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LocalizationManager.Load(Me)

        Text = LocalizationManager.GetString("About gConnectionManager")

        Dim version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("X.X.X.X", String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor))

        ' Any other language keeps the designer's logo.
        Select Case (LocalizationManager.CultureInfo.TwoLetterISOLanguageName)
            Case "ru"
                PictureBoxLogo.Image = My.Resources.logo_en
        End Select
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Close()
    End Sub

End Class
