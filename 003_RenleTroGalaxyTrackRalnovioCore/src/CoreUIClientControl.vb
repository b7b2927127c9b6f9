' Keeps a duplex WCF client connection alive on the background thread supplied by ThreadManager,
' and exposes service calls that swallow exceptions and return fallback values. ThreadMain loops
' until ShutdownEvent is signaled. On each pass it pings to open the channel, raises
' ConnectionStatusChanged on transitions, and calls DoWork when _DoWorkEvent wakes it.
' DisconnectServer tears the client down, clears _HostedCoreUIClient and sets _ConnectedEvent,
' which the loop takes as the cue to build a fresh CoreUIClient. The public calls and the loop
' share _HostedCoreUIClient, which is Nothing between a disconnect and the next loop pass.
Imports System.ServiceModel
Imports RenleTro.GS1
Imports System.Threading

Public Class CoreUIClientControl
    Inherits RenleTro.Threading.ThreadManager


    Private _EndPointName As String = "NetTcpBinding_ICoreUI"
    Private Const CONST_CONNECT_TIMEOUT As Integer = 15000
    Private Const CONST_RETRY_TIMEOUT As Integer = 5000
    ''' <summary>
    ''' 60 * 60 * 1000 = 3,600,000 ms, one hour.
    ''' </summary>
    Private Const CONST_UPDATE_STATUSES_INTERVAL As Integer = (60 * 60 * 1000)
    ''' <summary>
    ''' 24 * 3,600,000 = 86,400,000 ms, one day.
    ''' </summary>
    Private Const CONST_UPDATE_STATIONS_INTERVAL As Integer = (24 * CONST_UPDATE_STATUSES_INTERVAL)
    Private _StatusCheckInterval As Integer = 1000
    ''' <summary>
    ''' DisconnectServer sets this; the loop reads it as a request to rebuild the client, not as a
    ''' sign of being connected.
    ''' </summary>
    Private _ConnectedEvent As New ManualResetEvent(False)
    Private _ConnectEvent As New ManualResetEvent(False)
    Private _DoWorkEvent As New ManualResetEvent(False)
    ''' <summary>
    ''' The same callback context is handed to every CoreUIClient built here and on each reconnect.
    ''' </summary>
    Private _CoreUICallbackHandler As New InstanceContext(New CoreUICallbackHandler)
    Private _EndPointURI As Uri
    Private _HostedCoreUIClient As CoreUIClient
    Private _URICode As String
    Private _CurrentStation As StationMaster
    Private _LastError As ErrorCode = ErrorCode.None
    Private _LastErrorMessage As String = ""
    Private _LastUpdatedStations As DateTime
    Private _LastUpdatedServiceStatus As DateTime

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal IsConnected As Boolean)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' The client is only constructed here; WCF opens the channel on its first call, which is the
    ''' ping in ThreadMain.
    ''' </summary>
    Public Sub New(ByVal EndPointName As String)
        _EndPointName = EndPointName
        _HostedCoreUIClient = New CoreUIClient(_CoreUICallbackHandler, _EndPointName)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Ralnovio Core UI Client Control"
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Only the Opened state counts, so Created, Faulted, Closed or a cleared client all
            ' read as disconnected.
            If _HostedCoreUIClient IsNot Nothing Then
                Return _HostedCoreUIClient.State = ServiceModel.CommunicationState.Opened
            Else
                Return False
            End If
        End Get
    End Property

    Protected Sub Connect()

    End Sub

    ''' <summary>
    ''' Returns an empty list, never Nothing, when disconnected or when the call throws.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)

        Try
            If IsConnected Then
                Return _HostedCoreUIClient.GetStations()
            End If
        Catch ex As Exception
        End Try
        Return New List(Of StationInfo)


    End Function

    Public Sub UpdateStationList()
        Try
            If IsConnected Then
                Dim x = _HostedCoreUIClient.UpdateStationList()
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Unlike GetAllStations, this falls back to Nothing.
    ''' </summary>
    Public Function GetServiceStatuses() As List(Of ServiceStatus)
        Try
            If IsConnected Then
                Return _HostedCoreUIClient.GetServiceStatuses()
            End If
        Catch ex As Exception

        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Falls back to True when disconnected or on an exception, so True does not show the service
    ''' applied the level.
    ''' </summary>
    Public Function SetLoggerLevel(Level As Logger.LogLevel) As Boolean
        Try
            If IsConnected Then
                Return _HostedCoreUIClient.SetLogLevel(Level)
            End If
        Catch ex As Exception
        End Try

        Return True

    End Function


