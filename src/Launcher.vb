' Clears browser data through RunDll32 and deletes matching Flash shared-object files kept for the
' current folder's name, then starts Dofus.exe and closes the form. Launcher_Load checks that the
' game exists before starting the background worker. myWorker_DoWork does each step in order on
' the worker thread, so the deletions finish before the game is launched. GetName_OfPath supplies
' both the folder-name segment and each cache file's bare name.
Imports System.IO
Imports System.Diagnostics

Public Class Launcher
    ''' <summary>
    ''' Used as a directory name inside each shared-object path, not as a file name.
    ''' </summary>
    Dim loaderFolderName As String = "loader.swf"

    ''' <summary>
    ''' A file is deleted only if its name contains one of these two markers and also contains
    ''' ExtCacheFiles anywhere in the name.
    ''' </summary>
    Dim ConstantAKCache As String = "ANKXTRASO"
    Dim ConstantAKLang As String = "ANKLANGSO"
    Dim ExtCacheFiles As String = ".sol"

    Private Sub Launcher_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The relative path resolves against the current directory, the same one
        ' Shell("Dofus.exe") uses at the end of DoWork.
        If (File.Exists("Dofus.exe") = False) Then
            MsgBox("Dofus n'est pas installé ou est introuvable, " & vbCrLf & "impossible de continuer.", MsgBoxStyle.Critical, "Erreur")
            Me.Close()
            Exit Sub
        End If
        Me.myWorker.RunWorkerAsync()
    End Sub


    ''' <summary>
    ''' Returns the segment before the last one: "C:\Games\Dofus" gives "Games", and "C:\" splits
    ''' into "C:" and "" and gives "C:". A path with no separator is returned whole.
    ''' </summary>
    Private Function GetProgramFiles_Name() As String
        Dim FoldersName() As String
        Dim CurrentPath As String = System.Environment.CurrentDirectory
        If CurrentPath.Contains("/") Then
            FoldersName = CurrentPath.Split("/")
            Return FoldersName(FoldersName.Length - 2)
        ElseIf CurrentPath.Contains("\") Then
            FoldersName = CurrentPath.Split("\")
            Return FoldersName(FoldersName.Length - 2)
        End If
        Return CurrentPath
    End Function

    ''' <summary>
    ''' Returns the text after the last separator, so "C:\Games\Dofus" gives "Dofus". A trailing
    ''' separator gives "". "/" is tested before "\".
    ''' </summary>
    Private Function GetName_OfPath(ByVal CurrentPath As String) As String
        Dim FoldersName() As String
        If (CurrentPath.Contains("/")) Then
            FoldersName = CurrentPath.Split("/")
            Return FoldersName(FoldersName.Length - 1)
        ElseIf CurrentPath.Contains("\") Then
            FoldersName = CurrentPath.Split("\")
            Return FoldersName(FoldersName.Length - 1)
        End If
        Return CurrentPath
    End Function

    Private Sub myWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles myWorker.DoWork
        Try
            ' Shell returns the new process id, which is used to track that process. Any failure
            ' in starting or tracking it is swallowed, so the cache cleanup still runs.
            Dim ClGUI As Process = System.Diagnostics.Process.GetProcessById(Shell("RunDll32.exe InetCpl.cpl,ClearMyTracksByProcess 8"))
            ' Blocks the worker until RunDll32 has exited, so its work finishes before any files
            ' are deleted.
            While ClGUI.HasExited = False
                If ClGUI.HasExited Then Exit While
            End While
        Catch
        End Try

        ' Expected layout is <storage>\localhost\<any>\<current folder name>\loader.swf\<files>.
        Dim currentFolder As String = System.Environment.GetEnvironmentVariable("appdata") & "\Macromedia\Flash Player\#SharedObjects"

        If (My.Computer.FileSystem.DirectoryExists(currentFolder)) Then
            Dim scaningFolder As String

            For Each storageFolder As String In My.Computer.FileSystem.GetDirectories(currentFolder)
                scaningFolder = storageFolder & "\localhost"
                If (My.Computer.FileSystem.DirectoryExists(scaningFolder)) Then

                    Dim DofusTempCacheFolder As String
                    Dim CacheFileName As String

                    For Each randomcachefolder As String In My.Computer.FileSystem.GetDirectories(scaningFolder)
                        DofusTempCacheFolder = randomcachefolder & "\" & GetName_OfPath(System.Environment.CurrentDirectory) & "\" & loaderFolderName
                        If (My.Computer.FileSystem.DirectoryExists(DofusTempCacheFolder)) Then
                            ' Delete ALL DofusCacheFiles '
                            For Each CacheFile As String In My.Computer.FileSystem.GetFiles(DofusTempCacheFolder)
                                CacheFileName = GetName_OfPath(CacheFile)
                                If (CacheFileName.Contains(ConstantAKCache) Or CacheFileName.Contains(ConstantAKLang)) And CacheFileName.Contains(ExtCacheFiles) Then File.Delete(CacheFile)
                            Next
                        End If
                    Next
                End If
            Next
        End If

        ' The same scan is repeated under ProgramData for machine-wide shared objects.
        currentFolder = System.Environment.GetEnvironmentVariable("ProgramData") & "\Macromedia\Flash Player\#SharedObjects"

        If (My.Computer.FileSystem.DirectoryExists(currentFolder)) Then
            Dim scaningFolder As String

            For Each storageFolder As String In My.Computer.FileSystem.GetDirectories(currentFolder)
                scaningFolder = storageFolder & "\localhost"
                If (My.Computer.FileSystem.DirectoryExists(scaningFolder)) Then
                    Dim DofusTempCacheFolder As String
                    Dim CacheFileName As String

                    For Each randomcachefolder As String In My.Computer.FileSystem.GetDirectories(scaningFolder)
                        DofusTempCacheFolder = randomcachefolder & "\" & GetName_OfPath(System.Environment.CurrentDirectory) & "\" & loaderFolderName
                        If (My.Computer.FileSystem.DirectoryExists(DofusTempCacheFolder)) Then
                            ' Delete ALL DofusCacheFiles '
                            For Each CacheFile As String In My.Computer.FileSystem.GetFiles(DofusTempCacheFolder)
                                CacheFileName = GetName_OfPath(CacheFile)
                                If (CacheFileName.Contains(ConstantAKCache) Or CacheFileName.Contains(ConstantAKLang)) And CacheFileName.Contains(ExtCacheFiles) Then File.Delete(CacheFile)
                            Next
                        End If
                    Next
                End If
            Next
        End If

        ' Starts without waiting. The launcher closes right after.
        Shell("Dofus.exe")
        ' DoWork runs on the worker's thread: the form is closed on its own (UI) thread.
        Me.Invoke(New MethodInvoker(AddressOf Me.Close))
    End Sub
End Class
