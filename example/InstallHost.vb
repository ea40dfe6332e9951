Imports System.Configuration.Install
Imports System.Reflection

' Does InstallUtil's part for PelmeVia.ProjectInstaller: builds its context from the command line,
' runs Install and Commit, or Rollback when Install fails, and Uninstall for /u.
Module InstallHost
    Function Main(args As String()) As Integer
        Dim uninstall As Boolean = args.Contains("/u")
        Dim assemblyPath As String = GetType(PelmeVia.ProjectInstaller).Assembly.Location
        ' Mono's InstallContext takes each argument without its leading "/"; .NET's takes either.
        Dim contextArgs = args.Where(Function(a) a <> "/u").Select(Function(a) a.TrimStart("/"c, "-"c)).Concat({"assemblypath=" & assemblyPath})
        Dim installer As New PelmeVia.ProjectInstaller()
        installer.Context = New InstallContext(Nothing, contextArgs.ToArray())
        Dim state As New Hashtable()

        If uninstall Then
            installer.Uninstall(Nothing)
            Console.WriteLine("The uninstall has completed.")
            Return 0
        End If

        Try
            Raise(installer, "OnBeforeInstall", state)
            installer.Install(state)
            Raise(installer, "OnAfterInstall", state)
            Console.WriteLine("The install phase has completed.")
        Catch ex As Exception
            Console.WriteLine("An exception occurred during the Install phase." & vbCrLf & ex.Message)
            installer.Rollback(state)
            Console.WriteLine("The rollback phase has completed.")
            Return 1
        End Try

        installer.Commit(state)
        Console.WriteLine("The commit phase has completed.")
        Return 0
    End Function

    ' Installer.Install raises no BeforeInstall or AfterInstall under Mono; its installutil calls
    ' these protected methods by reflection, and so does this host.
    Private Sub Raise(installer As Installer, method As String, state As IDictionary)
        GetType(Installer).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(installer, {state})
    End Sub
End Module
