' Runs an RFID scanning station: the form connects to a reader through MXeControl, and once the
' reader reports connected it creates one CoreClientControl using the reader's serial number, then
' moves through a RunState machine. Every state move goes through ChangeState, which runs the old
' state's exit actions before the new state's entry actions. Reader and Core events are re-posted
' to the UI thread with BeginInvoke before they touch controls or state. A scan starts the reader
' with a 5000 timeout. A single tag read looks up its TID on the Core and binds the returned tag
' list to the order grid, while a timeout or several tags show a message instead.
Imports System.Windows.Forms
Imports RenleTro
Imports RenleTro.GalaxyTrack.Ralnovio.Core
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2

Public Class frmMain

    ''' <summary>
    ''' Only OrderLookup, ScanRFID, ScanFinished and ScanTimeout have entry actions, and only
    ''' ScanRFID has an exit action; entering Startup or Fault changes nothing but the state itself.
    ''' </summary>
    Enum RunState
        Startup
        OrderLookup
        ScanRFID
        ScanFinished
        ScanTimeout
        Fault
    End Enum

    ''' <summary>
    ''' Records the state that the last ChangeState left.
    ''' </summary>
    Private PreviousState As RunState = RunState.Startup
    Private CurrentState As RunState = RunState.Startup

    Private mvarMXeControl As MXeControl
    Private mvarCoreControl As CoreClientControl
    Private mvarOrderSearchResponse As TagInfoResponse


#Region "STATE TRANSITION CONTROL"
    ''' <summary>
    ''' Exit runs while CurrentState still holds the old state, so leaving ScanRFID stops the reader
    ''' before the next state's entry runs. OnStateExit and OnStateEntry catch and log their own
    ''' exceptions, so a failing exit action does not stop the state from changing. Moving to the
    ''' state already current still runs its exit and entry actions.
    ''' </summary>
    Protected Sub ChangeState(NewState As RunState)
        Try
            OnStateExit(CurrentState)

            PreviousState = CurrentState
            CurrentState = NewState

            OnStateEntry(CurrentState)

        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "Exception in ChangeState() - {0}", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Attempts to return the current state of the MXeControl. We must account for if the reader is connected
    ''' or not since LowlevelState may not be accurate if the reader became disconnected somehow.
    ''' </summary>
    Private ReadOnly Property MXeLowlevelState() As Boolean
        Get
            ' The reader is Nothing until OnLoad instantiates it, so this reads False before then.
            If (mvarMXeControl IsNot Nothing) Then Return mvarMXeControl.IsLowlevelRunning
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the connection to the Core server exists.
    ''' </summary>
    Private ReadOnly Property CoreConnected() As Boolean
        Get
            If (mvarCoreControl IsNot Nothing) Then Return mvarCoreControl.IsConnected
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True only when the reader's low-level loop runs and the Core server is connected.
    ''' </summary>
    Private Function MXeIsReady() As Boolean
        ' Gates both the scan button and the move out of Startup or Fault into OrderLookup.
        If (MXeLowlevelState = True) Then
            Return CoreConnected
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reloads the configuration before reading the debug flag. The level applied is whatever
    ''' NAProcess.ResolveLogLevel returns for the requested Information or Debug level.
    ''' </summary>
    Public Sub SetLoggingLevel()
        Dim newLevel As Logger.LogLevel = Logger.LogLevel.Information

        AppConfigControl.Load()
        If (AppConfigControl.ApplicationOptions.EnableDebugLogging = True) Then
            newLevel = Logger.LogLevel.Debug
        End If

        Logger.Level = NAProcess.ResolveLogLevel(newLevel)

    End Sub

#End Region


#Region "FORM EVENTHANDLERS"
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Mono does not keep the designer's z-order here, so the status panel would cover the menu
        ' button and it could be neither seen nor clicked.
        btnMenu.BringToFront()

        'Add the front-end version to the title bar.
        Me.Text &= " v" & My.Application.Info.Version.ToString()

        ' This also loads AppConfigControl, which must happen before ApplicationOptions supplies
        ' ReaderAddress and ReadPower below.
        SetLoggingLevel()

        'Log startup information.
        Logger.DiagnosticsLog(Logger.LogLevel.Information, "~~~ INITIALIZE {0} v{1} APPLICATION ~~~", My.Application.Info.ProductName, My.Application.Info.Version.ToString())

        ' Stays disabled until entering OrderLookup enables it.
        btnScan.Enabled = False
        lblTagId.Text = Nothing
        lblErrorStatus.Text = Nothing

        UpdateFormStatusLEDs()
        ' The Core control does not exist yet, so this shows "Core Connecting" in red with yellow
        ' text.
        UpdateCoreStatusLED("Connecting")

        ' The handlers are attached and the address, antenna and power are set before Connect. The
        ' connection handler is what creates the Core control and leaves Startup.
        mvarMXeControl = MXeControl.Instantiate()
        AddHandler mvarMXeControl.ConnectionStatusChanged, AddressOf MXeConnectionStatusChangedHandler
        AddHandler mvarMXeControl.RFIDProcessTimeout, AddressOf MXeTagOpTimeoutHandler
        AddHandler mvarMXeControl.RFIDTagsRead, AddressOf MXeTagsRead
        mvarMXeControl.ReaderAddress = AppConfigControl.ApplicationOptions.ReaderAddress
        mvarMXeControl.AntennaSelect(Antennas.Antenna1)
        mvarMXeControl.ReadPower = AppConfigControl.ApplicationOptions.ReadPower
        mvarMXeControl.Connect()

    End Sub

#End Region

#Region "RFIDTag Configuration"

    ''' <summary>
    ''' A scan that ends with no tag lands here. Leaving ScanRFID stops the reader, and entering
    ''' ScanTimeout shows "ROLL A TAG".
    ''' </summary>
    Private Sub MXeTagOpTimeoutHandler(myMXe As MXeControl)
        If (InvokeRequired) Then
            BeginInvoke(New MXeControl.RFIDProcessTimeoutDelegate(AddressOf MXeTagOpTimeoutHandler), myMXe)
            Exit Sub
        End If

        'If no tag was scanned during the scan event, fault out.
        ChangeState(RunState.ScanTimeout)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Zero tags does nothing. More than one tag shows a count and leaves
    ''' the state unchanged, so the scan is not stopped.
    ''' </summary>
    Private Sub MXeTagsRead(myMXeControl As MXeControl, rfidTags As List(Of RFIDTag))
        If (InvokeRequired = True) Then
            BeginInvoke(New MXeControl.RFIDTagsReadDelegate(AddressOf MXeTagsRead), myMXeControl, rfidTags)
            Exit Sub
        End If

        ' With exactly one tag, ScanFinished is entered first, which stops the scan, and then the
        ' tag is shown as "EPC@TID".
        If (rfidTags.Count = 1) Then

            ChangeState(RunState.ScanFinished)
            lblErrorStatus.Text = Nothing

            lblTagId.Text = rfidTags(0).EPCData.ToString() & "@" & rfidTags(0).EPCTID

            Dim response As TagInfoResponse = Nothing

            ' The branch runs when the lookup returns True, or when it returns False but still
            ' filled in a response. When neither holds, nothing more is shown.
            If (mvarCoreControl.GetTagInfoByTID(rfidTags(0).EPCTID, response) OrElse response IsNot Nothing) Then

                'If the command completed but the server did not recognize the tag, report it.
                If (response.IsError) Then
                    ' Only this error code produces a message; any other error code leaves the
                    ' error label empty.
                    If (response.ErrCode = ErrorCode.ERROR_SENTINEL) Then
                        lblErrorStatus.Text = "TAG NOT RECOGNIZED"
                        Exit Sub
                    End If

                ElseIf (response.TagList.Count > 0) Then

                    'Pipe the response to the order view.
                    gcOrderView.DataSource = response.TagList
                    ' The grid was cleared on entering ScanRFID, so an empty TagList skips this
                    ' and the grid stays empty.
                    gvOrderList.RefreshData()

                    Exit Sub

                End If

            End If

        ElseIf rfidTags.Count > 1 Then

            ' For example, three tags in the field show "3 TAGS IN ANTENNA FIELD".
            lblErrorStatus.Text = rfidTags.Count.ToString() & " TAGS IN ANTENNA FIELD"
        End If


    End Sub

#End Region

#Region "RFID Events"
    ''' <summary>
    ''' Reader connection events are the only path out of Startup or Fault; a Core coming online
    ''' only updates its LED.
    ''' </summary>
    Private Sub MXeConnectionStatusChangedHandler(connected As Boolean)
        If (InvokeRequired) Then
            BeginInvoke(New MXeControl.ConnectionStatusChangedDelegate(AddressOf MXeConnectionStatusChangedHandler), connected)
            Exit Sub
        End If

        ' Runs for both connect and disconnect, so the reader LED follows the low-level state.
        UpdateFormStatusLEDs()

        If (connected = True) Then
            'Only configure the Core if it doesn't exist... once it's configured the first time, it should not be reconfigured (or destroyed).
            If (mvarCoreControl Is Nothing) Then ConfigureCore(mvarMXeControl.SerialNumber)

            ' On the first connect the Core has only just been created, so if it is not yet
            ' connected MXeIsReady is False and the state stays where it is.
            If ((MXeIsReady() = True) And
                (CurrentState = RunState.Startup OrElse
                CurrentState = RunState.Fault)) Then
                ChangeState(RunState.OrderLookup)
                Exit Sub
            End If
        Else
            ' Losing the reader during a scan goes through the ScanRFID exit, which calls
            ' StopRFIDScan.
            ChangeState(RunState.Fault)

        End If

    End Sub
#End Region

#Region "CoreClientControl Events"
    ''' <summary>
    ''' The LED text comes from newstatus, while its colour is read from IsConnected. Going offline
    ''' from any state enters Fault and disables nothing further.
    ''' </summary>
    Private Sub CoreStatusChangedHandler(sender As Object, newstatus As Boolean)
        If (InvokeRequired) Then
            BeginInvoke(New CoreClientControl.ConnectionStatusChangedDelegate(AddressOf CoreStatusChangedHandler), sender, newstatus)
            Exit Sub
        End If

        UpdateCoreStatusLED(If(newstatus, "Online", "Offline"))

        If (Not newstatus) Then
            ChangeState(RunState.Fault)
        End If

    End Sub

    ''' <summary>
    ''' The LED shows the name of the authentication response's ErrCode, while its colour still
    ''' comes from IsConnected.
    ''' </summary>
    Private Sub CoreAuthenticationChangedHandler(sender As Object, AuthRsp As CoreAuthResponse)
        If (InvokeRequired) Then
            BeginInvoke(New CoreClientControl.AuthenticationChangedDelegate(AddressOf CoreAuthenticationChangedHandler), sender, AuthRsp)
            Exit Sub
        End If

        ' The Core's answer to the login (OK, NOT_SUBSCRIBED, EXPIRED, ...).
        UpdateCoreStatusLED(AuthRsp.ErrCode.ToString())

    End Sub
#End Region

#Region "CLIENT CORE SERVER COMM"
    ''' <summary>
    ''' The station is identified to the Core by the reader's serial number and the application
    ''' version. The handlers are attached before Connect, and the station is marked active right
    ''' after connecting.
    ''' </summary>
    Private Sub ConfigureCore(serialNumber As String)
        Try
            mvarCoreControl = New CoreClientControl(AppConfigControl.ApplicationOptions.CoreUrl, serialNumber, My.Application.Info.Version.ToString())

            AddHandler mvarCoreControl.ConnectionStatusChanged, AddressOf CoreStatusChangedHandler
            AddHandler mvarCoreControl.AuthenticationChanged, AddressOf CoreAuthenticationChangedHandler

            mvarCoreControl.Connect()
            mvarCoreControl.SetStationStatus(True, True)

        Catch ex As Exception
            ' The failure is shown on the Core label, with the exception message as its tooltip.
            Logger.Log(Logger.LogLevel.Error, "Exception in InitializeCoreServerComm() - {0}", ex.ToString())
            lblRFIDCoreStatus.Text = "Failed starting Core Control"
            ToolTip1.SetToolTip(lblRFIDCoreStatus, ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The reader goes back through ReleaseInstance, the counterpart of Instantiate. The Core
    ''' station is marked inactive before disconnecting with a 2000 wait, and only after that are
    ''' its handlers detached.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)

        If (mvarMXeControl IsNot Nothing) Then MXeControl.ReleaseInstance(mvarMXeControl)

        If (mvarCoreControl IsNot Nothing) Then

            mvarCoreControl.SetStationStatus(False, False)

            mvarCoreControl.Disconnect(2000)

            RemoveHandler mvarCoreControl.ConnectionStatusChanged, AddressOf CoreStatusChangedHandler
            RemoveHandler mvarCoreControl.AuthenticationChanged, AddressOf CoreAuthenticationChangedHandler

        End If

    End Sub
