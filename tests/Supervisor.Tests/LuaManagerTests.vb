''' <summary>
''' Exercises LuaManager through scripts written by RunScript, with a fresh Lua state in each test.
''' The tests cover running a file and logging a syntax error with the script name, and calling
''' global and dotted table functions with .NET arguments. Calls leave no results on the stack, even
''' when the function returns two values. A missing function or table gives False. Globals move both
''' ways only when their type matches: a refused read returns False and leaves the variable
''' unchanged. A bad callback argument is logged while the script goes on, and the callback's result
''' comes back false.
''' </summary>
Public Class LuaManagerTests
    Inherits TestEnv

    <Fact>
    Public Sub ExecFile_RunsScript_AndLogsSyntaxError()
        Assert.True(RunScript("nRan = 7"))
        Dim nRan As Integer = 0
        Assert.True(LuaManager.GetGlobVar("nRan", nRan))
        Assert.Equal(7, nRan)

        Assert.False(RunScript("nRan = = 8"))
        Assert.Contains("test.lua", LogText())
    End Sub

    <Fact>
    Public Sub ExecLuaFunction_CallsGlobalAndTableFunctions()
        Assert.True(RunScript("function Keep(b, n, d, s) kb, kn, kd, ks = b, n, d, s end" & vbLf &
                              "Tbl = {} function Tbl.Twice(n) twice = n * 2 end"))
        Assert.True(LuaManager.ExecLuaFunction("Keep", 0, {True, 3, 2.5, "x"}))
        Dim b As Boolean, n As Integer, d As Double, s As String = ""
        Assert.True(LuaManager.GetGlobVar("kb", b) AndAlso b)
        Assert.True(LuaManager.GetGlobVar("kn", n) AndAlso n = 3)
        Assert.True(LuaManager.GetGlobVar("kd", d) AndAlso d = 2.5)
        Assert.True(LuaManager.GetGlobVar("ks", s) AndAlso s = "x")
        Assert.True(LuaManager.ExecLuaFunction("Keep", 0, {CLng(4), "y"}))
        Assert.True(LuaManager.GetGlobVar("kn", s) AndAlso s = "y")

        Assert.True(LuaManager.ExecLuaFunction("Tbl.Twice", 0, {21}))
        Assert.True(LuaManager.GetGlobVar("twice", n) AndAlso n = 42)

        Assert.True(RunScript("function Ret() return 1, 2 end return 3"))
        Assert.True(LuaManager.ExecLuaFunction("Ret", 0, Nothing))
        Assert.Equal(0, LuaManager.state.GetTop())

        Assert.False(LuaManager.ExecLuaFunction("Missing", 0, Nothing))
        Assert.Contains("Fail calling function: Missing", LogText())
        Assert.False(LuaManager.ExecLuaFunction("NoTable.Twice", 0, Nothing))
    End Sub

    <Fact>
    Public Sub GlobVars_CarryEachTypeBothWays_AndRefuseAnotherType()
        Assert.True(LuaManager.SetGlobVar("gb", True))
        Assert.True(LuaManager.SetGlobVar("gn", 5))
        Assert.True(LuaManager.SetGlobVar("gd", 1.25))
        Assert.True(LuaManager.SetGlobVar("gs", "text"))
        Assert.True(RunScript("ok = gb == true and math.type(gn) == 'integer' and gn == 5 and gd == 1.25 and gs == 'text'" & vbLf &
                              "rb, rn, rd, rs = false, 9, 0.5, 'back'"))
        Dim b As Boolean = False, n As Integer, d As Double, s As String = ""
        Assert.True(LuaManager.GetGlobVar("ok", b) AndAlso b)
        Assert.True(LuaManager.GetGlobVar("rb", b) AndAlso Not b)
        Assert.True(LuaManager.GetGlobVar("rn", n) AndAlso n = 9)
        Assert.True(LuaManager.GetGlobVar("rd", d) AndAlso d = 0.5)
        Assert.True(LuaManager.GetGlobVar("rs", s) AndAlso s = "back")

        n = 1
        Assert.False(LuaManager.GetGlobVar("rs", n))
        Assert.Equal(1, n)
        Assert.False(LuaManager.GetGlobVar("rd", n))
        Assert.False(LuaManager.GetGlobVar("rn", b))
        Assert.False(LuaManager.GetGlobVar("nothing", s))
        Assert.Equal("back", s)
    End Sub

    <Fact>
    Public Sub CreateGlobTable_MakesTableScriptCanFill()
        Assert.True(LuaManager.CreateGlobTable("Shared"))
        Assert.True(RunScript("Shared.n = 4 n = Shared.n + 1"))
        Dim n As Integer
        Assert.True(LuaManager.GetGlobVar("n", n))
        Assert.Equal(5, n)
    End Sub

    <Fact>
    Public Sub Callback_MissingOrWrongArgument_IsLoggedAndScriptGoesOn()
        Assert.True(RunScript("EntOutLog() after = EntExistsDirectory(true)"))
        Assert.Contains("Lua argument 1 missing or not a string", LogText())
        Dim bAfter As Boolean = True
        Assert.True(LuaManager.GetGlobVar("after", bAfter))
        Assert.False(bAfter)
    End Sub
End Class
