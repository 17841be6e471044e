''' <summary>
''' Connects to a Redis server on localhost when constructed, opens the database whose index comes
''' from the DbIndex key of the INI Redis section (default argument 0), and subscribes to the
''' "Messages" channel, whose messages are only written to the log. All steps run in order inside
''' one Try, so a failure is logged and leaves the later fields Nothing. Because the subscriber is
''' assigned after the database, a non-null Subscriber means both are set, and that is what the Lua
''' Redis functions check.
''' </summary>
Friend Class RedisManager
    Private m_RedisConnection As StackExchange.Redis.ConnectionMultiplexer = Nothing
    Private m_nRedisDbIndex As Integer = 0
    Private m_RedisDb As StackExchange.Redis.IDatabase = Nothing
    Private m_Subscriber As StackExchange.Redis.ISubscriber = Nothing
    '
    ReadOnly Property RedisConnection As StackExchange.Redis.ConnectionMultiplexer
        Get
            Return m_RedisConnection
        End Get
    End Property
    ReadOnly Property nRedisDbIndex As Integer
        Get
            Return m_nRedisDbIndex
        End Get
    End Property
    ReadOnly Property RedisDb As StackExchange.Redis.IDatabase
        Get
            Return m_RedisDb
        End Get
    End Property
    ReadOnly Property Subscriber As StackExchange.Redis.ISubscriber
        Get
            Return m_Subscriber
        End Get
    End Property
    '
    Public Sub New()
        Try
            m_RedisConnection = StackExchange.Redis.ConnectionMultiplexer.Connect("localhost")
            m_nRedisDbIndex = IniFile.GetMainPrivateProfileInt(ConstIni.S_REDIS, ConstIni.K_DBINDEX, 0)
            m_RedisDb = m_RedisConnection.GetDatabase(m_nRedisDbIndex)
            m_Subscriber = m_RedisConnection.GetSubscriber()
            m_Subscriber.Subscribe("Messages", AddressOf SubscribeHandler)
        Catch ex As Exception
            OblanorOutLog("Redis connection error!! " & System.Environment.NewLine & ex.Message)
        End Try
    End Sub
    Private Sub SubscribeHandler(ByVal RedisChannel As StackExchange.Redis.RedisChannel,
                                 ByVal RedisValue As StackExchange.Redis.RedisValue)
        OblanorOutLog("Ricevuto valore " & RedisValue.ToString & " dal canale " & RedisChannel.ToString)

    End Sub
End Class
