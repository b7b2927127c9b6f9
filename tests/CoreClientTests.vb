Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' CoreClientControl as the program creates it (endpoint by name from App.config, encrypted serial
''' number), against the Core stand-in hosted in this process.
''' </summary>
<Collection("CoreClient")>
Public Class CoreClientTests
    Implements IDisposable

    ''' <summary>
    ''' The client looks endpoints up by name, so these two addresses have to match the ones
    ''' configured for CoreTestA and CoreTestB. Every test hosts A; only the Restart test also hosts
    ''' B.
    ''' </summary>
    Private Const AddressA As String = "net.tcp://localhost:18201/CoreService"
    Private Const AddressB As String = "net.tcp://localhost:18202/CoreService"
    ''' <summary>
    ''' This is the one TID the service answers for in these tests. The same TID with its last byte
    ''' changed to FF is used as the unknown tag.
    ''' </summary>
    Private Const KnownTID As String = "E2801105200074A10000A001"

    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so every test gets its own
    ''' service, queues and client. It calls Dispose after each test.
    ''' </summary>
    Private ReadOnly Service As New Stubs.CoreService()
    ''' <summary>
    ''' The client's event handlers fill these queues and the test thread reads them by polling, so
    ''' they must be concurrent collections.
    ''' </summary>
    Private ReadOnly AuthChanges As New ConcurrentQueue(Of ErrorCode)
    Private ReadOnly StatusChanges As New ConcurrentQueue(Of Boolean)
    Private Client As CoreClientControl

    Public Sub New()
        ' The service is already listening on A before any test starts a client.
        Service.Start(AddressA)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is disconnected first, while the service is still up, so it can log off
        ' within the 5000 ms wait. Subscribed is a Shared flag, so it is reset here; otherwise its
        ' value would carry into the next test. Tests in the same xUnit collection run one at a
        ' time.
        If Client IsNot Nothing Then Client.Disconnect(5000)
        Service.Stop()
        Stubs.CoreService.Subscribed = False
    End Sub

    ''' <summary>The station's serial number as shipped: AES-256-CBC, key SHA-256 of the password, IV first.</summary>
    Private Shared Function EncryptSerial(Serial As String, Password As String) As String
        ' The key is the 32-byte SHA-256 hash of the password, which makes this AES-256. A new
        ' random IV is made on each call, so the same serial gives a different text each time. The
        ' 16-byte IV goes in front of the ciphertext so a decryptor can split it off.
        Using alg = Aes.Create(), sha = SHA256.Create()
            alg.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Password))
            alg.GenerateIV()
            Dim plain = Encoding.UTF8.GetBytes(Serial)
            Using enc = alg.CreateEncryptor()
                Return Convert.ToBase64String(alg.IV.Concat(enc.TransformFinalBlock(plain, 0, plain.Length)).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks the condition every 50 ms. It returns True as soon as the condition holds and False
    ''' once more than Timeout_ms has passed. The caller's Assert.True then reports the failure.
    ''' With the default 10000 ms that is roughly 200 checks.
    ''' </summary>
    Private Shared Function Eventually(Condition As Func(Of Boolean), Optional Timeout_ms As Integer = 10000) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until Condition()
            If sw.ElapsedMilliseconds > Timeout_ms Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>Starts the client on endpoint CoreTestA with the given serial number.</summary>
    Private Sub StartClient(Subscribed As Boolean, SerialNumber As String)
        ' The service reads this flag when the client logs in, and the login happens inside
        ' Connect, so the flag must be set first.
        Stubs.CoreService.Subscribed = Subscribed
        ' The Subscribed test checks that the "1.2.3" passed here arrives at the service as the
        ' login's SoftwareVersion.
        Client = New CoreClientControl("CoreTestA", SerialNumber, "1.2.3")
        ' Both handlers are attached before Connect so the first authentication and status events
        ' are not missed.
        AddHandler Client.AuthenticationChanged, Sub(sender, rsp) AuthChanges.Enqueue(rsp.ErrCode)
        AddHandler Client.ConnectionStatusChanged, Sub(sender, connected) StatusChanges.Enqueue(connected)
        Client.Connect()
    End Sub

    Private Sub StartClient(Subscribed As Boolean)
        ' The serial is encrypted under the password from Password.Get. The login tests expect the
        ' service to receive it back as SN-1001, which the client can only send if it decrypts the
        ' serial with that same password.
        StartClient(Subscribed, EncryptSerial("SN-1001", RenleTro.Password.Get()))
        ' Connected, and idle once the station status that follows each login has arrived.
        If Subscribed Then Assert.True(Eventually(Function() StatusChanges.Contains(True) AndAlso Service.StatusReports.Count > 0))
    End Sub

    <Fact>
    Public Sub Unsubscribed_StationStaysOffline()
        ' With Subscribed False the service refuses the login. Each call below then fails inside
        ' the client, with the "not connected" message, instead of reaching the service.
        StartClient(False)
        Assert.True(Eventually(Function() AuthChanges.Contains(ErrorCode.NOT_SUBSCRIBED)))
        Assert.False(Client.IsConnected)
        Dim tagReply As TagInfoResponse = Nothing, orderReply As CoreOrderResponse = Nothing, fulfilReply As CoreResponse = Nothing
        Assert.False(Client.GetTagInfoByTID(KnownTID, tagReply))
        Assert.False(Client.GetOrderInformation("5001", orderReply))
        Assert.False(Client.LogOrderFulfillment(New GalaxyOrder With {.CustOrderNumber = 5001}, fulfilReply))
        ' This loop only works if each call fills its reply even when it returns False. If a reply
        ' were left as Nothing, reading ErrCode would throw.
        For Each reply As CoreMessage In {tagReply, orderReply, fulfilReply}
            Assert.Equal(ErrorCode.AUTHENTICATION_FAILURE, reply.ErrCode)
            Assert.Equal("Core service is not connected.", reply.ErrMsg)
        Next
        ' The client must never report itself connected after a refused login.
        Assert.DoesNotContain(True, StatusChanges)
    End Sub

    <Fact>
    Public Sub Subscribed_StationLogsInWithDecryptedSerial()
        StartClient(True)
        ' No polling is needed here, because StartClient(True) has already waited for the
        ' connection and the first status report.
        Assert.Contains(ErrorCode.OK, AuthChanges)
        Assert.True(Client.IsConnected)
        ' Single also proves that connecting logs in exactly once.
        Dim login = Service.Logins.Single()
        Assert.Equal("SN-1001", login.Key)
        Assert.Equal("1.2.3", login.SoftwareVersion)
    End Sub

    <Fact>
    Public Sub Disconnect_LogsTheStationOff()
        StartClient(True)
        Assert.True(Client.Disconnect(5000))
        ' The log-off is keyed by the decrypted serial, the same key the login used.
        Assert.Equal("SN-1001", Service.LogOffs.Single().Key)
    End Sub

    <Fact>
    Public Sub TagLookup_KnownAndUnknownTID()
        StartClient(True)
        Dim reply As TagInfoResponse = Nothing
        Assert.True(Client.GetTagInfoByTID(KnownTID, reply))
        Dim row = reply.TagList.Single()
        Assert.Equal(KnownTID, row.TagTID)
        Assert.Equal("3074257BF7194E4000001A85", row.EPCData)
        Assert.Equal(5001, row.CustOrderNumber)
        Assert.Equal("80614141123458", row.RFUPC)
        ' The same reply variable is reused, so this call overwrites it. An unknown TID gives
        ' False with ERROR_SENTINEL.
        Assert.False(Client.GetTagInfoByTID("E2801105200074A10000A0FF", reply))
        Assert.Equal(ErrorCode.ERROR_SENTINEL, reply.ErrCode)
    End Sub

    <Fact>
    Public Sub OrderLookup_KnownOrder()
        StartClient(True)
        Dim reply As CoreOrderResponse = Nothing
        Assert.True(Client.GetOrderInformation("5001", reply))
        Assert.Equal("5001", reply.Order.OrderNumber)
        ' ItemUPC is a number, so the leading zeros of GTIN 00614141123469 are gone: 614141123469.
        Assert.Equal({80614141123458UL, 614141123469UL}, reply.Order.ItemList.Select(Function(i) i.ItemUPC))
    End Sub

    <Fact>
    Public Sub Fulfilment_ReachesTheService()
        StartClient(True)
        Dim order As New GalaxyOrder With {.CustOrderNumber = 5001, .PickListNumber = 7001}
        ' Both items carry only EPC and TID strings. The service side must decode the GTIN from
        ' the EPC, which is what the GTINVal check below confirms.
        order.ItemList.Add(New TagObservation(Date.Now, "3074257BF7194E4000001A85", KnownTID, "STATION-01", 1, 1, 7001, "SLV-812345", TagObservation.ObservationType.Visibility))
        order.ItemList.Add(New TagObservation(Date.Now, "3074257BF40C0E80000003E9", "E2016A8D78B29538D977E9A8", "STATION-01", 1, 1, 7001, "SLV-012346", TagObservation.ObservationType.Visibility))
        Dim reply As CoreResponse = Nothing
        Assert.True(Client.LogOrderFulfillment(order, reply))
        Dim kept = Service.Fulfillments.Single()
        Assert.Equal(5001, kept.CustOrderNumber)
        Assert.Equal({KnownTID, "E2016A8D78B29538D977E9A8"}, kept.ItemList.Select(Function(t) t.TagTID))
        ' GTINVal is computed from the EPC data. For the second tag, its EPC must have survived
        ' the call and decoded to 614141123469.
        Assert.Equal(614141123469UL, kept.ItemList(1).GTINVal)
    End Sub

    <Fact>
    Public Sub StationStatus_ReachesTheService()
        StartClient(True)
        Client.SetStationStatus(True, True)
        ' SetStationStatus returns before the report arrives, so the assert polls. ToArray takes a
        ' snapshot of the reports, since more can arrive during the query.
        Assert.True(Eventually(Function() Service.StatusReports.ToArray().Any(Function(s) s.IsEnabled AndAlso s.IsRunning)))
    End Sub

    <Fact>
    Public Sub Reconnect_AfterTheServiceCameBack()
        StartClient(True)
        Thread.Sleep(500) ' the client now idles in its long wait: only the failed call tells it
        ' From here on, the failed call is the only thing that tells the client the service is
        ' gone. The test expects a False status event after it.
        Service.Stop()
        Dim reply As TagInfoResponse = Nothing
        Assert.False(Client.GetTagInfoByTID(KnownTID, reply))
        Assert.True(Eventually(Function() StatusChanges.Contains(False)))
        ' Drains the queue so that the check after the one-second wait sees only status events
        ' raised while the service is down.
        While StatusChanges.TryDequeue(Nothing)
        End While
        Thread.Sleep(1000)
        Assert.DoesNotContain(True, StatusChanges)
        Assert.False(Client.IsConnected)
        Service.Start(AddressA)
        ' After the service restarts, the client is given up to 20 s to reconnect by itself and
        ' raise a True status.
        Assert.True(Eventually(Function() StatusChanges.Contains(True) AndAlso Client.IsConnected, 20000))
        Assert.True(Client.GetTagInfoByTID(KnownTID, reply))
    End Sub

    <Fact>
    Public Sub Restart_ConnectsToTheOtherEndpoint()
        ' The Try/Finally makes sure this second service stops even if an assert fails, because
        ' Dispose only stops the first one.
        Dim other As New Stubs.CoreService()
        other.Start(AddressB)
        Try
            StartClient(True)
            ' Removes the True event from the first connection, so the wait below can only be
            ' satisfied by the new connection on B.
            While StatusChanges.TryDequeue(Nothing)
            End While
            Client.Restart("CoreTestB", EncryptSerial("SN-1002", RenleTro.Password.Get()))
            Assert.True(Eventually(Function() StatusChanges.Contains(True)))
            ' Restart logs the old serial off A and then logs the new serial in on B.
            Assert.Equal("SN-1001", Service.LogOffs.Single().Key)
            Assert.Equal("SN-1002", other.Logins.Single().Key)
        Finally
            other.Stop()
        End Try
    End Sub

    ''' <summary>A service that no longer knows the token gets one re-login, and the call goes through.</summary>
    <Theory>
    <InlineData("tag")>
    <InlineData("status")>
    Public Sub ForgottenToken_OneReloginAndRetry(Kind As String)
        StartClient(True)
        ' The service forgets every session token, so the next call is made with a token it no
        ' longer accepts.
        Service.DropSessions()
        If Kind = "tag" Then
            Dim reply As TagInfoResponse = Nothing
            Assert.True(Client.GetTagInfoByTID(KnownTID, reply))
        Else
            Client.SetStationStatus(True, False)
            Assert.True(Eventually(Function() Service.StatusReports.ToArray().Any(Function(s) s.IsEnabled AndAlso Not s.IsRunning)))
        End If
        ' Two logins means the first one plus exactly one re-login.
        Assert.Equal(2, Service.Logins.Count)
    End Sub

    ''' <summary>An order the service refuses gets one re-login and one retry, never more.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UnknownOrder_OneReloginThenFalse(Fulfil As Boolean)
        StartClient(True)
        If Fulfil Then
            Dim reply As CoreResponse = Nothing
            Assert.False(Client.LogOrderFulfillment(New GalaxyOrder With {.CustOrderNumber = 9999}, reply))
            Assert.Equal(ErrorCode.ORDER_FULFILL_FAILURE, reply.ErrCode)
        Else
            Dim reply As CoreOrderResponse = Nothing
            Assert.False(Client.GetOrderInformation("9999", reply))
            Assert.Equal(ErrorCode.ORDER_VERIFY_FAILURE, reply.ErrCode)
        End If
        ' The refusal costs one re-login and one retry, and then the call returns False. It does
        ' not count as a lost connection, so the client stays connected.
        Assert.Equal(2, Service.Logins.Count)
        Assert.True(Client.IsConnected)
    End Sub

    ''' <summary>A serial number that does not decrypt gives no key, and the service refuses the login.</summary>
    <Fact>
    Public Sub SerialNotEncrypted_IsRefused()
        StartClient(True, "SN-1001")
        Assert.True(Eventually(Function() AuthChanges.Contains(ErrorCode.AUTHENTICATION_FAILURE)))
        ' The login still reaches the service, but with no key.
        Assert.Null(Service.Logins(0).Key)
        Assert.False(Client.IsConnected)
    End Sub

End Class
