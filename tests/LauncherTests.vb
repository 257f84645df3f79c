Imports System.Diagnostics
Imports System.IO
Imports Xunit

' Each test starts the built program as a user does: from a game folder, with RunDll32's
' stand-in on PATH and appdata and ProgramData pointing into a tree made under a temporary folder.
' One class, so the tests run one at a time: the program lets only one copy of itself run.
Public Class LauncherTests
    Private Shared ReadOnly Top As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private Shared ReadOnly Config As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
    ''' <summary>
    ''' Each name becomes a file in every cache folder MakeCache builds. The tests expect the
    ''' program to delete the first three names and keep ANKXTRASO.txt and other.sol.
    ''' </summary>
    Private Shared ReadOnly CacheNames() As String = {"ANKLANGSO.sol.bak", "ANKLANGSO_fr.sol", "ANKXTRASO.sol", "ANKXTRASO.txt", "other.sol"}

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random tree under the
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly GameFolder As String = Path.Combine(Root, "Games", "MyGame")
    Private ReadOnly PathFolder As String = Path.Combine(Root, "bin")

    Public Sub New()
        Directory.CreateDirectory(GameFolder)
        Directory.CreateDirectory(PathFolder)
        ' The built executables are copied into the tree, so a test can delete or replace its
        ' copies without touching the build output.
        File.Copy(Built("stubs", "Dofus", "Dofus.exe"), Path.Combine(GameFolder, "Dofus.exe"))
        File.Copy(Built("stubs", "RunDll32", "RunDll32.exe"), Path.Combine(PathFolder, "RunDll32.exe"))
    End Sub

    Private Shared Function Built(ByVal ParamArray parts() As String) As String
        ' Every part but the last names the project folder under Top. For example, Built("stubs",
        ' "Dofus", "Dofus.exe") gives Top\stubs\Dofus\bin\<Config>\net48\Dofus.exe.
        Dim folder As String = Path.Combine(Top, Path.Combine(parts.Take(parts.Length - 1).ToArray()))
        Return Path.Combine(folder, "bin", Config, "net48", parts.Last())
    End Function

    ' Makes <variable's folder>\Macromedia\Flash Player\#SharedObjects\AB12\localhost\site\<game>\loader.swf with the cache names.
    Private Function MakeCache(ByVal variable As String, ByVal game As String) As String
        Dim folder As String = Path.Combine(Root, variable, "Macromedia", "Flash Player", "#SharedObjects", "AB12", "localhost", "site", game, "loader.swf")
        Directory.CreateDirectory(folder)
        For Each name As String In CacheNames
            File.WriteAllText(Path.Combine(folder, name), "x")
        Next
        Return folder
    End Function

    Private Shared Function Names(ByVal folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    ' Replaces RunDll32's stand-in with one that takes a while and then says what it was given.
    Private Sub SlowRunDll32()
        Dim script As String = Path.Combine(PathFolder, "RunDll32.exe")
        ' The script keeps the .exe name so the program finds it on PATH, and the shebang line
        ' plus the executable bit let it run. The five-second sleep keeps the program busy long
        ' enough to be observed.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "sleep 5" & vbLf & "echo ""RunDll32 done: $*""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
    End Sub

    Private Function Start() As Process
        ' Running from GameFolder matters because the program starts the game from its current
        ' folder.
        Dim info As New ProcessStartInfo("mono", """" & Built("src", "DofusCacheCleaner.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = GameFolder}
        ' PathFolder goes first so its RunDll32.exe is found before any other.
        info.EnvironmentVariables("PATH") = PathFolder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        ' Mono then ignores case and backslashes in the program's paths.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' These two variables send the program's cache lookups into Root rather than the real
        ' profile.
        info.EnvironmentVariables("appdata") = Path.Combine(Root, "appdata")
        info.EnvironmentVariables("ProgramData") = Path.Combine(Root, "ProgramData")
        Return Process.Start(info)
    End Function

    ' Waits for the program to end by itself and returns what it and the programs it started printed.
    Private Shared Function Finish(ByVal program As Process) As String
        ' Reading starts before the wait so a full output pipe cannot stall the program. Programs
        ' it starts share the pipe, so reading ends only once they have ended too.
        Dim output = program.StandardOutput.ReadToEndAsync()
        Dim ended As Boolean = program.WaitForExit(30000)
        If Not ended Then program.Kill()
        Assert.True(ended AndAlso output.Wait(10000), "the program did not end by itself")
        Return output.Result
    End Function

    Private Shared Function XDoTool(ByVal args As String) As String
        ' timeout caps each xdotool call at 30 seconds, so a --sync search that never matches
        ' cannot hang the test.
        Dim info As New ProcessStartInfo("timeout", "30 xdotool " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool As Process = Process.Start(info)
            Dim text As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    <Fact>
    Public Sub StartShowsTheLauncherOnceOnly()
        SlowRunDll32()
        Dim first As Process = Start()
        ' The search waits until a window with exactly this title exists and returns its id.
        Dim window As String = XDoTool("search --sync --name ""^Vidage du cache du jeu en cours\.\.\.$""")
        Assert.NotEqual("", window)
        ' The second copy must end by itself, print nothing, and leave the first copy's one window
        ' as the only match.
        Dim second As String = Finish(Start())
        Assert.Equal("", second)
        Assert.Equal(window, XDoTool("search --name ^Vidage"))
        ' The first copy still goes on to start the game once the slow RunDll32 finishes.
        Assert.Contains("Dofus started in", Finish(first))
    End Sub

    <Fact>
    Public Sub WithoutTheGameShowsTheErrorAndCleansNothing()
        File.Delete(Path.Combine(GameFolder, "Dofus.exe"))
        Dim cache As String = MakeCache("appdata", "MyGame")
        Dim program As Process = Start()
        Dim box As String = XDoTool("search --sync --onlyvisible --name ^Erreur$")
        Assert.NotEqual("", box)
        ' The box may take a moment to take keys: press OK again until the program ends.
        For press As Integer = 1 To 10
            XDoTool("windowfocus --sync " & box & " key Return")
            If program.WaitForExit(2000) Then Exit For
        Next
        ' Empty output shows that neither RunDll32 nor the game ran.
        Assert.Equal("", Finish(program))
        Assert.Equal(CacheNames, Names(cache))
    End Sub

    <Fact>
    Public Sub ClearsTheBrowsersFilesAndWaitsForIt()
        SlowRunDll32()
        ' The program's output is its started programs' output, so the order of these lines shows
        ' RunDll32 finished before the game started.
        Dim lines() As String = Finish(Start()).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("RunDll32 done: InetCpl.cpl,ClearMyTracksByProcess 8", lines(0))
        Assert.StartsWith("Dofus started in", lines(1))
    End Sub

    <Theory, InlineData("appdata"), InlineData("ProgramData")>
    Public Sub DeletesTheGamesCacheFilesOnly(ByVal variable As String)
        ' A second game's folder under the same variable checks that only the current folder's
        ' game, MyGame, is cleaned.
        Dim mine As String = MakeCache(variable, "MyGame")
        Dim other As String = MakeCache(variable, "Other")
        Finish(Start())
        Assert.Equal({"ANKXTRASO.txt", "other.sol"}, Names(mine))
        Assert.Equal(CacheNames, Names(other))
    End Sub

    <Fact>
    Public Sub StartsTheGameFromTheCurrentFolderAndCloses()
        Dim output As String = Finish(Start())
        Assert.Contains("RunDll32 ran with: InetCpl.cpl,ClearMyTracksByProcess 8", output)
        ' The game's line must come last, with the full game folder as its current folder.
        Assert.EndsWith("Dofus started in " & GameFolder & vbLf, output)
    End Sub

    <Fact>
    Public Sub CleansAndStartsTheGameWhenRunDll32CannotBeStarted()
        File.Delete(Path.Combine(PathFolder, "RunDll32.exe"))
        Dim cache As String = MakeCache("ProgramData", "MyGame")
        ' Exact equality shows that nothing but the game printed, and the cache is still cleaned.
        Assert.Equal("Dofus started in " & GameFolder & vbLf, Finish(Start()))
        Assert.Equal({"ANKXTRASO.txt", "other.sol"}, Names(cache))
    End Sub

    <Fact>
    Public Sub StartsTheGameWhenNoCacheFolderIsThere()
        ' Only the SharedObjects level exists, with no localhost tree below it, yet the game must
        ' still start.
        Directory.CreateDirectory(Path.Combine(Root, "appdata", "Macromedia", "Flash Player", "#SharedObjects", "AB12"))
        Assert.EndsWith("Dofus started in " & GameFolder & vbLf, Finish(Start()))
    End Sub
End Class