#End Region

#Region "State Machine Transitions"
    ''' <summary>
    ''' Entering ScanFinished or ScanTimeout resets the button text but leaves the button enabled,
    ''' so a new scan can start.
    ''' </summary>
    Protected Sub OnStateEntry(EnteringState As RunState)
        Try
            Select Case EnteringState
                Case RunState.OrderLookup
                    btnScan.Text = "Scan Orders"
                    btnScan.Enabled = True
                Case RunState.ScanRFID
                    OnStateEntryScanRFID()
                Case RunState.ScanFinished
                    btnScan.Text = "Scan Orders"
                Case RunState.ScanTimeout
                    lblErrorStatus.Text = "ROLL A TAG"
                    btnScan.Text = "Scan Orders"
                Case RunState.Startup
                Case RunState.Fault
            End Select

        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "Exception in OnStateEntry() - {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each exit case except ScanRFID is empty.
    ''' </summary>
    Protected Sub OnStateExit(ExitingState As RunState)
        Try

            Select Case ExitingState
                Case RunState.ScanRFID
                    OnStateExitScanRFID()
                Case RunState.Startup
                Case RunState.OrderLookup
                Case RunState.ScanFinished
                Case RunState.ScanTimeout
                Case RunState.Fault
            End Select

        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "Exception in OnStateExit() - {0}", ex)
        End Try


    End Sub

    ''' <summary>
    ''' The button toggles the scan. In ScanRFID it returns to OrderLookup, and the exit stops the
    ''' reader. From any other state, for example ScanFinished or ScanTimeout, it starts a new scan.
    ''' It is ignored while the reader or the Core is not ready.
    ''' </summary>
    Private Sub BtnScan_Click(sender As Object, e As EventArgs) Handles btnScan.Click
        If (MXeIsReady() = True) Then
            Select Case CurrentState
                Case RunState.ScanRFID
                    ChangeState(RunState.OrderLookup)
                Case Else
                    ChangeState(RunState.ScanRFID)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' The labels and grid are cleared before the reader starts. Results come back through
    ''' MXeTagsRead, or through the timeout handler if no tag is read.
    ''' </summary>
    Private Sub OnStateEntryScanRFID()
        btnScan.Text = "ROLL A TAG"
        lblTagId.Text = Nothing
        lblErrorStatus.Text = Nothing

        'Clear out the grid data
        mvarOrderSearchResponse = Nothing
        gcOrderView.DataSource = Nothing

        'Start up the RFID reader
        mvarMXeControl.StartRFIDScan(5000)
    End Sub

    Private Sub OnStateExitScanRFID()

        ' Every way out of ScanRFID stops the reader here: the button, a single-tag read, a
        ' timeout, or a fault.
        mvarMXeControl.StopRFIDScan(1000)

        btnScan.Text = "Scan Orders"
    End Sub
