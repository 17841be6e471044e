''' <summary>
''' Runs an external executable without a window and waits a bounded time for it, reporting whether
''' it finished on its own. ExecProcess builds the command line, polls the child and kills it when
''' time runs out.
''' </summary>
Friend Module ExecProcessManager
    Friend Function ExecProcess(ByVal sFileName As String, ByVal sMainLuaPath As String, ByVal sArguments As String) As Boolean
        Dim bExecCompleted As Boolean = True
        Dim ExeProcess As New Process
        ExeProcess.StartInfo.FileName = sFileName
        ExeProcess.StartInfo.RedirectStandardInput = False
        ExeProcess.StartInfo.RedirectStandardOutput = False
        ' The child gets a literal 1 followed by both values in double quotes. For example,
        ' C:\a.lua and x y give: 1 "C:\a.lua" "x y".
        ExeProcess.StartInfo.Arguments = "1 """ + sMainLuaPath + """ """ + sArguments + """"

        ExeProcess.StartInfo.UseShellExecute = False
        ExeProcess.StartInfo.CreateNoWindow = True


        Dim i As Integer = 0
        If ExeProcess.Start Then
            While Not ExeProcess.HasExited
                ' Up to 100 checks of 100 ms cap the wait at about 10 seconds; past that the child
                ' is killed and False is returned.
                If i >= 100 Then
                    bExecCompleted = False
                    ExeProcess.Kill()
                    Exit While
                End If
                Threading.Thread.Sleep(100)
                i += 1
            End While
        End If
        ExeProcess.Dispose()
        Return bExecCompleted

    End Function
End Module
