Imports System.IO
Imports System.Runtime.InteropServices

Module Utils
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")>
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath As System.Text.StringBuilder) As Integer
    End Function
    Const CSIDL_COMMON_DOCUMENTS As Integer = &H2E
    Public Structure fileListEntry
        Dim created As Date
        Dim path As String
    End Structure
    Public Function FindLatestUsersFile(fileName As String, ByRef strUser As String) As String

        ' given a filename, try to find that file (or latest version of that file in multiple matches)
        ' for each USER
        ' DOES NOT SEARCH ALLUSERS PROFILE
        Dim userWithLatestFile As String = ""
        Dim fileList As ArrayList = Nothing

        Try
            Dim buf As New System.Text.StringBuilder(300)
            Dim n As Integer = SHGetFolderPath(IntPtr.Zero, CSIDL_COMMON_DOCUMENTS, IntPtr.Zero, 0, buf)

            If n <> 0 Then Return ("")

            Dim publicUserDir As String = buf.ToString

            If publicUserDir = "" Then Return ("")

            ' back off until we get up to the drive root
            ' simplest way to do this is to find the drive root with getpathroot and compare results
            While Not (Path.GetDirectoryName(publicUserDir) = Path.GetPathRoot(publicUserDir))
                ' Walks up until the parent is the drive root, e.g. C:\Users\Public\Documents
                ' becomes C:\Users, the folder holding every profile.
                publicUserDir = Path.GetDirectoryName(publicUserDir)
            End While

            ' for each user add it in
            FindAllUserFiles(fileList, publicUserDir, fileName)

            ' now find newest registration file
            Dim d As Date = Nothing
            ' With no match fileList is still Nothing, so this throws; the outer Catch then leaves
            ' the result empty.
            For Each entry In fileList
                Dim f As fileListEntry = entry
                ' d starts at Date.MinValue, and >= lets a tie go to the later entry.
                If f.created >= d Then
                    d = f.created
                    userWithLatestFile = f.path
                End If
            Next

            Try
                If userWithLatestFile <> "" Then
                    ' find just the directory part
                    strUser = userWithLatestFile.Replace(publicUserDir, "")
                    ' now find just the username part
                    If strUser.Chars(0) = "\" Then strUser = strUser.Substring(1, strUser.Length - 1)
                    Dim sep As Integer = strUser.IndexOf("\")
                    If sep > 0 Then strUser = strUser.Substring(0, sep)
                    ' This is the domain of the running process, not looked up for the file's
                    ' owner.
                    Dim userDomain As String = System.Environment.UserDomainName
                    If userDomain <> "" Then strUser = userDomain & "\" & strUser
                End If
            Catch
                ' don't return error if you can't find domain name
            End Try

        Catch ex As Exception
        End Try

        Return userWithLatestFile

    End Function
    ''' <summary>
    ''' ByRef because the list is created only on the first match; the caller sees Nothing if none.
    ''' </summary>
    Public Sub FindAllUserFiles(ByRef fileList As ArrayList, startPath As String, fileName As String)
        ' get all files with exact name FILENAME
        ' recurses directories
        Try
            Dim dir As String
            For Each dir In Directory.GetDirectories(startPath)

                ' do current folder
                Try
                    ' An unreadable folder skips only its own files; its subfolders are still
                    ' searched.
                    Dim foundFile As String
                    For Each foundFile In Directory.GetFiles(dir, fileName)
                        If fileList Is Nothing Then fileList = New ArrayList
                        Dim fileData As New fileListEntry
                        ' foundFile is already a full path from dir, so Combine returns it
                        ' unchanged.
                        fileData.path = Path.Combine(startPath, foundFile)
                        fileData.created = File.GetLastWriteTime(fileData.path)
                        fileList.Add(fileData)
                    Next
                Catch ex As Exception
                    ' do other folders
                End Try
                ' recurse directories
                FindAllUserFiles(fileList, dir, fileName)
            Next

        Catch ex As Exception
            ' not fatal if we can't find subdirs
        End Try
    End Sub

End Module
