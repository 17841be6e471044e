''' <summary>
''' Covers startup and INI access. The first test writes DataRoot.Ini beside the test binaries,
''' pointing at a temporary root, and builds MainWindowM. It checks that Instances rises from 0 to
''' 1, the main INI comes from Config, and the old Supervisor1.txt is kept as .bak. The new log must
''' name the user with slot 1 and the version, Lua must run, and Close returns Instances to 0.
''' DataRoot.Ini lies outside the test folder, so it is deleted in Finally. The other tests check
''' that INI values written by Lua read back and missing keys give defaults, and that the double
''' reader drops a trailing ; comment and defaults on text.
''' </summary>
Public Class StartupTests
    Inherits TestEnv

    <Fact>
    Public Sub MainWindowM_ClaimsSlot_StartsLog_KeepsOldLog_AndStartsLua()
        Dim sRoot As String = Path.Combine(sDir, "root")
        Directory.CreateDirectory(Path.Combine(sRoot, "Config"))
        Directory.CreateDirectory(Path.Combine(sRoot, "Temp"))
        Dim sIni As String = Path.Combine(sRoot, "Config", "Supervisor.ini")
        File.WriteAllText(sIni, "[General]" & vbLf & "Instances=0" & vbLf)
        Dim sOldLog As String = Path.Combine(sRoot, "Temp", "Supervisor1.txt")
        File.WriteAllText(sOldLog, "earlier run")
        Dim sDataRootIni As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataRoot.Ini")
        File.WriteAllText(sDataRootIni, "[Data]" & vbLf & "DataRoot=" & sRoot & vbLf)
        Try
            Dim Model As New MainWindowM()
            Assert.Equal(1, GetPrivateProfileInt("General", "Instances", -1, sIni))
            Assert.StartsWith(Path.Combine(sRoot, "Config"), IniFile.sPath.Replace("\", "/"))
            Dim sLines As String() = File.ReadAllLines(sOldLog)
            Assert.Contains(" User " & Environment.MachineName & "\" & Environment.UserName & " (1)", sLines(0))
            Assert.Contains(" ver. ", sLines(1))
            Assert.Equal("earlier run", File.ReadAllText(sOldLog & ".bak"))
            Assert.True(RunScript("x = 1"))

            Model.Close()
            Assert.Equal(0, GetPrivateProfileInt("General", "Instances", -1, sIni))
        Finally
            File.Delete(sDataRootIni)
        End Try
    End Sub

    <Fact>
    Public Sub LuaProfileFunctions_WriteAndReadBack()
        Dim sIni As String = Path.Combine(sDir, "Supervisor.ini")
        IniFile.SetIniFile(sIni)
        Dim sFile As String = Path.Combine(sDir, "other.ini")
        LuaManager.SetGlobVar("file", sFile)
        Assert.True(RunScript("iniPath = EntGetIniFile()" & vbLf &
                              "written = EntWriteStringToIni('Axis', 'Speed', 42, file)" & vbLf &
                              "EntWriteStringToIni('Axis', 'Mode', 'fast', file)" & vbLf &
                              "mode = EntGetStringFromIni('Axis', 'Mode', 'none', file)" & vbLf &
                              "n = EntGetNumberFromIni('Axis', 'Speed', 0, file)" & vbLf &
                              "s = EntGetStringFromIni('Axis', 'Speed', 'none', file)" & vbLf &
                              "nMissing = EntGetNumberFromIni('Axis', 'Missing', 7, file)" & vbLf &
                              "sMissing = EntGetStringFromIni('Axis', 'Missing', 'none', file)"))
        Dim sValue As String = "", nValue As Integer, bValue As Boolean
        Assert.True(LuaManager.GetGlobVar("iniPath", sValue) AndAlso sValue = sIni)
        Assert.True(LuaManager.GetGlobVar("written", bValue) AndAlso bValue)
        Assert.True(LuaManager.GetGlobVar("n", nValue) AndAlso nValue = 42)
        Assert.True(LuaManager.GetGlobVar("s", sValue) AndAlso sValue = "42")
        Assert.True(LuaManager.GetGlobVar("mode", sValue) AndAlso sValue = "fast")
        Assert.True(LuaManager.GetGlobVar("nMissing", nValue) AndAlso nValue = 7)
        Assert.True(LuaManager.GetGlobVar("sMissing", sValue) AndAlso sValue = "none")
    End Sub

    <Fact>
    Public Sub GetMainPrivateProfileDouble_DropsComment_AndDefaultsOnText()
        Dim sIni As String = Path.Combine(sDir, "Supervisor.ini")
        File.WriteAllText(sIni, "[NC]" & vbLf & "Step=2.5 ; mm" & vbLf & "Word=fast" & vbLf)
        IniFile.SetIniFile(sIni)
        Assert.Equal(2.5, IniFile.GetMainPrivateProfileDouble("NC", "Step", 0))
        Assert.Equal(1.5, IniFile.GetMainPrivateProfileDouble("NC", "Word", 1.5))
    End Sub
End Class