#Region "Thread Execution Start Here"


    Protected Overrides Sub ThreadMain()
        _LastUpdatedStations = DateTime.Now
        _LastUpdatedServiceStatus = MyBase.CalculateNextExecutionTime(DateTime.Now, New TimeSpan(1, 0, 0))


        ' Order matters: WaitAny returns 0 only for _DoWorkEvent, which is the only index that
        ' triggers DoWork.
        Dim localWaitHandleArray() As WaitHandle = {_DoWorkEvent, _ConnectedEvent, ShutdownEvent}
        Dim HasQuit As Boolean = False
        ' This local shadows the property; it holds the last state reported through the event,
        ' while Me.IsConnected reads the live channel.
        Dim IsConnected As Boolean = False
        Dim LastTimeOut As Integer = CONST_CONNECT_TIMEOUT
        Dim lastCheck As New Stopwatch
        ' With the interval at 0, any pass whose stopwatch shows more than 0 ms pings, so the
        ' WaitAny timeout paces the retries.
        _StatusCheckInterval = 0
        lastCheck.Start()

        Do
            Try
                If ShutdownEvent.WaitOne(0, False) Then
                    ' ManagerShutdown
                    HasQuit = True
                Else
                    ' This is also set after a failed ping, so a broken client is always replaced
                    ' on the following pass.
                    If _ConnectedEvent.WaitOne(0, False) Then
                        ' Disconnect
                        DisconnectServer()
                        Dim x = _ConnectedEvent.Reset()
                        RaiseEvent ConnectionStatusChanged(Me, False)
                        ' Reconnect
                        _HostedCoreUIClient = New CoreUIClient(_CoreUICallbackHandler, _EndPointName)
                        lastCheck = Stopwatch.StartNew()
                    End If

                    If Not Me.IsConnected Then
                        ' A channel that dropped after being reported as up raises a single False
                        ' event here.
                        If IsConnected Then
                            lastCheck = Stopwatch.StartNew()
                            RaiseEvent ConnectionStatusChanged(Me, False)
                            IsConnected = False
                        End If

                        If lastCheck.ElapsedMilliseconds > _StatusCheckInterval Then
                            ' It is time to ping
                            lastCheck.Reset()

                            ' A failed ping calls DisconnectServer, which sets _ConnectedEvent, so
                            ' WaitAny returns at once and the next pass rebuilds the client.
                            If Not PingServer() Then
                                lastCheck = Stopwatch.StartNew()

                            Else
                                IsConnected = True
                                ' Raise an event for the parent that we have successfully connected
                                RaiseEvent ConnectionStatusChanged(Me, True)
                            End If
                        End If
                    Else

                        ' The wait starts at 15000 ms and stays at 5000 ms for the rest of the
                        ' thread once a connection has been seen.
                        LastTimeOut = 5000
                    End If

                    ' A timeout, index 1 or index 2 does nothing here; shutdown is picked up at
                    ' the top of the next pass.
                    If WaitHandle.WaitAny(localWaitHandleArray, LastTimeOut, False) = 0 Then
                        If Me.IsConnected Then
                            Dim result As String = _HostedCoreUIClient.DoWork()
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and the loop continues, so only ShutdownEvent ends the
                ' thread.
                Logger.Log(Logger.LogLevel.Critical, CONST_EXCEPTION, ex)
            End Try
        Loop Until HasQuit

        DisconnectServer()

    End Sub

    Private Function PingServer() As Boolean
        Try
            _HostedCoreUIClient.Ping()
            Return True
        Catch ex As Exception
            DisconnectServer()
        End Try

        Return False

    End Function

    Private Sub DisconnectServer()
        Try

            If _HostedCoreUIClient IsNot Nothing Then
                If _HostedCoreUIClient.State <> ServiceModel.CommunicationState.Closed Then
                    ' This is the class property, not ThreadMain's local: Close runs only on an
                    ' Opened channel, and Abort always follows.
                    If IsConnected Then
                        _HostedCoreUIClient.Close()
                    End If
                    _HostedCoreUIClient.Abort()

                Else
                    _HostedCoreUIClient.Abort()

                End If
            End If
        Catch ex As Exception
            _HostedCoreUIClient.Abort()
        Finally
            _HostedCoreUIClient = Nothing
        End Try

        ' This is set even when the client was already Nothing, so every call leads to a rebuild
        ' on the next loop pass.
        Dim x = _ConnectedEvent.Set()

    End Sub

#End Region

End Class
