' Installs a Windows service through the .NET installer framework, and adds its own handling
' through the native service-control calls in modAPI. Install first requires that
' Utils.FindLatestUsersFile can locate the program's executable, and may take the service account
' from that lookup. It then stops and deletes any existing service with the same name, saving its
' configuration in g_savedService, before the base install runs. Commit sets the service's failure
' actions and starts it. Rollback undoes the base install and then recreates and starts the saved
' service.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

''' <summary>
''' RunInstaller(True) lets installer tools such as InstallUtil find this class and run it.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Monitors Contoso Secure File Transfer utility"
        Me.ServiceInstaller1.DisplayName = "Contoso Secure File Transfer Monitor"
        Me.ServiceInstaller1.ServiceName = "SFTMonitorService"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Returns Nothing when no service by this name exists, or when opening, querying or deleting
    ''' it throws or fails; otherwise it returns the configuration captured before deletion.
    ''' </summary>
    Private Function UninstallService(ByVal serviceName As String) As modAPI.SavedServiceInfoType
        Dim retBool As Boolean
        Dim bytesNeeded As Integer
        Dim sh As Integer
        Dim scm As Integer
        Dim pnt As IntPtr
        Dim size As Integer
        Dim qsc As modAPI.QUERY_SERVICE_CONFIG
        Dim ssinfo As New modAPI.SavedServiceInfoType
        Dim lock As Integer

        Dim sc As ServiceProcess.ServiceController = Nothing

        Try
            sc = New ServiceProcess.ServiceController(serviceName)
            ' The constructor does not check that the service exists; reading Status throws when
            ' it does not, and the Catch then leaves sc as Nothing.
            Dim stat As String = sc.Status
        Catch ex As Exception
            sc = Nothing
        End Try

        If (sc Is Nothing) Then
            Return Nothing
        End If

        Try
            sc.Stop()
            ' Waits at most 30 seconds for the stop; a timeout or an already stopped service lands
            ' in the Catch and deletion goes ahead anyway.
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
        Catch ex As Exception
            'may already be stopped.
        Finally
            sc.Close()
        End Try

        bytesNeeded = 0
        Try
            ' Open service manager handle.
            scm = OpenSCManager(Nothing, Nothing, modAPI.ServiceControlManagerType.SC_MANAGER_ALL_ACCESS)
            ' Lock service Database
            lock = LockServiceDatabase(scm)
            'Open Service handle.
            sh = OpenService(scm, serviceName, modAPI.ACCESS_TYPE.SERVICE_ALL_ACCESS)
            'Query the config.

            retBool = QueryServiceConfig(sh, System.IntPtr.Zero, 0, bytesNeeded)
            ' The first QueryServiceConfig call passes a zero-length buffer only to learn the
            ' required size in bytesNeeded; this allocation then holds the real query.
            pnt = Marshal.AllocHGlobal(bytesNeeded)
            retBool = QueryServiceConfig(sh, pnt, bytesNeeded, size)
            'populate the structure.
            If retBool Then
                qsc = Marshal.PtrToStructure(pnt, GetType(modAPI.QUERY_SERVICE_CONFIG))
                ssinfo = New modAPI.SavedServiceInfoType()
                With ssinfo
                    .serviceName = serviceName
                    .displayName = qsc.pDisplayName
                    .errorControl = qsc.dwErrorControl
                    .imagePath = qsc.pBinaryPathName
                    .serviceStartName = qsc.pServiceStartName
                    .serviceType = qsc.dwServiceType
                    .startType = qsc.dwStartType
                    .tagID = qsc.dwTagId
                End With
            End If

            'free up memory.
            Marshal.FreeHGlobal(pnt)
            'Now delete the service.
            If (Not modAPI.DeleteService(sh)) Then
                'The service not Deleted so don't uninstall it.
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            ' Each handle is released only if it was obtained, in reverse order of opening, and
            ' this runs even after the early Return Nothing paths.
            If (sh > 0) Then
                CloseServiceHandle(sh)
            End If
            If (lock > 0) Then
                UnlockServiceDatabase(lock)
            End If
            If (scm > 0) Then
                CloseServiceHandle(scm)
            End If
        End Try
        Return ssinfo 'successful
    End Function
    ''' <summary>
    ''' Gives the named service a restart-on-failure policy and does nothing if the service can't be
    ''' found; every error inside is ignored, so install continues without the policy.
    ''' </summary>
    Private Sub SetServiceRestartAttribtues(ByVal serviceName As String)
        Dim status As String
        Dim sc As ServiceProcess.ServiceController = Nothing

        Try
            sc = New ServiceProcess.ServiceController(serviceName)
            status = sc.Status
            sc.Close()
        Catch ex As Exception
            sc = Nothing
        End Try

        If (sc Is Nothing) Then
            Exit Sub
        End If

        Dim lock As Integer
        Dim scm As Integer
        Dim sh As Integer
        Dim retBool As Boolean

        Try

            scm = modAPI.OpenSCManager(Nothing, Nothing, modAPI.ServiceControlManagerType.SC_MANAGER_ALL_ACCESS)
            ' Lock service Database
            lock = modAPI.LockServiceDatabase(scm)
            'Open Service handle.
            sh = modAPI.OpenService(scm, serviceName, modAPI.ACCESS_TYPE.SERVICE_ALL_ACCESS)

            Dim sfail As New modAPI.SERVICE_FAILURE_ACTIONS
            ' Dim actions(2) gives three elements, so cActions below is 3.
            Dim actions(2) As modAPI.SC_ACTION
            Dim lptr As IntPtr

            ' Delay is in milliseconds, so the first two failures restart the service after 60
            ' seconds, and the third failure takes no action.
            actions(0).Delay = 60000
            actions(0).SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_RESTART

            actions(1).Delay = 60000
            actions(1).SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_RESTART

            actions(2).Delay = 60000
            actions(2).SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_NONE

            ' The reset period is in seconds: after 86400 seconds (one day) without failures, the
            ' failure count returns to zero and the first action applies again.
            sfail.dwResetPeriod = 86400
            sfail.cActions = actions.Length
            ' The action array is copied into unmanaged memory because SERVICE_FAILURE_ACTIONS
            ' refers to it by address; the block is freed once ChangeServiceConfig2 has returned.
            lptr = Marshal.AllocHGlobal(Marshal.SizeOf(actions(0)) * 3)
            modAPI.CopyMemory(lptr, actions, Marshal.SizeOf(actions(0)) * 3)
            sfail.lpsaActions = lptr.ToInt32()

            retBool = modAPI.ChangeServiceConfig2(sh, modAPI.InfoLevel.SERVICE_CONFIG_FAILURE_ACTIONS, sfail)
            Marshal.FreeHGlobal(lptr)

            ' Only on NT 5.0 does the service type also get the interactive flag; the start type
            ' and error control use the no-change values, and the remaining Nothing arguments
            ' leave those settings as they are.
            If (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 0) Then
                retBool = modAPI.ChangeServiceConfig(sh, modAPI.ServiceType.SERVICE_WIN32_OWN_PROCESS Or modAPI.ServiceType.SERVICE_INTERACTIVE_PROCESS,
                                                     modAPI.ServiceStartType.SERVICESTARTTYPE_NO_CHANGE, modAPI.ServiceErrorControl.SERVICEERRORCONTROL_NO_CHANGE,
                                                     Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Catch ex As Exception
            'shouldn't fail but not the end of the world if it doesn't
        Finally
            If (sh > 0) Then
                modAPI.CloseServiceHandle(sh)
            End If
            If (lock > 0) Then
                modAPI.UnlockServiceDatabase(lock)
            End If
            If (scm > 0) Then
                modAPI.CloseServiceHandle(scm)
            End If
        End Try
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        Try
            ' Each step has its own Try, so a failure to set the restart policy doesn't stop the
            ' start attempt, and neither can prevent MyBase.Commit.
            SetServiceRestartAttribtues(Me.ServiceInstaller1.ServiceName)
        Catch ex As Exception

        End Try

        Try
            Using sc As New System.ServiceProcess.ServiceController
                sc.ServiceName = Me.ServiceInstaller1.ServiceName
                sc.Start()
            End Using
        Catch ex As Exception
        End Try

        MyBase.Commit(savedState)
    End Sub
    ''' <summary>
    ''' Recreates the service deleted by UninstallService, using the saved name, display name,
    ''' types, image path, tag and account, and then tries to start it.
    ''' </summary>
    Private Sub RollbackServiceUninstall(ByRef savedService As modAPI.SavedServiceInfoType)
        Dim scm As Integer
        Dim lock As Integer
        Dim sh As Integer

        ' imagePath is filled only when QueryServiceConfig succeeded, so an empty value means
        ' nothing was captured and there is nothing to recreate.
        If (savedService.imagePath = "") Then
            Exit Sub
        End If

        Try

            scm = modAPI.OpenSCManager(Nothing, Nothing, modAPI.ServiceControlManagerType.SC_MANAGER_ALL_ACCESS)
            ' Lock service Database
            lock = modAPI.LockServiceDatabase(scm)
            ' Open Service handle.
            sh = modAPI.CreateService(scm, savedService.serviceName, savedService.displayName,
                                      modAPI.ACCESS_TYPE.SERVICE_ALL_ACCESS, savedService.serviceType, savedService.startType, savedService.errorControl,
                                      savedService.imagePath, "", savedService.tagID, "",
                                      savedService.serviceStartName, "")

        Catch ex As Exception
        Finally
            If (sh > 0) Then
                modAPI.CloseServiceHandle(sh)
            End If
            If (lock > 0) Then
                modAPI.UnlockServiceDatabase(lock)
            End If
            If (scm > 0) Then
                modAPI.CloseServiceHandle(scm)
            End If
        End Try

        ' Start is tried whether or not CreateService succeeded; any failure is ignored.
        Dim sc As New System.ServiceProcess.ServiceController(savedService.serviceName)
        Try
            sc.Start()
        Catch ex As Exception
        Finally
            sc.Close()
        End Try
    End Sub
    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        Dim esiLoc As String
        Dim us As String = ""

        'our service is run using SYSTEM account, but we will be identified
        'by the path of the user who installed us.
        esiLoc = Utils.FindLatestUsersFile("EvveLix.exe", us)
        ' An empty result means the executable wasn't found or couldn't be read; the thrown
        ' InstallException makes the installer stop and roll back.
        If (esiLoc = "") Then
            Throw New System.Configuration.Install.InstallException(vbCrLf + "The installer is not able to find an installation of EvveLix, or access is denied." + vbCrLf + _
                                                                            "Please install the Contoso Secure File Transfer utility, and make sure it is accessible.")
        End If

        ' The account name comes from the same lookup through the ByRef argument; if none is
        ' returned, the process installer keeps the Nothing set in InitializeComponent.
        If (us <> "") Then
            ServiceProcessInstaller1.Username = us
        End If
        ' The existing service has to be removed before MyBase.Install registers a service with
        ' the same name; what was removed is kept in g_savedService so that Rollback can restore
        ' it.
        g_savedService = UninstallService(Me.ServiceInstaller1.ServiceName)
        MyBase.Install(stateSaver)
    End Sub
    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        Try
            ' The base rollback runs first so that the newly installed service is gone before
            ' CreateService reuses its name; all errors are ignored so rollback never throws.
            MyBase.Rollback(savedState)
            RollbackServiceUninstall(g_savedService)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes a marker to the install log before the Install phase begins.
    ''' </summary>
    Private Sub ProjectInstaller_BeforeInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeInstall
        Me.Context.LogMessage("Begin Contoso preinstall tasks")
    End Sub


End Class
