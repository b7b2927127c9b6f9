Imports System.Threading
Imports System.ServiceModel
Imports RenleTro.Threading
Public Class CoreClientControl : Inherits ThreadManager

#Region "Local Declarations"


    Private Const MAIN_PULSE As Integer = 100 'milliseconds between state machine pulse.

    Private Const CONNECTION_RETRY As Integer = 15000 'mS to wait before atempting to reconnect to service

    Private Const PING_INTERVAL As Integer = 5000 'mS between Hello service request messages.

    Private Const REFRESH_INTERVAL As Integer = 60000 '1 minute
    Private Const STATUS_LED_INTERVAL As Integer = 1440000 '24 minutes, 1/60th the screen saver refresh interval of 1 day.

    Private m_RetryInterval As Integer = CONNECTION_RETRY 'mS to wait before the next login attempt

    Private m_EndPointName As String = "" 'NetTcpEndpoint Alphabetical index

    Private m_Client As CoreClient = Nothing 'Service Client Object
    Private m_ActivationToken As ActivationToken 'Activation key and software version sent on every login

    Private m_CoreAuthRsp As New CoreAuthResponse(ErrorCode.CONNECTING, "")
    Private ReadOnly m_AuthLock As New Object 'guards m_CoreAuthRsp, which Login replaces
    Private m_AuthToken As String 'Authentication token for lifespan of client connection.
    Private m_LastErrCode As ErrorCode = ErrorCode.CONNECTING 'last message from the service
    Private m_LastErrMsg As String = ""

    Private m_UpTime As DateTime 'Time the last connection was established
    Private m_LastUp As Date 'last time the serivce was connected

    Private m_StationStatus As New StationStatus

#End Region

#Region "Communication Event/WaitHandlers"


    'Kill or suspend thread completely
    Private RestartEvent As New ManualResetEvent(False)

    'Suspend exchanges between service and client
    Private SoftwareLockOutEvent As New ManualResetEvent(False)

    'Send a station status refresh to the server once.
    Private StationStatusEvent As New ManualResetEvent(False)

#End Region

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event AuthenticationChanged As AuthenticationChangedDelegate

#Region "Initialization, Re-Initialization and Connection Instantiation"
    Public Sub New(EndPointName As String, SerialNumber As String, SoftwareVersion As String)
        MyBase.New()

        ' The decrypted key and software version are sent on every login.
        m_ActivationToken = New ActivationToken(DecryptSerialNumber(SerialNumber), SoftwareVersion)
        m_EndPointName = EndPointName
        m_Client = New CoreClient(m_EndPointName)

    End Sub

    Private Function DecryptSerialNumber(ByVal SerialNumber As String) As String

        Dim retVal As String = Nothing

        Try
            ' On failure the error is logged and Nothing is returned, so the activation key is
            ' Nothing.
            retVal = AES.DecryptString(Password.Get, SerialNumber)
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "010-202: CoreClient.DecrypteNonce() failure. ""{0}"". {1}", SerialNumber, ex.Message)
        End Try

        Return retVal

    End Function


    ''' <summary>
    ''' Allows this instance to be restarted, reinitialized with new configuration data.
    ''' </summary>
    ''' <param name="EndPointName"></param>
    ''' <remarks></remarks>
    Public Sub Restart(EndPointName As String, SerialNumber As String)

        m_EndPointName = EndPointName

        ' Endpoint and key take effect when ThreadMain sees RestartEvent and reconnects.
        m_ActivationToken.Key = DecryptSerialNumber(SerialNumber)

        RestartEvent.Set()

    End Sub

    ''' <summary>
    ''' Each service call checks this first and answers AUTHENTICATION_FAILURE without contacting
    ''' the service when it is False.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Connected means the channel is Opened and the last login succeeded, not just an open
            ' channel.
            If Not m_Client Is Nothing Then
                If m_Client.State = CommunicationState.Opened Then
                    Return ConfirmAuth()
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the time since the current connection to the CoreService was established.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpTime As TimeSpan
        Get
            Return DateTime.Now - m_UpTime
        End Get
    End Property

    ''' <summary>
    ''' error code of the last reply from the service. This object is for internal communication between this class and its parent. It can be ignored or disguarded by other objects and classes.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property LastErrorCode As ErrorCode
        Get
            Return m_LastErrCode
        End Get
    End Property

    ReadOnly Property LastErrorMessage As String
        Get
            Return m_LastErrMsg
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WCORE Client"
        End Get
    End Property