#End Region

#Region "Status Monitor Control"

    ''' <summary>
    ''' Shows green with white text when the low-level loop is running and red with yellow text
    ''' otherwise. The address reads "N/A" before the reader exists.
    ''' </summary>
    Private Sub UpdateFormStatusLEDs()
        Dim blnConnected As Boolean = False
        Dim strReaderAddress As String = "N/A"

        If (mvarMXeControl IsNot Nothing) Then
            blnConnected = MXeLowlevelState
            strReaderAddress = mvarMXeControl.ReaderAddress
        End If

        lblRFIDStatus.Text = "RFID " & strReaderAddress
        lblRFIDStatus.ForeColor = If(blnConnected, Color.White, Color.Yellow)
        lblRFIDStatus.BackColor = If(blnConnected, Color.Green, Color.Red)

    End Sub

    ''' <summary>
    ''' Uses the same colour scheme for the Core, driven by IsConnected. The message is only the
    ''' text.
    ''' </summary>
    Private Sub UpdateCoreStatusLED(message As String)
        Dim blnConnected As Boolean = False

        If (mvarCoreControl IsNot Nothing) Then
            blnConnected = mvarCoreControl.IsConnected
        End If

        lblRFIDCoreStatus.Text = "Core " & message
        lblRFIDCoreStatus.ForeColor = If(blnConnected, Color.White, Color.Yellow)
        lblRFIDCoreStatus.BackColor = If(blnConnected, Color.Green, Color.Red)

    End Sub

