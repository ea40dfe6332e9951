' Declares Win32 service-control-manager calls from advapi32 and a kernel32 memory copy, together
' with the constants and structures they take. Handles travel as Integer values: the result of
' OpenSCManager feeds OpenService, CreateService and LockServiceDatabase, and each handle goes
' back to CloseServiceHandle while the lock goes to UnlockServiceDatabase. Failure actions are
' built as an SC_ACTION array copied into unmanaged memory with CopyMemory, whose address goes in
' SERVICE_FAILURE_ACTIONS.lpsaActions for ChangeServiceConfig2. g_savedService keeps one service's
' prior configuration for the whole module.
Imports System.Runtime.InteropServices

Module modAPI
    ''' <summary>
    ''' A Nothing machine name and database open the local machine's active services database; a
    ''' zero result means failure, and SetLastError lets Marshal.GetLastWin32Error report why.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenSCManagerW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
    End Function
    ''' <summary>
    ''' Returns a lock token, zero on failure, and it is that token, not the manager handle, that
    ''' UnlockServiceDatabase takes.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="LockServiceDatabase", SetLastError:=True)>
    Public Function LockServiceDatabase(ByVal hSCManager As Integer) As Integer
    End Function
    <DllImport("advapi32.dll", EntryPoint:="UnlockServiceDatabase", SetLastError:=True)>
    Public Function UnlockServiceDatabase(ByVal ScLock As Integer) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="OpenServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function OpenService(ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    End Function
    ''' <summary>
    ''' Used in two calls: first with a zero size to learn pcbBytesNeeded, then with a buffer that
    ''' large, which holds QUERY_SERVICE_CONFIG followed by the strings its fields point to.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="QueryServiceConfigW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function QueryServiceConfig(ByVal hService As Integer, ByVal lpServiceConfig As IntPtr, ByVal cbBufSize As Integer, ByRef pcbBytesNeeded As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Only marks the service for deletion; it disappears once every open handle to it is closed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="DeleteService", SetLastError:=True)>
    Public Function DeleteService(ByVal hService As Integer) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle", SetLastError:=True)>
    Public Function CloseServiceHandle(ByVal hSCObject As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Nothing for a string argument and the NO_CHANGE constants for the integer ones leave that
    ''' setting as it is; lpdwTagId is IntPtr so IntPtr.Zero can be passed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ChangeServiceConfigW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function ChangeServiceConfig(ByVal hService As Integer, ByVal dwServiceType As Integer, ByVal dwStartType As Integer, ByVal dwErrorControl As Integer,
                                        ByVal lpBinaryPathName As String, ByVal lpLoadOrderGroup As String, ByVal lpdwTagId As IntPtr, ByVal lpDependencies As String,
                                        ByVal lpServiceStartName As String, ByVal lpPassword As String, ByVal lpDisplayName As String) As Boolean
    End Function
    ''' <summary>
    ''' dwInfoLevel must be SERVICE_CONFIG_FAILURE_ACTIONS so the native side reads lpInfo as the
    ''' structure passed here.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ChangeServiceConfig2W", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function ChangeServiceConfig2(ByVal hService As Integer, ByVal dwInfoLevel As Integer, ByRef lpInfo As SERVICE_FAILURE_ACTIONS) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="CreateServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function CreateService(ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal lpDisplayName As String, ByVal dwDesiredAccess As Integer,
                                  ByVal dwServiceType As Integer, ByVal dwStartType As Integer, ByVal dwErrorControl As Integer, ByVal lpBinaryPathName As String,
                                  ByVal lpLoadOrderGroup As String, ByRef lpdwTagId As Integer, ByVal lpDependencies As String, ByVal lpServiceStartName As String,
                                  ByVal lpPassword As String) As Integer
    End Function
    ''' <summary>
    ''' Length is in bytes: each SC_ACTION is two Integers, so three actions need 24.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
    Public Sub CopyMemory(ByVal Destination As IntPtr, ByVal Source As SC_ACTION(), ByVal Length As Integer)
    End Sub

    Public Enum ServiceControlManagerType As Integer
        SC_MANAGER_ALL_ACCESS = &HF003F
    End Enum
    Public Enum ACCESS_TYPE As Integer
        SERVICE_ALL_ACCESS = &HF01FF
    End Enum
    Public Enum SC_ACTION_TYPE As Integer
        SC_ACTION_NONE = 0
        SC_ACTION_RESTART = 1
    End Enum
    Public Enum InfoLevel As Integer
        SERVICE_CONFIG_FAILURE_ACTIONS = 2
    End Enum
    Public Enum ServiceType As Integer
        SERVICE_WIN32_OWN_PROCESS = &H10
        SERVICE_INTERACTIVE_PROCESS = &H100
    End Enum
    Public Enum ServiceStartType As Integer
        ''' <summary>
        ''' As an Integer literal &amp;HFFFFFFFF is -1.
        ''' </summary>
        SERVICESTARTTYPE_NO_CHANGE = &HFFFFFFFF
    End Enum
    Public Enum ServiceErrorControl As Integer
        SERVICEERRORCONTROL_NO_CHANGE = &HFFFFFFFF
    End Enum

    ''' <summary>
    ''' Field order must match the native structure; the String fields marshal as pointers to
    ''' Unicode strings inside the QueryServiceConfig buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure QUERY_SERVICE_CONFIG
        Public dwServiceType As Integer
        Public dwStartType As Integer
        Public dwErrorControl As Integer
        Public pBinaryPathName As String
        Public pLoadOrderGroup As String
        Public dwTagId As Integer
        Public pDependencies As String
        Public pServiceStartName As String
        Public pDisplayName As String
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SERVICE_FAILURE_ACTIONS
        Public dwResetPeriod As Integer
        Public lpRebootMsg As String
        Public lpCommand As String
        Public cActions As Integer
        ''' <summary>
        ''' Holds the address of the unmanaged SC_ACTION array, with cActions giving its length.
        ''' </summary>
        Public lpsaActions As Integer
    End Structure
    ''' <summary>
    ''' Eight bytes per entry, the size CopyMemory's Length is reckoned from.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SC_ACTION
        Public SCActionType As SC_ACTION_TYPE
        Public Delay As Integer
    End Structure

    ' Passed ByRef; its default value has an empty imagePath, which tells rollback that nothing was saved.
    Public Structure SavedServiceInfoType
        Public serviceName As String
        Public displayName As String
        Public imagePath As String
        Public serviceStartName As String
        Public errorControl As Integer
        Public serviceType As Integer
        Public startType As Integer
        Public tagID As Integer
    End Structure

    Public g_savedService As SavedServiceInfoType
End Module