#End Region


#Region "Service Layer Functions (Non-static, Authenticated Sessions"

    Public Function GetOrderInformation(OrderNumber As String, ByRef reply As CoreOrderResponse) As Boolean
        reply = Nothing
        Try
            If IsConnected Then
                SyncLock m_Client
                    reply = m_Client.GetOrderInformation(m_AuthToken, OrderNumber)

                    ' A verify failure may mean the token went stale; one re-login and one retry
                    ' are made, never more.
                    If reply.ErrCode = ErrorCode.ORDER_VERIFY_FAILURE Then
                        If Login() Then reply = m_Client.GetOrderInformation(m_AuthToken, OrderNumber)
                    End If

                End SyncLock
            Else
                reply = New CoreOrderResponse(ErrorCode.AUTHENTICATION_FAILURE, "Core service is not connected.")
            End If
        Catch ex As Exception
            ' On any exception the connection is dropped and ThreadMain reconnects; reply stays
            ' Nothing and is replaced below.
            RestartEvent.Set()
        End Try

        ' Callers always get a non-Nothing reply, so they can read ErrCode and ErrMsg without a
        ' null check.
        If reply Is Nothing Then
            reply = New CoreOrderResponse(ErrorCode.UNAUTHORIZED, "Error verifying order fulfillment operation.")
        End If

        'date, order and tagid found and returned in reply object.
        Return reply.Success
    End Function

    Public Function LogOrderFulfillment(Order As GalaxyOrder, ByRef reply As CoreResponse) As Boolean
        reply = Nothing
        Try
            If IsConnected Then
                SyncLock m_Client
                    reply = m_Client.LogOrderFulfillment(m_AuthToken, Order)
                    If reply.ErrCode = ErrorCode.ORDER_FULFILL_FAILURE Then
                        ' A fulfil failure is retried once after a fresh login.
                        If Login() Then reply = m_Client.LogOrderFulfillment(m_AuthToken, Order)
                    End If
                End SyncLock
            Else
                reply = New CoreResponse(ErrorCode.AUTHENTICATION_FAILURE, "Core service is not connected.")
            End If
        Catch ex As Exception
            RestartEvent.Set()
        End Try

        If reply Is Nothing Then
            reply = New CoreResponse(ErrorCode.UNAUTHORIZED, "Error verifying order fulfillment operation.")
        End If

        'date, order and tagid found and returned in reply object.
        Return reply.Success
    End Function

    Public Function GetTagInfoByTID(TagTID As String, ByRef reply As TagInfoResponse) As Boolean
        reply = Nothing
        Try
            If IsConnected Then
                SyncLock m_Client
                    reply = m_Client.GetTagInfo(m_AuthToken, TagTID)
                    If reply.ErrCode = ErrorCode.AUTHENTICATION_FAILURE Then
                        ' Only an authentication failure triggers the single re-login and retry
                        ' here.
                        If Login() Then reply = m_Client.GetTagInfo(m_AuthToken, TagTID)
                    End If
                End SyncLock
            Else
                reply = New TagInfoResponse(ErrorCode.AUTHENTICATION_FAILURE, "Core service is not connected.")
            End If
        Catch ex As Exception
            RestartEvent.Set()
        End Try

        If reply Is Nothing Then
            ' Callers always get a non-Nothing reply after a failed lookup.
            reply = New TagInfoResponse(ErrorCode.AUTHENTICATION_FAILURE, "Error verifying order fulfillment operation.")
        End If

        'date, order and tagid found and returned in reply object.
        Return reply.Success
    End Function

    Public Sub SetStationStatus(IsEnabled As Boolean, IsRunning As Boolean)
        m_StationStatus.IsEnabled = IsEnabled
        m_StationStatus.IsRunning = IsRunning
        ' The status is stored here and sent by the worker thread, not on the caller's thread.
        StationStatusEvent.Set()
    End Sub
