' Runs ProjectInstaller against a throwaway profile tree built on the root of the temp drive. The
' constructor creates the tree and points PUBLIC at its Public folder; Dispose restores PUBLIC and
' deletes the tree, so xUnit's new instance per test gives every Fact a fresh tree. WriteTool
' plants the tool in a user's SFT folder with a chosen write time, and each test then calls
' Install, Rollback or OnBeforeInstall and checks the chosen account, the refusal message or the
' console text.
Imports System.Configuration.Install
Imports System.Reflection
Imports System.ServiceProcess

Public Class ProjectInstallerTests
    Implements IDisposable

    ' FindLatestUsersFile searches the folder directly under the root, so the profiles live in a
    ' top-level folder of their own, with PUBLIC inside it as on Windows.
    Private ReadOnly profiles As String = Path.Combine(Path.GetPathRoot(Path.GetTempPath()), "pelmevia-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Read before the constructor replaces PUBLIC, so Dispose can put back the value the process
    ''' started with.
    ''' </summary>
    Private ReadOnly oldPublic As String = Environment.GetEnvironmentVariable("PUBLIC")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(profiles, "Public", "Documents"))
        Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(profiles, "Public"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PUBLIC", oldPublic)
        Directory.Delete(profiles, True)
    End Sub

    Private Sub WriteTool(user As String, written As Date)
        Dim folder As String = Path.Combine(profiles, user, "SFT")
        Directory.CreateDirectory(folder)
        Dim tool As String = Path.Combine(folder, "EvveLix.exe")
        ' The file is left empty; the tests vary only the user folder it sits in and its
        ' last-write time.
        File.WriteAllText(tool, "")
        File.SetLastWriteTime(tool, written)
    End Sub

    ' The context is built as the example host builds it: Mono's InstallContext takes each argument
    ' without its leading "/".
    Private Shared Function NewInstaller() As PelmeVia.ProjectInstaller
        Dim installer As New PelmeVia.ProjectInstaller()
        installer.Context = New InstallContext(Nothing, {"LogToConsole=true", "assemblypath=" & GetType(PelmeVia.ProjectInstaller).Assembly.Location})
        Return installer
    End Function

    <Fact>
    Public Sub InstallRunsTheServiceAsTheUserWithTheNewestTool()
        WriteTool("alice", New Date(2024, 1, 1))
        ' Bob's tool is written later than alice's, so the newest-tool rule must choose bob.
        WriteTool("bob", New Date(2025, 6, 1))
        Dim installer = NewInstaller()

        installer.Install(New Hashtable())

        ' Single also fails the test if more than one ServiceProcessInstaller is present.
        Dim account As String = installer.Installers.OfType(Of ServiceProcessInstaller)().Single().Username
        Assert.Contains("bob", account)
        Assert.DoesNotContain("alice", account)
    End Sub

    <Fact>
    Public Sub InstallWithoutTheToolRefusesAndRollsBack()
        ' A profile with no SFT folder, so no copy of the tool exists anywhere in the tree.
        Directory.CreateDirectory(Path.Combine(profiles, "alice", "Documents"))
        Dim installer = NewInstaller()

        Dim refused = Assert.Throws(Of InstallException)(Sub() installer.Install(New Hashtable()))

        Assert.Contains("EvveLix", refused.Message)
        ' Rollback follows the refused Install as a host would call it, and the test fails if it
        ' throws.
        installer.Rollback(New Hashtable())
    End Sub

    <Fact>
    Public Sub BeforeInstallLogsThePreinstallLine()
        Dim installer = NewInstaller()
        Dim console As New StringWriter()
        Dim oldOut = System.Console.Out
        ' Console output is captured here and restored in Finally, so later tests write to the
        ' real console even when the invoke throws.
        System.Console.SetOut(console)
        Try
            GetType(Installer).GetMethod("OnBeforeInstall", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(installer, {New Hashtable()})
        Finally
            System.Console.SetOut(oldOut)
        End Try

        Assert.Contains("Begin Contoso preinstall tasks", console.ToString())
    End Sub
End Class
