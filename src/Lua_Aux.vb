Imports KeraLua

''' <summary>
''' Helpers on the Lua stack: globals for LuaManager, arguments and results for the callbacks.
''' They never raise a Lua error: a bad argument is logged and the variable keeps its default.
''' </summary>
Friend Module Lua_Aux
    ' --------------------------------------------------------------------------------
    Friend Function LuaSetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByVal bValue As Boolean) As Boolean
        ' Each setter pushes one value, and SetGlobal pops it into the named global, so the stack
        ' is left as it was found. Without a state the result is False and nothing is pushed.
        If IsNothing(Lua) Then Return False
        Lua.PushBoolean(bValue)
        Lua.SetGlobal(sName)
        Return True
    End Function
    Friend Function LuaSetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByVal nValue As Integer) As Boolean
        If IsNothing(Lua) Then Return False
        ' The value is pushed as a Lua integer rather than a float, so a script sees math.type(x)
        ' == 'integer'.
        Lua.PushInteger(nValue)
        Lua.SetGlobal(sName)
        Return True
    End Function
    Friend Function LuaSetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByVal dValue As Double) As Boolean
        If IsNothing(Lua) Then Return False
        ' PushNumber always gives a float, so a whole value such as 2 reaches Lua as 2.0.
        Lua.PushNumber(dValue)
        Lua.SetGlobal(sName)
        Return True
    End Function
    Friend Function LuaSetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByVal sValue As String) As Boolean
        If IsNothing(Lua) Then Return False
        Lua.PushString(sValue)
        Lua.SetGlobal(sName)
        Return True
    End Function
    ' --------------------------------------------------------------------------------
    ' Each read pushes the global, takes it only when its type fits, and pops it again.
    Friend Function LuaGetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByRef bValue As Boolean) As Boolean
        If IsNothing(Lua) Then Return False
        ' GetGlobal returns the type of the value it pushed. A missing global is nil and fails the
        ' check, leaving bValue untouched.
        Dim bOk As Boolean = Lua.GetGlobal(sName) = LuaType.Boolean
        If bOk Then bValue = Lua.ToBoolean(-1)
        Lua.Pop(1)
        Return bOk
    End Function
    Friend Function LuaGetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByRef nValue As Integer) As Boolean
        If IsNothing(Lua) Then Return False
        ' The integer subtype is checked here instead of the returned type: 9 passes, while a
        ' float such as 0.5 or 2.0 fails.
        Lua.GetGlobal(sName)
        Dim bOk As Boolean = Lua.IsInteger(-1)
        ' CInt narrows the 64-bit Lua integer, so a value outside the Integer range makes it throw
        ' OverflowException.
        If bOk Then nValue = CInt(Lua.ToInteger(-1))
        Lua.Pop(1)
        Return bOk
    End Function
    Friend Function LuaGetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByRef dValue As Double) As Boolean
        If IsNothing(Lua) Then Return False
        ' Any Lua number passes, integer or float, so an integer global such as 9 also reads as
        ' the Double 9.0.
        Dim bOk As Boolean = Lua.GetGlobal(sName) = LuaType.Number
        If bOk Then dValue = Lua.ToNumber(-1)
        Lua.Pop(1)
        Return bOk
    End Function
    Friend Function LuaGetGlobVar(ByVal Lua As Lua, ByVal sName As String, ByRef sValue As String) As Boolean
        If IsNothing(Lua) Then Return False
        ' Only the string type passes: a number global is refused here, even though Lua could
        ' convert it.
        Dim bOk As Boolean = Lua.GetGlobal(sName) = LuaType.String
        If bOk Then sValue = Lua.ToString(-1)
        Lua.Pop(1)
        Return bOk
    End Function
    ' --------------------------------------------------------------------------------
    Friend Function LuaCreateGlobTable(ByVal Lua As Lua, ByVal sName As String) As Boolean
        If IsNothing(Lua) Then Return False
        ' NewTable pushes an empty table, and SetGlobal pops it, replacing any earlier global of
        ' that name.
        Lua.NewTable()
        Lua.SetGlobal(sName)
        Return True
    End Function
    ' --------------------------------------------------------------------------------
    ' Required arguments of a callback: a missing or wrong-typed one is logged.
    Private Sub LuaBadParam(ByVal nIndex As Integer, ByVal sExpected As String)
        OblanorOutLog("Lua argument " & nIndex.ToString & " missing or not a " & sExpected)
    End Sub
    Friend Sub LuaCheckParam(ByVal Lua As Lua, ByVal nIndex As Integer, ByRef sValue As String)
        ' Numbers are accepted too and read as text, so an argument of 42 arrives as "42".
        If Lua.IsStringOrNumber(nIndex) Then sValue = Lua.ToString(nIndex, False) Else LuaBadParam(nIndex, "string")
    End Sub
    Friend Sub LuaCheckParam(ByVal Lua As Lua, ByVal nIndex As Integer, ByRef nValue As Integer)
        ' Only the integer subtype is accepted, so 2.5 or 2.0 is logged as a bad argument and
        ' nValue keeps its value.
        If Lua.IsInteger(nIndex) Then nValue = CInt(Lua.ToInteger(nIndex)) Else LuaBadParam(nIndex, "integer")
    End Sub
    Friend Sub LuaCheckParam(ByVal Lua As Lua, ByVal nIndex As Integer, ByRef dValue As Double)
        ' The type must be exactly number, so a numeric string such as "3" is refused here, unlike
        ' the string check, which takes numbers.
        If Lua.Type(nIndex) = LuaType.Number Then dValue = Lua.ToNumber(nIndex) Else LuaBadParam(nIndex, "number")
    End Sub
    Friend Sub LuaCheckParam(ByVal Lua As Lua, ByVal nIndex As Integer, ByRef bValue As Boolean)
        ' Truthiness is not used: nil or 0 is logged as a bad argument rather than read as False.
        If Lua.Type(nIndex) = LuaType.Boolean Then bValue = Lua.ToBoolean(nIndex) Else LuaBadParam(nIndex, "boolean")
    End Sub
    ''' <summary>
    ''' An optional argument: when it is missing or not an integer the variable keeps its default.
    ''' </summary>
    Friend Sub LuaGetParam(ByVal Lua As Lua, ByVal nIndex As Integer, ByRef nValue As Integer)
        ' Unlike LuaCheckParam, a missing or wrong argument is not logged.
        If Lua.IsInteger(nIndex) Then nValue = CInt(Lua.ToInteger(nIndex))
    End Sub
    ' --------------------------------------------------------------------------------
    Friend Sub LuaClearStack(ByVal Lua As Lua)
        ' Drops every value on the stack, so whatever is pushed next starts at index 1.
        Lua.SetTop(0)
    End Sub
    ' --------------------------------------------------------------------------------
    ' Results of a callback.
    Friend Sub LuaSetParam(ByVal Lua As Lua)
        ' Pushes nil, a single result with no value.
        Lua.PushNil()
    End Sub
    Friend Sub LuaSetParam(ByVal Lua As Lua, ByVal bValue As Boolean)
        Lua.PushBoolean(bValue)
    End Sub
    Friend Sub LuaSetParam(ByVal Lua As Lua, ByVal nValue As Integer)
        Lua.PushInteger(nValue)
    End Sub
    ''' <summary>
    ''' Nothing, such as a missing Redis key, arrives as nil.
    ''' </summary>
    Friend Sub LuaSetParam(ByVal Lua As Lua, ByVal sValue As String)
        If IsNothing(sValue) Then Lua.PushNil() Else Lua.PushString(sValue)
    End Sub
End Module