#End Region


    Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, IsConnected As Boolean)

    Public Delegate Sub AuthenticationChangedDelegate(sender As Object, AuthRsp As CoreAuthResponse)

    Protected Overrides Sub ThreadMain()
        m_UpTime = DateTime.Now
        m_LastUp = DateTime.Now.Add(New TimeSpan(0, -10, 0))
        Dim waitHandles() As WaitHandle = _
            {StationStatusEvent, _
            SoftwareLockOutEvent, _
            RestartEvent, _
            ThreadStopEvent}
        Dim exit_requested As Boolean = False
        Dim connected As Boolean = False
        Dim secondary_pulse As Integer = STATUS_LED_INTERVAL
        Dim tm As New Stopwatch
        ' Zero lets the first login run on the first pass instead of waiting the full retry
        ' interval.
        m_RetryInterval = 0
        tm.Start()
        Do Until exit_requested

            Try

                If ThreadStopEvent.WaitOne(0, False) Then
                    exit_requested = True
                Else

                    ' Disconnect logs out with the old client and token before a client is built
                    ' for the new endpoint; the timer restart makes the next login wait
                    ' m_RetryInterval from here.
                    If RestartEvent.WaitOne(0, False) Then
                        Disconnect()
                        RestartEvent.Reset()
                        RaiseEvent ConnectionStatusChanged(Me, False)
                        m_Client = New CoreClient(m_EndPointName) 'Initialize service client communication
                        tm = Stopwatch.StartNew
                    End If
                    If Not IsConnected Then
                        ' Only the connected-to-disconnected transition raises the event and
                        ' restarts the retry timer, so listeners hear of a drop once.
                        If connected Then
                            tm = Stopwatch.StartNew
                            RaiseEvent ConnectionStatusChanged(Me, False)
                            connected = False
                        End If

                        If tm.ElapsedMilliseconds > m_RetryInterval Then
                            'Check state of connection during idle only
                            tm.Stop()

                            SyncLock m_Client
                                Login()
                            End SyncLock

                            ' A login that produced no response leaves nothing to report, so the
                            ' timer is restarted and the attempt repeats after m_RetryInterval.
                            If m_CoreAuthRsp Is Nothing Then
                                tm = Stopwatch.StartNew
                            Else
                                'Inform application of current security level
                                RaiseEvent AuthenticationChanged(Me, m_CoreAuthRsp)

                                If Not m_CoreAuthRsp.Success Then
                                    Select Case m_CoreAuthRsp.ErrCode
                                        Case ErrorCode.EXPIRED
                                            m_RetryInterval = 600000 '10 minutes
                                        Case ErrorCode.NOT_SUBSCRIBED
                                            m_RetryInterval = 3600000 '1 hour
                                        Case ErrorCode.AUTHENTICATION_FAILURE
                                        Case ErrorCode.PAYMENT_DECLINED
                                            m_RetryInterval = 3600000 '1 hour
                                        Case ErrorCode.UNAUTHORIZED
                                            m_RetryInterval = CONNECTION_RETRY
                                    End Select
                                    tm = Stopwatch.StartNew
                                Else
                                    connected = True
                                    m_UpTime = DateTime.Now

                                    ' Setting the event makes the next pass send the current
                                    ' station status over the new session.
                                    StationStatusEvent.Set()

                                    RaiseEvent ConnectionStatusChanged(Me, True)
                                End If
                            End If
                        End If

                    Else
                        If StationStatusEvent.WaitOne(0, False) Then
                            StationStatusEvent.Reset()
                            RefreshStationStatus()
                        End If
                        ' While connected, an unsignalled wait times out after 24 minutes and
                        ' triggers a periodic status send.
                        secondary_pulse = STATUS_LED_INTERVAL

                    End If

                    ' WaitAny returns early when any of the four events is set, so a status
                    ' change, restart or stop request is handled without waiting out the interval.
                    ' While not connected the loop pulses at MAIN_PULSE, woken only by a restart or stop.
                    If WaitHandle.WaitAny(If(connected, waitHandles, {RestartEvent, ThreadStopEvent}), If(connected, secondary_pulse, MAIN_PULSE), False) = WaitHandle.WaitTimeout Then
                        If IsConnected Then
                            RefreshStationStatus()
                        End If
                    End If

                End If
            Catch ex As Exception

                Logger.Log(Logger.LogLevel.Error, "{0}", ex)

            End Try

        Loop

        Disconnect()

    End Sub

    ''' <summary>
    ''' Returns true if client is authenticated
    ''' </summary>
    ''' <returns></returns>
    Private Function ConfirmAuth() As Boolean

        ' m_CoreAuthRsp starts as a CONNECTING response, so it reads as not authenticated before
        ' the first login.
        SyncLock m_AuthLock
            Return If(m_CoreAuthRsp Is Nothing, False, m_CoreAuthRsp.Success)
        End SyncLock
    End Function

    ''' <summary>
    ''' Updates last message from Service
    ''' </summary>
    ''' <param name="LoginResponse"></param>
    ''' <remarks></remarks>
    Private Sub SetErrorCode(ByVal LoginResponse As CoreMessage)

        m_LastErrCode = LoginResponse.ErrCode
        m_LastErrMsg = LoginResponse.ErrMsg

    End Sub

    ''' <summary>
    ''' Unauthenticates and Closes the connection with the server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Disconnect()

        Try
            If Not m_Client Is Nothing Then

                If m_Client.State <> CommunicationState.Closed Then

                    ' Logout is sent only while the channel is open and the last login succeeded,
                    ' since only then is m_AuthToken valid.
                    If IsConnected Then
                        m_Client.StationLogOff(m_AuthToken)
                    End If

                    m_Client.Close()
                Else
                    m_Client.Abort()
                End If

            End If

        Catch ex As Exception
            m_Client.Abort()
            'force complete shutdown of client communication

        Finally
            ' The client is dropped on every path, so IsConnected reports False until ThreadMain
            ' builds a new one.
            m_Client = Nothing
        End Try

        m_AuthToken = Nothing

    End Sub


    ''' <summary>
    ''' Performs an authentication request and stores the resulting token in m_AuthToken
    ''' </summary>
    ''' <returns>true if the login is successful or false otherwise</returns>
    Private Function Login() As Boolean

        Dim rtnVal As Boolean = False

        Try

            ' The previous code is captured before the call so AuthenticationChanged is raised
            ' only when the code changes.
            Dim loginRspType As ErrorCode = m_CoreAuthRsp.ErrCode

            SyncLock m_AuthLock
                m_CoreAuthRsp = m_Client.AuthenticateStation(m_ActivationToken)

                rtnVal = m_CoreAuthRsp.Success

                m_AuthToken = m_CoreAuthRsp.AuthToken

                If Not loginRspType = m_CoreAuthRsp.ErrCode Then

                    RaiseEvent AuthenticationChanged(Me, m_CoreAuthRsp)

                End If

                SetErrorCode(m_CoreAuthRsp)
            End SyncLock
        Catch ex As Exception
            ' Any exception during login marks the client unauthorized and asks ThreadMain to tear
            ' down and rebuild the connection.
            m_LastErrCode = ErrorCode.UNAUTHORIZED
            m_LastErrMsg = ex.Message
            m_CoreAuthRsp = New CoreAuthResponse(m_LastErrCode, m_LastErrMsg)

            'Force new connection setup
            RestartEvent.Set()
        End Try

        Return rtnVal

    End Function


    Private Sub RefreshStationStatus()
        Try

            If ConfirmAuth() Then

                ' An authentication failure gets one re-login and one resend; any exception asks
                ' ThreadMain to rebuild the connection.
                If m_Client.SetStationStatus(m_AuthToken, m_StationStatus).ErrCode = ErrorCode.AUTHENTICATION_FAILURE Then
                    If Login() Then
                        m_Client.SetStationStatus(m_AuthToken, m_StationStatus)
                    End If
                End If
            End If
        Catch ex As Exception
            RestartEvent.Set()
        End Try
    End Sub

End Class
