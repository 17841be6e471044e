Imports Supervisor.Plugin.Interface

Public Class HostTests
    Inherits TestEnv

    <Fact>
    Public Sub ExecProcess_RunsHelperToItsEnd_AndKillsOneThatRunsTooLong()
        Dim sDone As String = Path.Combine(sDir, "done.txt")
        ' The helper sleeps one second and then writes its arguments to done.txt, so finding the
        ' file shows that ExecProcess waited. The expected text shows it receives 1, the script
        ' name and the extra argument.
        LuaManager.SetGlobVar("helper", MakeHelper("sleep 1; echo ""$@"" > """ & sDone & """"))
        Assert.True(RunScript("ran = ExecProcess(helper, 'main.lua', 'x')"))
        Dim bRan As Boolean
        Assert.True(LuaManager.GetGlobVar("ran", bRan) AndAlso bRan)
        Assert.Equal("1 main.lua x", File.ReadAllText(sDone).Trim())

        ' With exec, the shell is replaced by a 30-second sleep, so the started process is the
        ' sleep itself.
        LuaManager.SetGlobVar("helper", MakeHelper("exec sleep 30"))
        Assert.True(RunScript("ran = ExecProcess(helper, 'main.lua', 'x')"))
        ' The read must fail, meaning ran holds no boolean after the long-running helper, rather
        ' than reading False.
        Assert.False(LuaManager.GetGlobVar("ran", bRan))
    End Sub

    <Fact>
    Public Sub EntCopyFile_CopiesFile_AndMissingSourceGivesFalse()
        Dim sFrom As String = Path.Combine(sDir, "from.txt")
        File.WriteAllText(sFrom, "data")
        LuaManager.SetGlobVar("from", sFrom)
        LuaManager.SetGlobVar("dest", Path.Combine(sDir, "to.txt"))
        LuaManager.SetGlobVar("missing", Path.Combine(sDir, "missing.txt"))
        Assert.True(RunScript("copied = EntCopyFile(from, dest) failed = EntCopyFile(missing, dest)"))
        ' bFailed starts True, so the later Assert.False proves the script stored false and the
        ' default was not simply left in place.
        Dim bCopied As Boolean, bFailed As Boolean = True
        Assert.True(LuaManager.GetGlobVar("copied", bCopied) AndAlso bCopied)
        Assert.Equal("data", File.ReadAllText(Path.Combine(sDir, "to.txt")))
        Assert.True(LuaManager.GetGlobVar("failed", bFailed))
        Assert.False(bFailed)
        ' The failed copy is also logged, with the missing source path.
        Assert.Contains("Lua_EntCopyFile from " & Path.Combine(sDir, "missing.txt"), LogText())
    End Sub

    <Fact>
    Public Sub EntExistsDirectory_TellsExistingFolderFromMissingOne()
        LuaManager.SetGlobVar("dir", sDir)
        ' dir .. '/none' names a folder under the test directory that was never created.
        Assert.True(RunScript("here = EntExistsDirectory(dir) gone = EntExistsDirectory(dir .. '/none')"))
        ' bGone starts True for the same reason as bFailed above.
        Dim bHere As Boolean, bGone As Boolean = True
        Assert.True(LuaManager.GetGlobVar("here", bHere) AndAlso bHere)
        Assert.True(LuaManager.GetGlobVar("gone", bGone))
        Assert.False(bGone)
    End Sub

    <Fact>
    Public Sub HostServices_LogProfilesAndHelpers_AsPluginCallsThem()
        Dim Host As IHost = New SupervisorFunctions()
        Assert.True(Host.PlgOutLog("from plug-in"))
        Assert.Contains("from plug-in", LogText())

        Dim sIni As String = Path.Combine(sDir, "plugin.ini")
        Assert.True(Host.PlgWritePrivateProfileString("Tool", "Length", "12.75", sIni))
        ' The same text 12.75 reads as 12 through the integer reader and as 12.75 through the
        ' double reader.
        Assert.Equal(12, Host.PlgGetPrivateProfileInt("Tool", "Length", 0, sIni))
        Assert.Equal(12.75, Host.PlgGetPrivateProfileDouble("Tool", "Length", 0, sIni))
        Dim sValue As String = ""
        ' The string reader returns the length of the value it read: 5 for "12.75".
        Assert.Equal(5, Host.PlgGetPrivateProfileString("Tool", "Length", "", sValue, sIni))
        Assert.Equal("12.75", sValue)

        Dim sDone As String = Path.Combine(sDir, "done.txt")
        ' The extra arguments are empty; the helper only creates done.txt, which is checked after
        ' the call returns.
        Assert.True(Host.PlgExecProcess(MakeHelper("touch """ & sDone & """"), "main.lua", ""))
        Assert.True(File.Exists(sDone))
    End Sub
End Class
