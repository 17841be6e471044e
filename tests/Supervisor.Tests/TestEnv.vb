''' <summary>
''' A fresh folder for each test, with the program's log in it and a new Lua state.
''' </summary>
Public MustInherit Class TestEnv
    Protected ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "SupervisorTests", Guid.NewGuid().ToString("N"))
    Protected ReadOnly sLog As String = Path.Combine(sDir, "log.txt")

    Protected Sub New()
        Directory.CreateDirectory(sDir)
        SetLogPath(sLog)
        LuaManager.Init()
    End Sub

    Protected Function LogText() As String
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>Writes a script to the test folder and runs it as the program runs a file.</summary>
    Protected Function RunScript(ByVal sCode As String) As Boolean
        Dim sScript As String = Path.Combine(sDir, "test.lua")
        File.WriteAllText(sScript, sCode)
        Return LuaManager.ExecFile(sScript)
    End Function

    ''' <summary>A shell script made executable, for the helper programs.</summary>
    Protected Function MakeHelper(ByVal sBody As String) As String
        Dim sHelper As String = Path.Combine(sDir, "helper.sh")
        File.WriteAllText(sHelper, "#!/bin/sh" & vbLf & sBody & vbLf)
        Process.Start("chmod", "+x """ & sHelper & """").WaitForExit()
        Return sHelper
    End Function
End Class
