''' <summary>
''' Builds a RedisManager from a temporary Supervisor.ini that enables Redis on database 3, checks
''' the chosen database, and round-trips a string key. It then publishes "hello" on the Messages
''' channel. The subscriber logs asynchronously, so the test polls the log every 50 ms for up to
''' five seconds. The connection is disposed in Finally, even when an assertion fails.
''' </summary>
Public Class RedisTests
    Inherits TestEnv

    <Fact>
    Public Sub RedisManager_UsesDbIndex_SetsAndGets_AndLogsMessages()
        Dim sIni As String = Path.Combine(sDir, "Supervisor.ini")
        File.WriteAllText(sIni, "[Redis]" & vbLf & "Enabled=1" & vbLf & "DbIndex=3" & vbLf)
        IniFile.SetIniFile(sIni)
        Dim Redis As New RedisManager()
        Try
            Assert.Equal(3, Redis.RedisDb.Database)
            Assert.True(Redis.RedisDb.StringSet("SupervisorTest", "value 1"))
            Assert.Equal("value 1", CStr(Redis.RedisDb.StringGet("SupervisorTest")))

            Redis.Subscriber.Publish("Messages", "hello")
            Dim sExpected As String = "Ricevuto valore hello dal canale Messages"
            Dim Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            While Not LogText().Contains(sExpected) AndAlso Watch.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(50)
            End While
            Assert.Contains(sExpected, LogText())
        Finally
            Redis.RedisConnection.Dispose()
        End Try
    End Sub
End Class
