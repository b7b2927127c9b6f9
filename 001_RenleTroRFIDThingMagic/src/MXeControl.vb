''' <summary>
''' The reader control that SleeveScan drives: one shared instance whose worker thread connects the
''' reader (and reconnects it), checks it about once a second while idle, and runs tag scans with
''' the TID bank read in each search.
''' </summary>
Public Class MXeControl
    Inherits RenleTro.Threading.ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal Connected As Boolean)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal MXe As MXeControl)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal MXe As MXeControl, ByVal Tags As List(Of RFIDTag))

    ''' <summary>Raised after every check of the reader, whether or not the link changed.</summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    ''' <summary>Raised when a scan's time runs out before any tag was read.</summary>
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    ''' <summary>Raised for each search cycle of a scan that finds tags.</summary>
    Public Event RFIDTagsRead As RFIDTagsReadDelegate

    Private Const CHECK_INTERVAL_ms As Integer = 1000
    Private Const SEARCH_CYCLE_ms As UInt16 = 200
    Private Const TID_WORDS As Byte = 6

    Private Shared sInstance As MXeControl
    Private Shared sUsers As Integer
    Private Shared ReadOnly sLock As New Object

    Private mComm As MercuryComm
    Private ReadOnly mCommLock As New Object
    Private mAntenna As Antennas = Antennas.Antenna1
    Private mReadPower As Double = Double.NaN
    Private mSerialNumber As String = ""
    Private mRunning As Boolean
    Private mWorker As Thread

    Private ReadOnly mScanLock As New Object
    Private mScanDeadline As Date?
    Private mTagsSeen As Boolean
    Private ReadOnly mScanIdle As New ManualResetEvent(True)
    Private ReadOnly mWake As New AutoResetEvent(False)

    Private Sub New()
    End Sub

    ''' <summary>The one shared control; each caller gives it back with ReleaseInstance.</summary>
    Public Shared Function Instantiate() As MXeControl
        SyncLock sLock
            If sInstance Is Nothing Then sInstance = New MXeControl
            sUsers += 1
            Return sInstance
        End SyncLock
    End Function

    ''' <summary>Gives the control back; the last user's release stops it and closes the reader.</summary>
    Public Shared Sub ReleaseInstance(ByVal Ctrl As MXeControl)
        SyncLock sLock
            If Ctrl Is Nothing OrElse Ctrl IsNot sInstance Then Return
            sUsers -= 1
            If sUsers > 0 Then Return
            sInstance = Nothing
        End SyncLock
        Ctrl.Disconnect(5000)
        Ctrl.CloseReader()
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MXeControl"
        End Get
    End Property

    ''' <summary>"host:port" for a reader on the network, otherwise a serial port name.</summary>
    Public Property ReaderAddress As String = ""

    Public ReadOnly Property SerialNumber As String
        Get
            Return mSerialNumber
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim Comm As MercuryComm = mComm
            Return Comm IsNot Nothing AndAlso Comm.IsConnected
        End Get
    End Property

    Public ReadOnly Property IsLowlevelRunning As Boolean
        Get
            Return mRunning AndAlso IsConnected
        End Get
    End Property

    Public Sub AntennaSelect(ByVal Antenna As Antennas)
        SyncLock mCommLock
            mAntenna = Antenna
            If IsConnected Then mComm.SetSingleTagAntennaPort(Antenna, Antenna)
        End SyncLock
    End Sub

    ''' <summary>Read power in dBm; applied when connected, within the reader's range.</summary>
    Public Property ReadPower As Double
        Get
            Return mReadPower
        End Get
        Set(ByVal Value As Double)
            SyncLock mCommLock
                mReadPower = Value
                If IsConnected Then ApplyReadPower()
            End SyncLock
        End Set
    End Property

    ' Caller holds mCommLock.
    Private Sub ApplyReadPower()
        If Double.IsNaN(mReadPower) Then Return
        mReadPower = Math.Max(mComm.MinTxPower_dBm, Math.Min(mComm.MaxTxPower_dBm, mReadPower))
        mComm.SetReadTxPower(CUShort(Math.Round(mReadPower * 100)))
    End Sub

    ''' <summary>Scans until tags are read and the scan is stopped, or until Timeout_ms runs out.</summary>
    Public Sub StartRFIDScan(ByVal Timeout_ms As Integer)
        SyncLock mScanLock
            mScanDeadline = Date.Now.AddMilliseconds(Timeout_ms)
            mTagsSeen = False
        End SyncLock
        mWake.Set()
    End Sub

    ''' <summary>Ends the scan; True when its last search cycle finished within Timeout_ms.</summary>
    Public Function StopRFIDScan(ByVal Timeout_ms As Integer) As Boolean
        SyncLock mScanLock
            mScanDeadline = Nothing
        End SyncLock
        ' A handler of RFIDTagsRead that stops the scan runs inside the cycle it would wait for.
        If Thread.CurrentThread Is mWorker Then Return True
        Return mScanIdle.WaitOne(Timeout_ms)
    End Function

    Protected Overrides Sub ThreadMain()
        mWorker = Thread.CurrentThread
        mRunning = True
        Dim NextCheck As Date = Date.MinValue
        Try
            Do
                If Date.Now >= NextCheck AndAlso Not (IsConnected AndAlso mScanDeadline.HasValue) Then
                    CheckReader()
                    NextCheck = Date.Now.AddMilliseconds(CHECK_INTERVAL_ms)
                End If
                Dim Scanning As Boolean = ScanStep()
                Dim Wait As Integer = Math.Max(0, CInt((NextCheck - Date.Now).TotalMilliseconds))
                If Scanning Then Wait = If(IsConnected, 0, Math.Min(Wait, 100))
                If WaitHandle.WaitAny({ThreadStopEvent, mWake}, Wait) = 0 Then Exit Do
            Loop
        Finally
            mRunning = False
            CloseReader()
        End Try
    End Sub

    ' Connects a reader that is not connected, asks a connected one for its program, and reports.
    Private Sub CheckReader()
        SyncLock mCommLock
            Try
                If IsConnected Then
                    mComm.GetCurrentProgram(ProgramCodes.Unknown)
                Else
                    OpenReader()
                End If
            Catch ex As Exception
                Logger.LogIt(Logger.LogLevel.Warn, "MXeControl: reader {0}: {1}", ReaderAddress, Logger.ErrEx(ex))
            End Try
        End SyncLock
        RaiseEvent ConnectionStatusChanged(IsConnected)
    End Sub

    ' Caller holds mCommLock.
    Private Sub OpenReader()
        CloseReader()
        mComm = New MercuryComm
        Dim Parts() As String = ReaderAddress.Split(":"c)
        Dim Port As Integer
        If Parts.Length = 2 AndAlso Integer.TryParse(Parts(1), Port) Then
            mComm.ConnectEthernet(Parts(0), Port)
        Else
            mComm.Connect(ReaderAddress)
        End If
        If mComm.IsConnected Then
            mSerialNumber = mComm.ReaderSerialNumber
            mComm.SetSingleTagAntennaPort(mAntenna, mAntenna)
            ApplyReadPower()
        End If
    End Sub

    Private Sub CloseReader()
        SyncLock mCommLock
            If mComm IsNot Nothing Then mComm.Disconnect()
            mComm = Nothing
        End SyncLock
    End Sub

    ' One search cycle of a running scan, or the end of a scan whose time ran out. False: no scan.
    Private Function ScanStep() As Boolean
        Dim TimedOut As Boolean
        SyncLock mScanLock
            If Not mScanDeadline.HasValue Then Return False
            TimedOut = Date.Now >= mScanDeadline.Value
            If TimedOut Then mScanDeadline = Nothing Else mScanIdle.Reset()
        End SyncLock
        If TimedOut Then
            If Not mTagsSeen Then RaiseEvent RFIDProcessTimeout(Me)
            Return False
        End If
        ' The cycle's tags are reported before StopRFIDScan may return.
        Try
            Dim Tags As List(Of RFIDTag) = Nothing
            SyncLock mCommLock
                If IsConnected Then Tags = SearchCycle()
            End SyncLock
            If Tags IsNot Nothing AndAlso Tags.Count > 0 Then
                mTagsSeen = True
                RaiseEvent RFIDTagsRead(Me, Tags)
            End If
        Catch ex As Exception
            Logger.LogIt(Logger.LogLevel.Warn, "MXeControl: search failed: {0}", Logger.ErrEx(ex))
        Finally
            mScanIdle.Set()
        End Try
        Return True
    End Function

    ' Caller holds mCommLock.
    Private Function SearchCycle() As List(Of RFIDTag)
        Dim Count As Byte
        Dim Tags As List(Of RFIDTag) = Nothing
        mComm.ClearTagBuffer()
        If mComm.ReadTagMultipleWithData(AntennaSelection.DEFAULT_ANTENNAS, MemoryBank.TID, 0, TID_WORDS, SEARCH_CYCLE_ms, Count) AndAlso
            Count > 0 AndAlso Count <> MercuryApi.TAG_SEARCH_ERROR Then
            mComm.GetTagsInBuffer(MetaDataFlags.SearchFlag_ReadCount Or MetaDataFlags.SearchFlag_AntennaNumber Or MetaDataFlags.SearchFlag_TagType, Tags)
        End If
        Return Tags
    End Function

End Class