#End Region

#Region "State Machines"
    ''' <summary>
    ''' Prompts for the Admin Password and checks it against the stored encrypted value.
    ''' </summary>
    ''' <param name="EncryptedValidPassword"></param>
    ''' <returns></returns>
    Protected Function CheckPasswordEntry(EncryptedValidPassword As String, Optional ByRef Cancelled As Boolean = False) As Boolean
        ' Returns False unless the entered passcode, encrypted with the same key, equals the
        ' stored encrypted value.
        CheckPasswordEntry = False

        Dim frmAdminPass As frmEnterPassword = New frmEnterPassword()

        Try
            If (frmAdminPass.ShowDialog() = DialogResult.OK) Then
                If (Westwind.Utilities.Encryption.EncryptString(frmAdminPass.InputValue, "ENCRYPTION_KEY_PLACEHOLDER") = EncryptedValidPassword) Then
                    CheckPasswordEntry = True
                    Exit Try
                End If

                MessageBox.Show("The passcode entered is not valid.", "Invalid Passcode", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Try

            End If

            ' Reached only when the dialog is not closed with OK. A wrong passcode shows the
            ' message and returns False with Cancelled left unchanged.
            Cancelled = True

        Finally
            ' The dialog is disposed on every path, including after an exception.
            If (frmAdminPass IsNot Nothing) Then frmAdminPass.Dispose()
        End Try

    End Function


    Private Sub MenuButton_Click(sender As Object, e As EventArgs) Handles btnMenu.Click
        ' The menu opens below and to the left of a point offset by (-150, 56) from the button's
        ' top-left corner, in screen coordinates.
        cmsMenu.Show(btnMenu.PointToScreen(New Point(-150, 56)), ToolStripDropDownDirection.BelowLeft)
    End Sub

    Private Sub MnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub MnuOptions_Click(sender As Object, e As EventArgs) Handles mnuOptions.Click
        Dim blnAuthorized As Boolean
        Dim blnCancelled As Boolean = False
        blnAuthorized = CheckPasswordEntry(AppConfigControl.ApplicationOptions.AdminPassword, blnCancelled)

        If (blnAuthorized) Then
            Dim dlgOptions As frmOptions = New frmOptions(blnAuthorized = True, mvarMXeControl)

            Try
                ' The power is captured before the dialog so a change made there can be detected
                ' afterwards.
                Dim dblOldReadPower As Double = AppConfigControl.ApplicationOptions.ReadPower

                dlgOptions.ShowDialog()

                ' The reader is disconnected if the address changed or if MXeIsReady is False,
                ' which also covers the Core being offline.
                If (mvarMXeControl.IsConnected) Then
                    If ((MXeIsReady() = False) OrElse
                        (mvarMXeControl.ReaderAddress <> AppConfigControl.ApplicationOptions.ReaderAddress)) Then
                        mvarMXeControl.Disconnect(2000)
                    End If
                End If

                ' Reconnecting raises the connection event, which may move the form back into
                ' OrderLookup.
                If (Not mvarMXeControl.IsConnected) Then
                    mvarMXeControl.ReaderAddress = AppConfigControl.ApplicationOptions.ReaderAddress
                    mvarMXeControl.Connect()
                End If

                ' The read power is pushed to the reader only when the dialog changed it.
                If (dblOldReadPower <> AppConfigControl.ApplicationOptions.ReadPower) Then
                    mvarMXeControl.ReadPower = AppConfigControl.ApplicationOptions.ReadPower
                End If

            Finally
                If (dlgOptions IsNot Nothing) Then dlgOptions.Dispose()

            End Try
        End If

    End Sub

#End Region

End Class
