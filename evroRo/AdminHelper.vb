Imports System.ComponentModel
Imports System.IO
Imports System.Security.Principal

''' <summary>
''' Vista Helper class
''' </summary>
Friend NotInheritable Class AdminHelper
    ''' <summary>
    ''' Checks whether current instance of application is running as Administrator.
    ''' </summary>
    Friend Shared Function IsRunAsAdmin() As Boolean
        ' Under UAC a non-elevated process reports False here even for a member of Administrators.
        Dim principal As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Returns True, if file requires administrative privileges for writing.
    ''' </summary>
    Friend Shared Function IsAdminRequired(ByVal fileName As String) As Boolean
        ' A missing file counts as not needing admin rights.
        If Not (File.Exists(fileName)) Then Return False

        Dim stream As FileStream = Nothing

        Try
            ' Opening for read-write is the test of write access. The Finally block closes the
            ' stream even after this early Return.
            stream = File.Open(fileName, FileMode.Open, FileAccess.ReadWrite)
            Return False
        Catch ex As ArgumentException
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As NotSupportedException
        Finally
            If (Not stream Is Nothing) Then stream.Close()
        End Try

        ' Only the four caught exception types mean admin is required. Any other exception
        ' propagates to the caller.
        Return True
    End Function

    ''' <summary>
    ''' Restarts current instance of application with Administrator credentials.
    ''' </summary>
    Friend Shared Function RestartAsAdmin(ByVal arguments As String) As Boolean
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
        startInfo.UseShellExecute = True
        startInfo.WorkingDirectory = Environment.CurrentDirectory
        startInfo.FileName = Application.ExecutablePath
        startInfo.Arguments = arguments
        ' The "runas" verb works only with UseShellExecute. If the user declines the elevation
        ' prompt, a Win32Exception is raised and this returns False.
        startInfo.Verb = "runas"

        Try
            Process.Start(startInfo)
        Catch ex As Win32Exception
            Return False
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As FileNotFoundException
            Return False
        End Try

        ' The current instance exits only after the elevated process has started.
        Application.[Exit]()
        Return True
    End Function

    Private Sub New()
    End Sub
End Class
