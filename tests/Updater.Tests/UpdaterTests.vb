Imports System.IO
Imports Xunit

' Runs the built Updater.exe under mono in a new install folder, against the update server's stand-in,
' and answers its message boxes with xdotool. Needs an X display: xvfb-run -a dotnet test tests/Updater.Tests
Public Class UpdaterTests
    Implements IDisposable

    Private Shared ReadOnly served As String = Directory.CreateTempSubdirectory().FullName
    Private Shared ReadOnly proxy As String = "http://127.0.0.1:" & CType(UpdateServer.Start(served, 0,
        {"updateuser:YOUR_PASSWORD", "Updateuser:YOUR_PASSWORD", "Updateuser:YOUR_OTHER_PASSWORD"}).LocalEndpoint, Net.IPEndPoint).Port
    Private ReadOnly install As String = Directory.CreateTempSubdirectory().FullName
    Private updater As Process

    Private Function InstallPath(name As String) As String
        Return Path.Combine(install, name)
    End Function

    ' Serves version offered, leaves version installed in VersionOLD.txt and starts Updater.exe.
    Private Sub Run(installed As String, offered As String)
        File.WriteAllText(Path.Combine(served, "Version.txt"), offered)
        File.WriteAllText(InstallPath("VersionOLD.txt"), installed)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Updater.exe"), InstallPath("Updater.exe"), True)
        Dim info As New ProcessStartInfo("mono", "Updater.exe") With {.WorkingDirectory = install}
        info.Environment("http_proxy") = proxy
        info.Environment("MONO_IOMAP") = "all"
        updater = Process.Start(info)
    End Sub

    ' Waits for the box with this title and presses the keys: Return is Yes or OK, Tab Return is No.
    Private Shared Sub Answer(title As String, keys As String)
        Dim xdotool = Process.Start("xdotool", $"search --sync --onlyvisible --name ""^{title}$"" windowfocus key {keys}")
        Dim answered = xdotool.WaitForExit(30000)
        If Not answered Then xdotool.Kill()
        Assert.True(answered, $"no box ""{title}""")
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean), failure As String)
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, failure)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Sub AssertExited()
        Assert.True(updater.WaitForExit(30000), "the updater did not exit")
        Assert.False(File.Exists(InstallPath("Version.txt")))
    End Sub

    Private Sub InstallProgramStandIn()
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Scriptafix.exe"), InstallPath("Scriptafix.exe"))
    End Sub

    ' Answers Yes to the update, waits for the box that tells of the failed download and ends the updater.
    Private Sub RunFailingUpdate()
        Run("1", "2")
        Answer("Scriptafix Updater", "Return")
        Answer("Fehler", "Return")
        updater.Kill()
        updater.WaitForExit()
    End Sub

    <Fact>
    Public Sub UpdateYesDownloadsProgramVersionAndCompanionFiles()
        File.WriteAllText(Path.Combine(served, "Icon.ico"), "icon")
        File.WriteAllText(InstallPath("Scriptafix.exe"), "old program")
        ' Without the new program the installed version stays, so the next start offers the update again.
        File.Delete(Path.Combine(served, "Scriptafix.exe"))
        File.Delete(Path.Combine(served, "ComponentFactory.Krypton.Toolkit.DLL"))
        RunFailingUpdate()
        Assert.Equal("1", File.ReadAllText(InstallPath("VersionOLD.txt")))
        ' A failed DLL download leaves no broken DLL behind, so a later update fetches it.
        File.WriteAllText(Path.Combine(served, "Scriptafix.exe"), "new program")
        RunFailingUpdate()
        Assert.False(File.Exists(InstallPath("ComponentFactory.Krypton.Toolkit.DLL")))

        File.WriteAllText(Path.Combine(served, "ComponentFactory.Krypton.Toolkit.DLL"), "toolkit")
        Run("1", "2")
        Answer("Scriptafix Updater", "Return")
        ' The DLL comes asynchronously and may arrive after Icon.ico, so wait until both files hold what is served.
        WaitFor(Function() File.Exists(InstallPath("ComponentFactory.Krypton.Toolkit.DLL")) AndAlso File.Exists(InstallPath("Icon.ico")) AndAlso
                    File.ReadAllText(InstallPath("ComponentFactory.Krypton.Toolkit.DLL")) = "toolkit" AndAlso File.ReadAllText(InstallPath("Icon.ico")) = "icon",
                "the companion files did not arrive")
        Assert.Equal("icon", File.ReadAllText(InstallPath("Icon.ico")))
        Assert.Equal("new program", File.ReadAllText(InstallPath("Scriptafix.exe")))
        Assert.Equal("2", File.ReadAllText(InstallPath("VersionOLD.txt")))
        Assert.False(File.Exists(InstallPath("Version.txt")))
    End Sub

    <Fact>
    Public Sub UpdateNoKeepsInstallAndExits()
        File.WriteAllText(InstallPath("Scriptafix.exe"), "old program")
        Run("1", "2")
        Answer("Scriptafix Updater", "Tab Return")
        AssertExited()
        Assert.Equal("old program", File.ReadAllText(InstallPath("Scriptafix.exe")))
        Assert.Equal("1", File.ReadAllText(InstallPath("VersionOLD.txt")))
    End Sub

    <Fact>
    Public Sub UpToDateYesStartsProgramOrShowsErrorWhenMissing()
        InstallProgramStandIn()
        Run("2", "2")
        Answer("Scriptafix Updater", "Return")
        AssertExited()
        WaitFor(Function() File.Exists(InstallPath("started.txt")), "the program was not started")

        File.Delete(InstallPath("Scriptafix.exe"))
        File.Delete(InstallPath("started.txt"))
        Run("2", "2")
        Answer("Scriptafix Updater", "Return")
        Answer("Fehler", "Return")
        AssertExited()
        Assert.False(File.Exists(InstallPath("started.txt")))
    End Sub

    <Fact>
    Public Sub UpToDateNoStartsNothingAndExits()
        InstallProgramStandIn()
        ' A Version.txt left by an interrupted run is replaced.
        File.WriteAllText(InstallPath("Version.txt"), "1")
        Run("2", "2")
        Answer("Scriptafix Updater", "Tab Return")
        AssertExited()
        Threading.Thread.Sleep(1000)
        Assert.False(File.Exists(InstallPath("started.txt")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not updater.HasExited Then updater.Kill()
        updater.WaitForExit()
        Directory.Delete(install, True)
    End Sub
End Class
