Imports System.ComponentModel
Imports System.Net
''' <summary>
''' Updater form: on load it fetches a version marker and compares it with the last installed one.
''' If they differ, it downloads the main executable and then any missing support files through one
''' shared WebClient, whose events drive the rest.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Every async download goes through this one client, so each DownloadFTPFile call reuses the
    ''' same completion and progress handlers and replaces the credentials set by the previous call.
    ''' </summary>
    Dim WithEvents client As New WebClient

    ''' <summary>
    ''' False while the executable is downloading. It is set True after the first successful
    ''' completion, so the next completion and any error raised after it are treated as the DLL
    ''' download.
    ''' </summary>
    Private FTPDownloadinprogress As Boolean = False
    Private _Cancel As Boolean = True

    Private Sub DownloadFTPFile(ByVal User As String, _
ByVal Passwort As String, _
ByVal RemoteFile As String, _
ByVal LocalFile As String, _
ByVal Exist As Boolean)
        ' Request Download mit Credentials vorbereiten
        Dim uriObj As New Uri(RemoteFile)
        client.Credentials = New NetworkCredential(User, Passwort)
        ' Prüfen, ob LocalFile schon vorhanden ist
        If System.IO.File.Exists(LocalFile) = True Then ' kill local file
            Kill(LocalFile)
        End If
        ' Start File Download
        client.DownloadFileAsync(uriObj, LocalFile)
    End Sub
    Private Sub client_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles client.DownloadFileCompleted
        If e.Error IsNot Nothing Then
            ' Fehlgeschlagener Download: VersionOLD.txt bleibt, damit das Update erneut angeboten wird; eine unvollständige DLL wird gelöscht, damit sie erneut geladen wird
            If FTPDownloadinprogress = False Then
                My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Version.txt")
            Else
                System.IO.File.Delete(Application.StartupPath & "\ComponentFactory.Krypton.Toolkit.DLL")
            End If
            MessageBox.Show("Download fehlgeschlagen: " & e.Error.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf FTPDownloadinprogress = False Then
            ' The executable downloaded successfully, so the new marker replaces VersionOLD.txt
            ' and the next launch compares equal. DeleteFile needs VersionOLD.txt to exist, which
            ' the read in Form1_Load already required.
            My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\VersionOLD.txt")
            My.Computer.FileSystem.MoveFile(Application.StartupPath & "\Version.txt", Application.StartupPath & "\VersionOLD.txt")
            System.Threading.Thread.Sleep(1000)
            ProgressBar1.Value = 0
            If System.IO.File.Exists(Application.StartupPath & "\ComponentFactory.Krypton.Toolkit.DLL") = False Then
                ' Starts a second async download on the same client. Its completion re-enters this
                ' handler and, because the flag is set below, skips this branch.
                DownloadFTPFile("Updateuser", "YOUR_PASSWORD", "http://updateserver.example/ComponentFactory.Krypton.Toolkit.DLL", Application.StartupPath & "\ComponentFactory.Krypton.Toolkit.DLL", True)
            End If
            If System.IO.File.Exists(Application.StartupPath & "\Icon.ico") = False Then
                ' This call is synchronous, so the form waits until the icon has been written.
                My.Computer.Network.DownloadFile("http://updateserver.example/Icon.ico", Application.StartupPath & "\Icon.ico", "Updateuser", "YOUR_OTHER_PASSWORD")
            End If
            FTPDownloadinprogress = True
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.ShowIcon = False
        ' Synchronous fetch with no progress UI, a 100000 ms timeout and overwrite enabled. It
        ' finishes before the comparison below reads the file.
        My.Computer.Network.DownloadFile("http://updateserver.example/Version.txt", Application.StartupPath & "\Version.txt", "updateuser", "YOUR_PASSWORD", False, 100000, True)
        ' Plain text comparison: any difference, even in whitespace or line endings, counts as an
        ' update. Both files must exist, or ReadAllText throws.
        If My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\Version.txt") <> My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\VersionOLD.txt") Then
            If MessageBox.Show("Es ist ein Update verfügbar! Herunterladen und alte Datei ersetzen?", "Scriptafix Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                DownloadFTPFile("updateuser", "YOUR_PASSWORD", "http://updateserver.example/Scriptafix.exe", Application.StartupPath & "\Scriptafix.exe", True)
            Else
                ' Declining leaves VersionOLD.txt untouched, so the same update is offered again
                ' on the next start.
                My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Version.txt")
                Application.Exit()
            End If
        Else
            If MessageBox.Show("Es ist kein Update verfügbar. Scriptafix starten?", "Scriptafix Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Scriptafix.exe") Then
                    Process.Start(Application.StartupPath & "\Scriptafix.exe")
                Else
                    MessageBox.Show("Scriptafix befindet sich nicht im Ordner der Application. Starten nicht möglich!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Version.txt")
            Else
                My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Version.txt")
            End If
            Application.Exit()
        End If

    End Sub

    Private Sub client_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles client.DownloadProgressChanged
        ' ProgressPercentage runs from 0 to 100. For example, 512 of 2048 bytes received gives 25.
        ' The bar's range must cover that span.
        ProgressBar1.Value = e.ProgressPercentage
        Label1.Text = e.ProgressPercentage.ToString & "% abgeschlossen"
    End Sub

End Class
