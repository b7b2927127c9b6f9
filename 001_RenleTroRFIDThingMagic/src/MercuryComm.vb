' Wraps the command set of a Mercury RFID reader module and keeps a cached picture of the reader
' it is talking to. A Connect or ConnectEthernet call opens the underlying MercuryProtocol link,
' then BeginConnection asks which program is running, leaves the boot loader if needed and caches
' version, region, power-limit and serial-number data in the protected fields. Each command method
' builds a MercuryCmdFrame, packs its payload with a ByteWriter, sends it through TxCmdRxRsp and
' unpacks the reply with a ByteReader, returning True only when the reply arrives and carries the
' status the method accepts. Every exchange also rewrites mConnectionStatus and mLastStatus, so
' IsConnected, LastStatusCode and LastStatusMessage always describe the most recent command.
' Commands need an open link: TxCmdRxRsp throws InvalidOpException when the port is closed.
Option Explicit On
Option Strict On
Option Infer Off

Imports RenleTro
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports RenleTro.Communications
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.ThingMagic.Enumerations
Imports RenleTro.RFID.ThingMagic.C1G2

''' <summary>
''' Owns the MercuryProtocol instance in _mProtocol and releases it through IDisposable, so a caller
''' that creates this class should dispose it or call Disconnect when done.
''' </summary>
Public Class MercuryComm

    Implements IDisposable

    ' ========================================================
    ' Constants Declaration

    ' The minimum required time-out period to receive a response back from the Mercury Reader
    ' The time it takes to receive a response depends on the type of command that was sent to the Reader
    ' and the current state of the Reader. For example, if the Reader is reading tags, the response 
    ' from the Reader may take a couple hundred milliseconds. If the Reader is in the process
    ' of transitioning to a different state, it may take just as long. Mercury Readers also benchmark
    ' themselves internally while they are booting. Therefore if you get timeouts from the Reader, increase
    ' this value, and try again.
    Private Const DEFAULT_MERCURY_RSP_TIMEOUT_ms As Integer = 2500

    ' The underlying raw protocol class
    Protected _mProtocol As New MercuryProtocol

    ' The Main Port Name
    Protected mPortName As String

    ' The current baud rate
    Protected mBaudRate As Int32

    ' The Parity
    Protected mParity As IO.Ports.Parity

    ' StopBits
    Protected mStopBits As IO.Ports.StopBits

    ' Data Bits
    Protected mDataBits As Int32

    ' The communication protocol (handshaking method)
    Protected mHandShake As IO.Ports.Handshake

    ' Holds current running program
    Protected mCurrentRunningProgram As ProgramCodes = ProgramCodes.Unknown

    ' The current address of the Reader in case of D2XX protocol
    Protected mAddress As Byte

    ' Report if the connection is up or not
    Protected mConnectionStatus As Boolean = False

    ''' <summary>
    ''' Only GetBootLoaderVersion assigns this; until it succeeds, the version properties return
    ''' empty strings and the region checks return False.
    ''' </summary>
    Protected mReaderInformation As ReaderInformation

    ''' <summary>
    ''' Filled by GetSerialNumber at the end of BeginConnection; stays Nothing if that query fails.
    ''' </summary>
    Protected mReaderSerialNumber As String

    ''' <summary>
    ''' Replaced by GetAvailableRegions during BeginConnection, one entry per region byte the reader
    ''' reports.
    ''' </summary>
    Protected mAvailableRegions As List(Of RegionCodes)

    ''' <summary>
    ''' While this stays NotSet, MinTxPower_dBm and MaxTxPower_dBm use their hardware-version tables
    ''' instead of the limits the reader reported.
    ''' </summary>
    Protected mCurrentRegion As RegionCodes = RegionCodes.NotSet

    ''' <summary>
    ''' Power in hundredths of a dBm, as returned by GetReadTxPower; holds
    ''' MercuryApi.POWER_CENTIDBM_INVALID when the last read did not report limits.
    ''' </summary>
    Protected mMaxTxPower_cdBm As Int16

    Protected mMinTxPower_cdBm As Int16

    ''' <summary>
    ''' Reset to StatusCode.Null at the start of every RxRsp and then set from the received frame,
    ''' or to RecvResponseFailure when nothing arrives.
    ''' </summary>
    Protected mLastStatus As StatusCode

    Protected mLastErrorCode As Byte

    Public Const FTDIUSB_PID As UInt32 = 67348009UI   '  Product Identifier for FTDI Serial Port Drivers

    ''' <summary>
    ''' Defaults to 115200 baud, 8 data bits, no parity, one stop bit and no handshaking; these
    ''' apply to the serial Connect overloads unless changed first.
    ''' </summary>
    Public Sub New()
        mBaudRate = BaudRates.Baud115200
        mParity = IO.Ports.Parity.None
        mDataBits = 8
        mStopBits = IO.Ports.StopBits.One
        mHandShake = IO.Ports.Handshake.None
    End Sub

    Public ReadOnly Property ReaderSerialNumber() As String
        Get
            Return mReaderSerialNumber
        End Get
    End Property

    Public ReadOnly Property ReaderInfo As ReaderInformation
        Get
            Return mReaderInformation
        End Get

    End Property

    ''' <summary>
    ''' The following reader-information properties all return an empty string until
    ''' GetBootLoaderVersion has succeeded, so callers need no null check.
    ''' </summary>
    Public ReadOnly Property BootLoaderVersion() As String
        Get
            If mReaderInformation Is Nothing Then
                Return ""
            End If
            Return mReaderInformation.BootloaderVersion
        End Get
    End Property

    Public ReadOnly Property HardwareVersion() As String
        Get
            If mReaderInformation Is Nothing Then
                Return ""
            End If
            ' Formats the 32-bit value as eight upper-case hex digits with leading zeros, for
            ' example 0x1A becomes "0000001A".
            Return mReaderInformation.HardwareVersion.ToString("X8")
        End Get
    End Property

    Public ReadOnly Property ApplicationFWDate() As String
        Get
            If mReaderInformation Is Nothing Then
                Return ""
            End If
            Return mReaderInformation.ApplicationFWDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property ApplicationFWVersion() As String
        Get
            If mReaderInformation Is Nothing Then
                Return ""
            End If
            Return mReaderInformation.GetApplicationFWVersion()
        End Get
    End Property

    Public ReadOnly Property SupportedProtocols() As String
        Get
            If mReaderInformation Is Nothing Then
                Return ""
            End If
            Return mReaderInformation.SupportedProtocols.ToString("X8")
        End Get
    End Property

    ' Tx Power Levels
    Public ReadOnly Property MinTxPower_dBm() As Double
        Get
            ' The tables below apply only while no region has been read; once GetCurrentRegion has
            ' set a region, the cached reader limits are used instead.
            If mCurrentRegion = RegionCodes.NotSet Then ' Fallback mode
                If mReaderInformation Is Nothing Then
                    ' Used when neither a region nor the version block is known, and also as the
                    ' Case Else value for any hardware version not listed below.
                    Return 3.2
                End If

                Select Case mReaderInformation.HardwareVersion
                    Case M6eHardwareVersions.M6e_0_20, M6eHardwareVersions.M6e_0_3, M6eHardwareVersions.M6e_0_4, M6eHardwareVersions.M6e_0_5A, M6eHardwareVersions.M6e_0_6
                        Return 7.0
                    Case M6eHardwareVersions.M6e1_1_10, M6eHardwareVersions.M6e1_1_11
                        Return 2.0
                    Case M6eHardwareVersions.M6e1_1_7, M6eHardwareVersions.M6e1_1_8
                        Return 7.0
                    Case M6eHardwareVersions.M6e1_1_9
                        Return 5.5
                    Case Else
                        Return 3.2
                End Select
            Else
                ' Converts hundredths of a dBm to dBm, for example 500 becomes 5.0; if the limit
                ' read failed, this returns POWER_CENTIDBM_INVALID divided by 100.
                Return mMinTxPower_cdBm / 100
            End If
        End Get
    End Property

    Public ReadOnly Property MaxTxPower_dBm() As Double
        Get
            ' Same fallback rule as MinTxPower_dBm: hardware-version table while the region is
            ' NotSet, cached reader limits afterwards.
            If mCurrentRegion = RegionCodes.NotSet Then ' Fallback mode
                If mReaderInformation Is Nothing Then
                    Return 22
                End If

                Select Case mReaderInformation.HardwareVersion
                    Case M6eHardwareVersions.M6e_0_20, M6eHardwareVersions.M6e_0_3, M6eHardwareVersions.M6e_0_4, M6eHardwareVersions.M6e_0_5A, M6eHardwareVersions.M6e_0_6
                        Return 23
                    Case M6eHardwareVersions.M6e1_1_10
                        Return 27
                    Case M6eHardwareVersions.M6e1_1_7, M6eHardwareVersions.M6e1_1_8
                        Return 30
                    Case M6eHardwareVersions.M6e1_1_9
                        Return 30
                    Case Else
                        Return 23
                End Select
            Else
                ' A cached value of 2700 hundredths of a dBm is returned as 27.0.
                Return mMaxTxPower_cdBm / 100
            End If
        End Get
    End Property

    ''' <summary>
    ''' The mReaderInformation guard means this returns False whenever the version query failed
    ''' during connection, even if the region list was filled.
    ''' </summary>
    Public Function IsValidOperatingRegion(ByVal OpReg As RegionCodes) As Boolean
        If mReaderInformation Is Nothing Then
            Return False
        End If
        ' Membership is tested against the list cached at connection time; it is not re-queried
        ' here.
        Return mAvailableRegions.Contains(OpReg)
    End Function

    ''' <summary>
    ''' OpReg is passed ByRef: an unsupported region is replaced in place by the first region the
    ''' reader reported, and the function still returns True.
    ''' </summary>
    Public Function GetValidRegion(ByRef OpReg As RegionCodes) As Boolean
        If mReaderInformation Is Nothing Then
            Return False
        End If
        If Not IsValidOperatingRegion(OpReg) Then
            ' This depends on the cached list holding at least one region; indexing an empty list
            ' throws ArgumentOutOfRangeException.
            OpReg = mAvailableRegions(0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the status code of the last transfer of control
    ''' </summary>
    Public ReadOnly Property LastStatusCode() As UInt16
        Get
            ' Exposes the raw numeric status of the last reply; it reads StatusCode.Null before
            ' any exchange.
            Return CUShort(mLastStatus) ' cast enum to ushort
        End Get
    End Property

    ' Returns a string representation of the last status
    Public ReadOnly Property LastStatusMessage() As String
        Get
            ' Gives the enum member name, for example "NoTagsFound", or the number itself when the
            ' reader returned a code the enum does not define.
            Return mLastStatus.ToString() ' Convert to string
        End Get
    End Property

    ' ========================================================
    ' The main COM Port that PC communicates through
    Public Property PortName() As String
        Get
            Return mPortName
        End Get
        Set(ByVal Value As String)
            ' Only stored here; a new port name takes effect on the next serial Connect call.
            mPortName = Value
        End Set
    End Property

    ' Allow the user to get or change the BaudRate. Generally in
    ' most applications/hardware products, the baud rate is usually
    ' set once and remains unchanged through the life of the product
    Public Property BaudRate() As Int32
        Get
            Return mBaudRate
        End Get
        Set(ByVal Value As Int32)
            ' Only changes the stored rate used by the next Connect and by BeginConnection's
            ' restore step; the speed of an open link is changed through SetBaudRate.
            mBaudRate = Value
        End Set
    End Property

    Public Property Parity() As IO.Ports.Parity
        Get
            Return mParity
        End Get
        Set(ByVal Value As IO.Ports.Parity)
            mParity = Value
        End Set
    End Property

    Public Property DataBits() As Int32
        Get
            Return mDataBits
        End Get
        Set(ByVal Value As Int32)
            mDataBits = Value
        End Set

    End Property

    Public Property StopBits() As IO.Ports.StopBits
        Get
            Return mStopBits
        End Get
        Set(ByVal Value As IO.Ports.StopBits)
            mStopBits = Value
        End Set

    End Property

    ' ========================================================
    ' Check if the reader is connected or not
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Requires all three: a protocol object, an open port, and a successful last exchange.
            If Not _mProtocol Is Nothing Then
                If _mProtocol.IsOpen Then
                    Return mConnectionStatus
                End If
            End If

            Return False
        End Get

    End Property


    ''' <summary>
    ''' Stores the line settings without touching an open port; they are applied by the next serial
    ''' Connect.
    ''' </summary>
    Public Sub Config(ByVal BaudRate As Integer, ByVal Parity As IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As IO.Ports.StopBits, ByVal HandShaking As IO.Ports.Handshake)

        mBaudRate = BaudRate   ' Store for later use
        mParity = Parity
        mDataBits = DataBits
        mStopBits = StopBits
        mHandShake = HandShaking

    End Sub


    ''' <summary>
    ''' Common routine called by the connect methods
    ''' This initializes the connection with the Mercury Reader.
    ''' </summary>
    ''' <remarks>
    ''' This must be called after the port has been opened
    ''' </remarks>
    Private Function BeginConnection() As Boolean
        ' If the open failed, nothing is sent and the connection is reported down.
        If _mProtocol.IsOpen Then
            ' Gives the newly opened link a short pause before the first command is sent.
            System.Threading.Thread.Sleep(100)
            ' GetCurrentProgram is the first exchange, and its result decides whether the rest of
            ' the setup runs.
            mConnectionStatus = GetCurrentProgram(mCurrentRunningProgram)
            If mConnectionStatus Then
                Dim bDoBaudTransition As Boolean = False
                If mCurrentRunningProgram = ProgramCodes.Bootloader Then
                    ' With the boot loader active and a configured rate above 9600, the link is
                    ' first moved to 9600 so the following commands use the boot loader's speed.
                    If mBaudRate > BaudRates.Baud9600 Then ' Boot loader runs at 9600
                        bDoBaudTransition = True
                        SetBaudRate(BaudRates.Baud9600)
                    End If

                    ' Runs whenever the boot loader is reported active, whatever the baud rate, so
                    ' later commands reach the application firmware.
                    BootFirmware() ' always get out of the boot loader
                End If
                ' Load hardware and fw info for later use
                GetBootLoaderVersion()
                VerifyImageCRC()
                ' Returns the link to the configured rate only when it was lowered above;
                ' mBaudRate itself was never changed, so it still holds the original value.
                If bDoBaudTransition Then
                    SetBaudRate(mBaudRate)
                End If
                ' Store list of available Region Codes for later use
                GetAvailableRegions(mAvailableRegions)
                ' And the current region
                GetCurrentRegion(mCurrentRegion)
                ' Store Min/Max Read Power for later use
                GetReadTxPower(0, mMaxTxPower_cdBm, mMinTxPower_cdBm)
                ' Store read serial number
                GetSerialNumber(mReaderSerialNumber)

            Else
                ' :-( Can't do anything more...
                _mProtocol.Close()
            End If
        Else
            mConnectionStatus = False
        End If

        ' Because every RxRsp rewrites mConnectionStatus, the returned value reflects the last
        ' setup exchange, the serial number query, not only the first program query.
        Return mConnectionStatus
    End Function


    ''' <summary>
    ''' Connects to the Reader over the given byte stream
    ''' </summary>
    ''' <param name="ByteStreamObject">The byte stream to connect through</param>
    Public Sub Connect(ByVal ByteStreamObject As ByteStreamIO)

        ' Takes the stream's baud rate so BeginConnection's restore step after a boot loader
        ' transition returns to the stream's own speed.
        mBaudRate = ByteStreamObject.BaudRate
        _mProtocol.Open(ByteStreamObject)
        ' The Boolean from BeginConnection is discarded; callers learn the outcome through
        ' IsConnected.
        BeginConnection()

    End Sub

    ''' <summary>
    ''' The Ethernet path leaves mBaudRate at its stored value, which BeginConnection uses if it has
    ''' to restore the rate after a boot loader transition.
    ''' </summary>
    Public Sub ConnectEthernet(ByVal IPAddress As String, ByVal Port As Integer)
        _mProtocol.OpenEthernet(IPAddress, Port)
        BeginConnection()

    End Sub

    ''' <summary>
    ''' Connects to the Reader over the Serial Port
    ''' </summary>
    ''' <remarks>
    ''' This function is applicable to all Readers
    ''' </remarks>
    Public Sub Connect()
        ' Opening twice is refused with InvalidOpException, but only when the last exchange
        ' succeeded; a link that is open but marked down is opened again.
        If IsConnected() Then
            Throw New InvalidOpException("Already Connected")
        End If

        ' All serial overloads end here, using the line settings stored in the fields at this
        ' point.
        _mProtocol.Open(mPortName, mBaudRate, mParity, mDataBits, mStopBits, mHandShake)
        BeginConnection()

    End Sub

    ''' <summary>
    ''' Connect to the Reader over the Serial Port
    ''' </summary>
    ''' <param name="PortName"></param>
    ''' <remarks>This uses existing property for BaudRate/Parity/Data/StopBits/HandShake</remarks>
    Public Sub Connect(ByVal PortName As String)

        ' Stores the port name so later calls to the parameterless Connect reuse it.
        mPortName = PortName

        Connect()

    End Sub

    ''' <summary>
    ''' Connect to the Reader over the Serial Port
    ''' </summary>
    ''' <param name="PortName"></param>
    ''' <param name="BaudRate"></param>
    ''' <remarks>This uses existing property for Parity/Data/StopBits/HandShake</remarks>
    Public Sub Connect(ByVal PortName As String, ByVal BaudRate As Integer)

        mPortName = PortName
        ' Both values stay stored after the call and are used by later parameterless Connect
        ' calls.
        mBaudRate = BaudRate

        Connect()

    End Sub

    Public Sub Connect(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As IO.Ports.StopBits, ByVal HandShaking As IO.Ports.Handshake)

        ' Chains Config, then Connect(PortName), then the parameterless Connect, so every stored
        ' setting is replaced before the port opens.
        Config(BaudRate, Parity, DataBits, StopBits, HandShaking)

        Connect(PortName)
    End Sub


    ''' <summary>
    ''' Close the connection with the Reader
    ''' </summary>
    Public Sub Disconnect()

        ' Any exception from closing or disposing the protocol is swallowed, so Disconnect never
        ' throws.
        Try
            _mProtocol.Close()
            _mProtocol.Dispose()
        Catch ex As Exception
        End Try

    End Sub


#Region "Mercury Communications Commands"

    ''' <summary>
    ''' Read info from the flash of the Reader modules.
    ''' This command can only be issued when the completion of a boot process.
    ''' </summary>
    ''' <param name="Sector">1 to read Flash-Sector 1</param>
    ''' <param name="StartAddress">The start word address in the opted Flash Sector to read data from</param>
    ''' <param name="NumWords">Number of words to read [1-128]</param>
    ''' <param name="Data">ByteArray out parameter to contain the result returned from the Reader</param>
    ''' <remarks>
    ''' Valid in CMD_GROUP_BOOT, CMD_GROUP_SYS
    ''' </remarks>
    Public Function ReadFlash(ByVal Sector As FlashMemorySector, ByVal StartAddress As UInt32, ByVal NumWords As Byte, ByRef Data() As UInt16) As Boolean
        ' SUCCESS and FAILURE are the Boolean values every command method returns; each method
        ' starts at FAILURE and only a matching reply raises it.
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.ReadFlash)
        Dim Payload As ByteWriter
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Result() As Byte

        ' Payload is the 4-byte start address, one sector byte and the word count, six bytes in
        ' all.
        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteDWord(StartAddress)
        Payload.WriteByte(CByte(Sector))
        Payload.WriteByte(NumWords)

        Cmd.Payload = Payload.ToArray
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            Result = ReceivedFrame.Payload
            If Not Result Is Nothing Then
                ' Success depends on the reply length only, not on its status: NumWords 4 needs
                ' exactly 8 bytes, which are read back as four 16-bit words.
                If Result.Length = NumWords * 2 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        Data = .ReadU16Array(NumWords)
                        OpSucess = SUCCESS
                    End With

                End If
            End If
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Call in main application
    ''' Returns the boot loader version 
    ''' </summary>
    ''' <returns>SUCCESS = True</returns>
    ''' <remarks>BootLoaderVersion contains the results </remarks>
    Public Function GetBootLoaderVersion() As Boolean
        ' Called by BeginConnection; it is the only place mReaderInformation is created.
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.VersionNumber)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Result() As Byte

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            Result = ReceivedFrame.Payload
            If Not Result Is Nothing Then
                ' The reply must be five 32-bit values, 20 bytes, read in the order boot loader
                ' version, hardware version, firmware date, firmware version and supported
                ' protocols.
                If Result.Length = 20 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        mReaderInformation = New ReaderInformation
                        Dim Value As UInt32 = .ReadU32()
                        mReaderInformation.BootloaderVersion = Value.ToString("X8").Insert(6, ".").Insert(4, ".").Insert(2, ".")
                        mReaderInformation.HardwareVersion = .ReadU32()
                        Value = .ReadU32()
                        ' The eight hex digits are split as four, two and two, forming the string
                        ' "YYYY.MM.DD"; if the resulting string is not a valid date, CDate throws
                        ' InvalidCastException, which leaves this method and is not caught by
                        ' TxCmdRxRsp.
                        mReaderInformation.ApplicationFWDate = CDate(Value.ToString("X8").Insert(6, ".").Insert(4, "."))
                        mReaderInformation.ApplicationFWVersion = .ReadU32()
                        mReaderInformation.SupportedProtocols = .ReadU32()
                        OpSucess = SUCCESS

                    End With

                End If
            End If
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends an empty payload and succeeds only on a Success status; BeginConnection uses it to
    ''' leave the boot loader.
    ''' </summary>
    Public Function BootFirmware() As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.BootFirmware)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Changes the reader's rate first and then the host side, so the reader's acknowledgment is
    ''' still received at the old rate.
    ''' </summary>
    Public Function SetBaudRate(ByVal BaudRate As Integer) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetBaudRate)
        Dim Payload As ByteWriter
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Only values defined in the BaudRates enum are accepted; anything else throws before a
        ' frame is sent.
        If Not [Enum].IsDefined(GetType(BaudRates), BaudRate) Then
            Throw New InvalidArgException("Unsupported baud rate", "BaudRate")
        End If


        Payload = New ByteWriter(BigEndianMode)
        ' The rate is sent as a 4-byte integer, for example 9600 is written as the bytes 00 00 25
        ' 80 in BigEndianMode.
        Payload.WriteInt32(BaudRate)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
            If OpSucess Then
                ' The local port speed changes only after a Success reply; on failure both sides
                ' stay at the old rate.
                _mProtocol.BaudRate = BaudRate
            End If
        End If

        Return OpSucess
    End Function

    ''' <summary>
    ''' Populate prior to calling: mReaderInformation.ApplicationFWVersion
    ''' </summary>
    Public Function VerifyImageCRC() As Boolean
        ' Sends an empty payload and reports only whether the reader returned Success;
        ' BeginConnection calls it after loading the version block.
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.VerifyImageCRC)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Sends an empty payload and reports only whether the reader returned Success.
    ''' </summary>
    Public Function StartBootloader() As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.StartBootLoader)
        Dim ReceivedFrame As MercuryRspFrame = Nothing


        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function

    Public Function GetCurrentProgram(ByRef ProgCode As ProgramCodes) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetCurrentProgram)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' ProgCode is only written when the reply holds exactly one byte; otherwise the caller's
        ' value is left as it was.
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then

            If ReceivedFrame IsNot Nothing Then
                If ReceivedFrame.Payload.Length = 1 Then
                    ProgCode = CType(ReceivedFrame.Payload(0), ProgramCodes)

                End If
            End If
            ' The return value follows the frame status, so a Success reply with an unexpected
            ' length still returns True with ProgCode unchanged.
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)


        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Erases the data in the opted Flash Sector
    ''' </summary>
    ''' <param name="Password">The password provided for authentication.</param>
    ''' <param name="Sector">1 = erase Flash-Sector 1</param>
    ''' <remarks>Valid when the Boot-Loader is running.</remarks>
    Public Function EraseFlashSector(ByVal Password As UInt32, ByVal Sector As FlashMemorySector) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.EraseFlashSector)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Only Sector_1 and Sector_2 are accepted; any other value throws before anything is sent.
        If Sector <> FlashMemorySector.Sector_1 AndAlso Sector <> FlashMemorySector.Sector_2 Then
            Throw New InvalidArgException("Invalid Flash Sector", "Sector")
        End If
        Payload = New ByteWriter(BigEndianMode)
        ' Payload is the 4-byte password followed by the sector byte.
        Payload.WriteDWord(Password)
        Payload.WriteByte(CByte(Sector))

        Cmd.Payload = Payload.ToArray
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Write data to the opted Flash Sector
    ''' </summary>
    ''' <param name="Password">The password provided for authentication.</param>
    ''' <param name="StartAddress">The start address on the opted Flash Sector</param>
    ''' <param name="Sector">1 = write Flash-Sector 1</param>
    ''' <param name="Data">The array buffer containing the data to be written</param>
    ''' <remarks>
    ''' The data must be checksummed prior to be written to the Flash Sector.
    ''' The checksum is validated on the Readers side before actually writing the data down to the Flash Sector
    ''' The data length field includes only the data length and excludes any length values or checksum headers.  
    ''' The maximum data length is limited to 128 bytes per flash write operation.
    ''' The minimum Boot Loader version that supports CMD_WRITE_FLASH is 1.2.0.1.
    ''' 3G reader don’t support CMD_WRITE_FLASH Command.
    ''' </remarks>
    Public Function WriteFlashSector(ByVal Password As UInt32, ByVal StartAddress As UInt32, ByVal Sector As FlashMemorySector, ByVal Data() As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.WriteFlashSector)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Same sector rule as EraseFlashSector: only Sector_1 and Sector_2 reach the reader.
        If Sector <> FlashMemorySector.Sector_1 AndAlso Sector <> FlashMemorySector.Sector_2 Then
            Throw New InvalidArgException("Invalid Flash Sector", "Sector")
        End If
        Payload = New ByteWriter(BigEndianMode)
        ' Payload order is password, start address, sector byte, then the raw data bytes with no
        ' length prefix written here.
        Payload.WriteDWord(Password)
        Payload.WriteDWord(StartAddress)
        Payload.WriteByte(CByte(Sector))
        Payload.WriteBArray(Data)

        Cmd.Payload = Payload.ToArray
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' SectorSize is nullable so callers can tell an unparsed reply from a real size.
    ''' </summary>
    Public Function GetSectorSize(ByVal Sector As FlashMemorySector, ByRef SectorSize As UInt32?) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetSectorSize)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Cleared first, so it stays Nothing unless a 4-byte size is returned.
        SectorSize = Nothing
        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(Sector))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                If ReceivedFrame.Payload.Length = 4 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        SectorSize = .ReadU32()

                    End With
                End If
            End If
            ' Status decides the return value; a Success reply with a payload that is not 4 bytes
            ' returns True with SectorSize still Nothing.
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Modify the data in Flash's memory for protected data.
    ''' </summary>
    ''' <param name="Password">The password provided for authentication.</param>
    ''' <param name="StartAddress">The start address on the opted Flash Sector</param>
    ''' <param name="Sector">1 = write Flash-Sector 1</param>
    ''' <param name="Data">The array buffer containing the 32 bytes of data to be written</param>
    ''' <remarks>
    ''' This is used to write product data to the data region in Flash by Mercury-API 
    ''' This is only used once during the manufacturing process to store read-only reader specific information.
    ''' </remarks>
    Public Function ModifyFlashSector(ByVal Password As UInt32, ByVal StartAddress As UInt32, ByVal Sector As FlashMemorySector, ByVal Data() As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.ModifyFlashSector)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Same sector check and payload layout as WriteFlashSector, sent under the
        ' ModifyFlashSector command code.
        If Sector <> FlashMemorySector.Sector_1 AndAlso Sector <> FlashMemorySector.Sector_2 Then
            Throw New InvalidArgException("Invalid Flash Sector", "Sector")
        End If
        Dim Payload As New ByteWriter(BigEndianMode)
        Payload.WriteDWord(Password)
        Payload.WriteDWord(StartAddress)
        Payload.WriteByte(CByte(Sector))
        Payload.WriteBArray(Data)
        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends an empty payload and reports only whether the reader returned Success.
    ''' </summary>
    Public Function ClearTagBuffer() As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.ClearTagBuffer)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Performs a single-tag search and decodes one tag's metadata, EPC and CRC into a new RFIDTag;
    ''' EPCTagData is only replaced when the reply status is Success.
    ''' </summary>
    Public Function ReadTagSingle(ByRef EPCTagData As RFIDTag, ByVal Flags As MetaDataFlags, ByVal Timeout_ms As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SearchRead)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter
        Dim NumTagsRead As Byte = MercuryApi.TAG_SEARCH_NONE
        Payload = New ByteWriter(BigEndianMode)

        ' Request layout: 2-byte search timeout, option byte TAG_SEARCH_NONE, then the 2-byte
        ' metadata flags.
        Payload.WriteU16(Timeout_ms)
        Payload.WriteByte(NumTagsRead)
        Payload.WriteU16(CUShort(Flags))

        Cmd.Payload = Payload.ToArray

        ' The reply wait is the tag search timeout plus MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms,
        ' so longer searches also get a longer wait.
        If TxCmdRxRsp(Cmd, ReceivedFrame, CUShort(Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms)) Then
            If ReceivedFrame IsNot Nothing Then

                If ReceivedFrame.Status = StatusCode.Success Then
                    With New ByteReader(ReceivedFrame.Payload)

                        ' The first reply byte is the option byte echoed by the reader;
                        ' NumTagsRead is reused to hold it.
                        NumTagsRead = .ReadByte

                        ' When bits 4 and 5 of the option byte are both clear, the reply carries
                        ' its own flags and they replace the requested ones; for option 0x10,
                        ' (0x10 >> 4) And 3 is 1, so the requested flags are kept.
                        If ((NumTagsRead >> 4) And &H3) = &H0 Then
                            Flags = CType(.ReadU16, MetaDataFlags)
                        End If

                        EPCTagData = New RFIDTag

                        ' Metadata fields are read in this fixed order, each only when its flag
                        ' bit is set, so the order must match the reply layout or every later
                        ' field is misread.
                        If (Flags And MetaDataFlags.SearchFlag_ReadCount) = MetaDataFlags.SearchFlag_ReadCount Then
                            EPCTagData.ReadCount = .ReadByte
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_RedundantRSSI) = MetaDataFlags.SearchFlag_RedundantRSSI Then
                            EPCTagData.RSSI = .ReadSByte()
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_AntennaNumber) = MetaDataFlags.SearchFlag_AntennaNumber Then
                            EPCTagData.Antenna = .ReadByte
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_Frequency) = MetaDataFlags.SearchFlag_Frequency Then

                            ' Frequency, phase and GPIO are read only to move past their bytes;
                            ' their values are not stored on the tag.
                            Dim Frequency As Byte() = .ReadBArray(3)
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_Timestamp) = MetaDataFlags.SearchFlag_Timestamp Then
                            EPCTagData.TimeStamp = .ReadU32
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_Phase) = MetaDataFlags.SearchFlag_Phase Then
                            Dim Phase As UInt16 = .ReadU16
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_ProtocolID) = MetaDataFlags.SearchFlag_ProtocolID Then
                            EPCTagData.ProtocolID = .ReadByte
                        End If


                        If (Flags And MetaDataFlags.SearchFlag_TagType) = MetaDataFlags.SearchFlag_TagType Then
                            EPCTagData.TagDataLength = .ReadU16
                            ' The length is in bits, so 64 bits gives 4 words to read.
                            Dim lenWords As Integer = EPCTagData.TagDataLength \ 16
                            EPCTagData.TagData = .ReadU16Array(lenWords)
                        End If

                        If (Flags And MetaDataFlags.SearchFlag_GPIO) = MetaDataFlags.SearchFlag_GPIO Then
                            Dim GPIOStatus As Byte = .ReadByte
                        End If

                        ' read EPC
                        Dim EpcWordCount As Integer = CInt(.ReadU16 - 24) \ 16
                        Dim EPC() As UInt16 = .ReadU16Array(EpcWordCount)
                        ' The PC word is not taken from the reply here; MakePCWord builds it from
                        ' the word count before EpcToHexStr formats the EPC.
                        Dim PC As UInt16 = MakePCWord(EpcWordCount, False, 0)
                        EPCTagData.EPCData = EpcToHexStr(PC, EPC)
                        EPCTagData.EPCCRC = .ReadU16
                    End With
                End If
            End If
            ' Uses the same status as the decode above, so True means the tag fields were filled.
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)
    End Function

    Public Function ReadTagMultiple(ByVal Timeout_ms As UInt16, ByRef NumTagsRead As Byte) As Boolean
        ' Uses AntennaSelection.DEFAULT_ANTENNAS for the search.
        Return ReadTagMultiple(AntennaSelection.DEFAULT_ANTENNAS, Timeout_ms, NumTagsRead)
    End Function

    Public Function ReadTagMultiple(ByVal SearchFlags As AntennaSelection, ByVal Timeout_ms As UInt16, ByRef NumTagsRead As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.MultipleRead)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Preset to TAG_SEARCH_ERROR so a missing or malformed reply leaves an error marker rather
        ' than a stale count.
        NumTagsRead = MercuryApi.TAG_SEARCH_ERROR
        Payload = New ByteWriter(BigEndianMode)

        ' Request layout: 2-byte antenna selection flags then the 2-byte search timeout.
        Payload.WriteU16(CUShort(SearchFlags))
        Payload.WriteU16(Timeout_ms) ' Timeout        
        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            If Not ReceivedFrame Is Nothing Then
                ' The count is taken only from a one-byte reply; a longer reply leaves
                ' TAG_SEARCH_ERROR in NumTagsRead.
                If ReceivedFrame.Payload.Length = 1 Then
                    NumTagsRead = ReceivedFrame.Payload(0)
                End If

                ' NoTagsFound counts as success, so callers tell an empty search from a failure by
                ' NumTagsRead rather than by the return value.
                OpSucess = (ReceivedFrame.Status = StatusCode.Success OrElse ReceivedFrame.Status = StatusCode.NoTagsFound)
            End If
        End If
        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Multi-tag search that also asks the reader to read one block of tag memory per tag; the tags
    ''' and data are then fetched through GetTagsInBuffer.
    ''' </summary>
    Public Function ReadTagMultipleWithData(ByVal SearchFlags As AntennaSelection, ByVal Membank As MemoryBank, ByVal WordPtr As UInt32, ByVal WordCount As Byte, ByVal Timeout_ms As UInt16, ByRef NumTagsRead As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.MultipleRead)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        NumTagsRead = MercuryApi.TAG_SEARCH_ERROR
        Payload = New ByteWriter(BigEndianMode)
        ' The request starts with an option byte, then the flags, timeout, and an embedded
        ' read-data block described by the following bytes.
        Payload.WriteByte(MercuryApi.OPTION_BYTE_TAGDATA_SELECT)

        ' Forcing Bits 11 = 1 (include tagdata/epc len)
        Payload.WriteU16(CUShort(SearchFlags) Or CUShort(MetaDataFlags.SearchFlag_TagType))
        Payload.WriteU16(Timeout_ms) ' Timeout        

        Payload.WriteByte(MercuryApi.OPTION_BYTE_READ_TAG_DATA)
        ' Must set length of data structure
        Payload.WriteByte(MercuryApi.READ_DATASTRUCTURE_BYTE_COUNT)
        Payload.WriteByte(CByte(MercuryCmds.ReadTagData))
        Payload.WriteU16(MercuryApi.OPTIONAL_DATA_START_BYTE) ' Offset        
        Payload.WriteByte(0)
        Payload.WriteByte(CByte(Membank))


        ' Hardcoding for ONE WORDPOINTER/COUNT PAIR
        Payload.WriteDWord(WordPtr)
        Payload.WriteByte(WordCount)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            If Not ReceivedFrame Is Nothing Then
                ' Here any non-empty reply supplies the count from its first byte, unlike
                ' ReadTagMultiple which requires exactly one byte.
                If ReceivedFrame.Payload.Length >= 1 Then
                    NumTagsRead = ReceivedFrame.Payload(0)
                End If
                OpSucess = (ReceivedFrame.Status = StatusCode.Success OrElse ReceivedFrame.Status = StatusCode.NoTagsFound)
            End If
        End If
        Return (OpSucess)


    End Function

    ''' <summary>
    ''' Searches for tags with the given Tag Filter selection
    ''' </summary>
    ''' <returns>True, should be passed in every time, false if tag read/error occurs</returns>
    Public Function ReadTagMultipleWithTagFilterWithData(ByVal SearchFlags As AntennaSelection, ByVal TagFilter As SelectFilter, ByVal AccessPassword As UInt32, ByVal Timeout_ms As UInt16, ByRef NumTagsRead As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.MultipleRead)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Request layout: select option byte, read flags, timeout, 4-byte access password, then
        ' the filter bytes when a bit field is set.
        Payload.WriteByte(CByte(TagFilter.SelectOptions)) ' Select_Option 

        ' Returns full options
        Payload.WriteU16(CUShort(MetaDataFlags.SearchFlag_TagType)) ' Read Options (Lowbyte + Highbyte combine
        Payload.WriteU16(Timeout_ms) ' Timeout  
        Payload.WriteDWord(AccessPassword)
        If TagFilter.BitFieldSet Then
            ' Without BitFieldSet the request ends after the password, so the filter criteria are
            ' omitted.
            Payload.WriteBArray(TagFilter.GetBytes)
        End If
        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            If ReceivedFrame IsNot Nothing Then
                ' Module version for M5e expects the error not have payload
                ' and ignores the tagscount return value. M6e used 1 vs. 0
                ' in this situtation.  Hence following code changes for compound 
                ' return value.
                If ReceivedFrame.Payload.Length >= 1 Then
                    NumTagsRead = ReceivedFrame.Payload(0)

                    ' M6e full error status codes now returned. Verify exact no tag
                    ' error prior to accepting "SUCCESS" in this one situation on
                    ' single gen command.
                    If ReceivedFrame.Status = StatusCode.Success OrElse ReceivedFrame.Status = StatusCode.NoTagsFound Then
                        ' A count byte with Success or NoTagsFound status is accepted; with any
                        ' other status the method returns FAILURE even though the count was
                        ' stored.
                        OpSucess = True
                    End If

                Else
                    ' An empty payload is only accepted with NoTagsFound; Success with an empty
                    ' payload returns FAILURE.
                    If ReceivedFrame.Status = StatusCode.NoTagsFound Then
                        OpSucess = SUCCESS
                    Else
                        OpSucess = FAILURE
                    End If
                End If

            End If
        End If

        Return OpSucess
    End Function


    ''' <summary>
    ''' Call in from the main application
    ''' Read data of the EPC on the next card in the search list
    ''' Front end will call ReadMultiple command to get the total number of card first. Then it will call this command subsequently to get the EPC and Data for specifc MemBank of each card
    ''' </summary>
    ''' <param name="MemBank"></param>
    ''' <param name="WordPointer"></param>
    ''' <param name="WordCount">maximum of 127 words for Mercury5e, 36 words for Mercury4</param>
    ''' <param name="Data"></param>
    ''' <param name="Timeout_ms"></param>
    Public Function ReadTagData(ByVal MemBank As MemoryBank, ByVal WordPointer As UInt32, ByVal WordCount As Byte, ByRef Data() As UInt16, ByVal Timeout_ms As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.ReadTagData)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter


        Payload = New ByteWriter(BigEndianMode)
        ' Request layout: 2-byte timeout, option byte, bank byte, 4-byte word pointer, then the
        ' word count.
        Payload.WriteU16(Timeout_ms) ' Timeout
        Payload.WriteByte(MercuryApi.OPTION_BYTE_TAGDATA_SELECT)
        Payload.WriteByte(CByte(MemBank))
        Payload.WriteDWord(WordPointer)
        Payload.WriteByte(WordCount)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            If ReceivedFrame IsNot Nothing Then
                ' Check for correct size
                If ReceivedFrame.Payload.Length = (2 + (WordCount * 2)) Then
                    With New ByteReader(ReceivedFrame.Payload)
                        ' The first reply byte is skipped before the words are read.
                        .ReadByte()
                        Data = .ReadU16Array(WordCount)

                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Derives the count from the buffer's read and write indexes: read index 2 and write index 7
    ''' give 5 tags.
    ''' </summary>
    Public Function GetNumberTagsInBuffer(ByRef TagsInBuffer As Integer) As Boolean
        Dim ReadIndex As UInt16 = 0
        Dim WriteIndex As UInt16 = 0
        Dim OpSucess As Boolean = FAILURE

        ' Zeroed first so a failed query reports 0 tags.
        TagsInBuffer = 0
        If GetNumberTagsInBuffer(ReadIndex, WriteIndex) Then
            TagsInBuffer = WriteIndex - ReadIndex
            OpSucess = SUCCESS
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends GetTagIDBuffer with an empty payload; GetTagsInBuffer sends the same command with
    ''' flags to fetch tag records instead.
    ''' </summary>
    Public Function GetNumberTagsInBuffer(ByRef ReadIndex As UInt16, ByRef WriteIndex As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetTagIDBuffer)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                ' The indexes are set only from an exact 4-byte reply; otherwise the caller's
                ' values stay.
                If ReceivedFrame.Payload.Length = 4 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        ReadIndex = .ReadU16
                        WriteIndex = .ReadU16
                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Fetches tag records from the reader's buffer after a multi-tag search, decoding each record
    ''' with the metadata layout the caller requested.
    ''' </summary>
    Public Function GetTagsInBuffer(ByVal Flags As MetaDataFlags, ByRef TagList As List(Of RFIDTag)) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetTagIDBuffer)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' A new empty list is always returned, even when the query fails.
        TagList = New List(Of RFIDTag)
        Payload = New ByteWriter(BigEndianMode)
        ' Request layout: 2-byte metadata flags followed by a zero option byte.
        Payload.WriteU16(CUShort(Flags))
        Payload.WriteByte(0)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                If ReceivedFrame.Payload.Length >= 4 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        ' Reply header is the echoed flags, option byte and tag count; the records
                        ' are decoded with the requested Flags, not with ResponseFlags.
                        Dim ResponseFlags As UInt16 = .ReadU16
                        Dim ResponseOption As Byte = .ReadByte
                        Dim NumTags As Byte = .ReadByte
                        If NumTags > 0 Then
                            Do While Not .EOF
                                Dim Tag As New RFIDTag

                                ' The field order below must match the reply layout; unlike
                                ' ReadTagSingle, phase is stored on the tag here.
                                If (Flags And MetaDataFlags.SearchFlag_ReadCount) = MetaDataFlags.SearchFlag_ReadCount Then
                                    Tag.ReadCount = .ReadByte
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_RedundantRSSI) = MetaDataFlags.SearchFlag_RedundantRSSI Then
                                    Tag.RSSI = .ReadSByte()
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_AntennaNumber) = MetaDataFlags.SearchFlag_AntennaNumber Then
                                    Tag.Antenna = .ReadByte
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_Frequency) = MetaDataFlags.SearchFlag_Frequency Then
                                    ' Read only to move past the 3 frequency bytes; the value is
                                    ' not stored.
                                    Dim Frequency As Byte() = .ReadBArray(3)
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_Timestamp) = MetaDataFlags.SearchFlag_Timestamp Then
                                    Tag.TimeStamp = .ReadU32
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_Phase) = MetaDataFlags.SearchFlag_Phase Then
                                    Tag.Phase = .ReadU16
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_ProtocolID) = MetaDataFlags.SearchFlag_ProtocolID Then
                                    Tag.ProtocolID = .ReadByte
                                End If

                                If (Flags And MetaDataFlags.SearchFlag_TagType) = MetaDataFlags.SearchFlag_TagType Then
                                    Tag.TagDataLength = .ReadU16
                                    ' Tag data length is in bits, so 32 bits reads 2 words.
                                    Dim lenWords As Integer = Tag.TagDataLength \ 16
                                    Tag.TagData = .ReadU16Array(lenWords)
                                End If

                                ' read EPC
                                Dim EpcBitLength As UInt16 = .ReadU16
                                Dim PC As UInt16 = .ReadU16
                                ' Here the bit length also covers the PC word and CRC, so 32 bits
                                ' are removed: 128 bits gives (128 - 32) \ 16 = 6 EPC words.
                                Dim EpcWordCount As Integer = (EpcBitLength - 32) \ 16
                                Dim EPC() As UInt16 = .ReadU16Array(EpcWordCount)
                                ' The PC word comes from the reply in this method, whereas
                                ' ReadTagSingle builds it.
                                Tag.EPCData = EpcToHexStr(PC, EPC)
                                Tag.EPCCRC = .ReadU16

                                TagList.Add(Tag)
                                ' Stops once the reported count is reached, so any trailing bytes
                                ' after the last record are ignored; the loop also stops at the
                                ' end of the payload.
                                If TagList.Count >= NumTags Then
                                    Exit Do
                                End If
                            Loop
                        End If
                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Writes words into a tag memory bank using a select filter and access password; the reply
    ''' wait is the caller's timeout plus the MercuryApi default.
    ''' </summary>
    Public Function C1G2WriteMemoryBank(ByVal WordPointer As UInt32, ByVal Bank As MemoryBank, ByVal AccessPassword As UInt32, ByVal TagFilter As SelectFilter, ByVal Data() As UInt16, ByVal Timeout_ms As UInt16) As Boolean
        ' A bank value outside the MemoryBank enum throws before any frame is built.
        If Not [Enum].IsDefined(GetType(MemoryBank), Bank) Then
            Throw New ArgumentOutOfRangeException("Bank", "Invalid memory bank")
        End If

        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.WriteTagData)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Uses the ByteWriter default constructor rather than BigEndianMode, as do the other tag
        ' write, kill and lock methods.
        Payload = New ByteWriter()
        ' Layout: timeout, select option, word pointer, bank, password, optional filter bytes,
        ' then the data words.
        Payload.WriteU16(Timeout_ms)
        Payload.WriteByte(CByte(TagFilter.SelectOptions))
        Payload.WriteDWord(WordPointer)
        Payload.WriteByte(CByte(Bank))
        Payload.WriteDWord(AccessPassword)
        If TagFilter.BitFieldSet Then
            Payload.WriteBArray(TagFilter.GetBytes)
        End If
        Payload.WriteU16Array(Data)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Variant without a filter: the timeout field is fixed at 1000, the select option is 0, and
    ''' the reply wait is the default 2500 ms.
    ''' </summary>
    Public Function C1G2WriteMemoryBank(ByVal WordPointer As UInt32, ByVal Bank As MemoryBank, ByVal AccessPassword As UInt32, ByVal Data() As UInt16) As Boolean
        If Not [Enum].IsDefined(GetType(MemoryBank), Bank) Then
            Throw New ArgumentOutOfRangeException("Bank", "Invalid memory bank")
        End If

        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.WriteTagData)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter()
        Payload.WriteU16(1000)
        Payload.WriteByte(0)
        Payload.WriteDWord(WordPointer)
        Payload.WriteByte(CByte(Bank))
        Payload.WriteDWord(AccessPassword)
        Payload.WriteU16Array(Data)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Layout is the timeout, a zero 16-bit field, then the EPC words; the reply wait adds this
    ''' class's 2500 ms constant to the timeout.
    ''' </summary>
    Public Function C1G2WriteTagEPC(ByVal EPCData() As UInt16, ByVal Timeout_ms As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.WriteTagEPC)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter()
        Payload.WriteU16(Timeout_ms)
        Payload.WriteU16(0)
        Payload.WriteU16Array(EPCData)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, CUShort(Timeout_ms + DEFAULT_MERCURY_RSP_TIMEOUT_ms)) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Layout is a fixed 1000 timeout field, select option, kill password, a zero byte and then the
    ''' filter bytes when a bit field is set; the reply wait is the default.
    ''' </summary>
    Public Function C1G2KillTag(ByVal KillPassword As UInt32, ByVal TagFilter As SelectFilter) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.KillTag)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter()
        Payload.WriteU16(1000)
        Payload.WriteByte(CByte(TagFilter.SelectOptions))
        Payload.WriteDWord(KillPassword)
        Payload.WriteByte(0)
        If TagFilter.BitFieldSet Then
            Payload.WriteBArray(TagFilter.GetBytes)
        End If

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function C1G2LockTag(ByVal AccessPassword As UInt32, ByVal MaskBits As UInt16, ByVal ActionBits As UInt16, ByVal TagFilter As SelectFilter, ByVal Timeout_ms As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.LockTag)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' A select option of 0 is refused with ArgumentException before anything is sent, so
        ' locking always needs a filter option.
        If CByte(TagFilter.SelectOptions) = 0 Then
            Throw New ArgumentException("Unsupported select option for locking a tag")
        End If

        Payload = New ByteWriter()
        Payload.WriteU16(Timeout_ms)
        Payload.WriteByte(CByte(TagFilter.SelectOptions))
        Payload.WriteDWord(AccessPassword)
        ' The mask and action words follow the password as two 16-bit values, then the optional
        ' filter bytes.
        Payload.WriteU16(MaskBits)
        Payload.WriteU16(ActionBits)
        If TagFilter.BitFieldSet Then
            Payload.WriteBArray(TagFilter.GetBytes)
        End If

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame, Timeout_ms + MercuryApi.DEFAULT_MERCURY_RSP_TIMEOUT_ms) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return OpSucess
    End Function

    Public Function SetSingleTagAntennaPort(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetAntennaPort)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Option 1 sends one transmit and receive port pair; SetMultiTagAntennaPort uses option 2
        ' with the same layout.
        Payload.WriteByte(&H1)
        Payload.WriteByte(CByte(TxPort))
        Payload.WriteByte(CByte(RxPort))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetMultiTagAntennaPort(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetAntennaPort)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(&H2)
        Payload.WriteByte(CByte(TxPort))
        Payload.WriteByte(CByte(RxPort))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends option 2 followed by one transmit and receive byte pair per logical antenna, so two
    ''' antennas give a 5-byte payload.
    ''' </summary>
    Public Function SetMultiAntennaSearchConfigurations(ByVal LogicalAnts As List(Of LogicalAntenna)) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetAntennaPort)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' A null or empty list returns FAILURE without sending anything.
        If LogicalAnts Is Nothing OrElse LogicalAnts.Count < 1 Then
            Return FAILURE
        End If

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(&H2)
        For Each LogicalAnt As LogicalAntenna In LogicalAnts
            Payload.WriteByte(LogicalAnt.TxAntenna)
            Payload.WriteByte(LogicalAnt.RxAntenna)
        Next

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return OpSucess
    End Function

    ''' <summary>
    ''' Power is in hundredths of a dBm, so 2500 sets 25.00 dBm; the cached limits used by the power
    ''' properties are not refreshed here.
    ''' </summary>
    Public Function SetReadTxPower(ByVal TxPower_cdBm As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetReadTxPower)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteU16(TxPower_cdBm)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Same hundredths-of-a-dBm unit as SetReadTxPower, sent under the write power command code.
    ''' </summary>
    Public Function SetWriteTxPower(ByVal TxPower_cdBm As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetWriteTxPower)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteU16(TxPower_cdBm)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends the protocol as a single 16-bit value and reports only whether the reader returned
    ''' Success.
    ''' </summary>
    Public Function SetCurrentTagProtocol(ByVal CurrentProtocol As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetCurrentTagProtocol)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteU16(CurrentProtocol)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetFrequencyHopTable(ByVal HopTable() As UInt32) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetFrequencyHopTable)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' At most 62 entries are allowed, which is 248 payload bytes at four bytes each; a null
        ' table throws NullReferenceException here.
        If HopTable.Length > 62 Then
            Throw New ArgumentOutOfRangeException("HopTable", "Too many entries in the hop table")
        End If

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteU32Array(HopTable)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetRegulatoryHopTime(ByVal RegulatoryHopTime_ms As UInt32) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetRegulatoryHopTime)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Option byte 1 precedes the 4-byte hop time.
        Payload.WriteByte(&H1)
        Payload.WriteDWord(RegulatoryHopTime_ms)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetUserGPOutputs(ByVal Output As GPOutput, ByVal Value As Boolean) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetUserGPOutputs)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Payload is the output number byte followed by the value written by WriteBool.
        Payload.WriteByte(CByte(Output))
        Payload.WriteBool(Value)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function GetUserGPOutputs(ByRef Outputs() As Boolean) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetUserGPOutputs)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                ' Only an exact 2-byte reply replaces Outputs, with a new two-element array, one
                ' entry per byte.
                If ReceivedFrame.Payload.Length = 2 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        Outputs = New Boolean(1) {}
                        Outputs(0) = .ReadBool
                        Outputs(1) = .ReadBool
                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' After the region change succeeds, the power limits are re-read, because MinTxPower_dBm and
    ''' MaxTxPower_dBm use them.
    ''' </summary>
    Public Function SetCurrentRegion(ByVal Region As RegionCodes) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetCurrentRegion)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(Region))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        If OpSucess Then
            ' Refresh the Min/Max Read Power for the new region
            OpSucess = GetReadTxPower(0, mMaxTxPower_cdBm, mMinTxPower_cdBm)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Sends the mode as one byte and reports only whether the reader returned Success.
    ''' </summary>
    Public Function SetPowerMode(ByVal PMode As PowerMode) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetPowerMode)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(PMode))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetUserMode(ByVal Mode As UserMode) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetUserMode)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' A mode value of 0 is refused before anything is sent.
        If CByte(Mode) = 0 Then
            Throw New InvalidArgException("Unsupported user mode", "Mode")
        End If

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(Mode))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function SetReaderConfiguration(ByVal ConfigCode As ReaderConfigCode, ByVal Value As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetReaderConfiguration)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Option byte 1 precedes the configuration key and its one-byte value.
        Payload.WriteByte(&H1)
        Payload.WriteByte(CByte(ConfigCode))
        Payload.WriteByte(Value)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' ParamOption and Value are appended only when they have values, so with both Nothing the
    ''' payload is just the protocol and parameter bytes.
    ''' </summary>
    Public Function SetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, ByVal ParamOption As Byte?, ByVal Value As Byte?) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.SetProtocolParameter)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(Protocol))
        Payload.WriteByte(Parameter)
        If ParamOption.HasValue Then
            Payload.WriteByte(ParamOption.Value)
        End If
        If Value.HasValue Then
            Payload.WriteByte(Value.Value)
        End If

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function GetHardwareVersion(ByVal Flags As Byte, ByRef Data() As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetHardwareVersion)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Payload is a zero option byte then the caller's flags; GetSerialNumber passes &H40.
        Payload.WriteByte(0)
        Payload.WriteByte(Flags)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            ' The whole payload is handed back whatever its status, so callers should check the
            ' return value before using Data.
            Data = ReceivedFrame.Payload
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Get the Serial Number
    ''' </summary>
    ''' <param name="SerialNumber">read only property that contains the results</param>
    ''' <returns>SUCCESS or FAILURE</returns>
    Public Function GetSerialNumber(ByRef SerialNumber As String) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Bytes() As Byte = Nothing
        Dim NumBytes As Byte = 0

        SerialNumber = Nothing
        ' The reply is length-prefixed: the first byte is the character count and the rest are
        ' ASCII bytes.
        If GetHardwareVersion(&H40, Bytes) Then
            NumBytes = Bytes(0)

            ' The prefix must match exactly: a reply of 6 bytes starting with 5 gives a
            ' five-character serial number, while any mismatch leaves SerialNumber Nothing.
            If Bytes.Length = NumBytes + 1 Then
                SerialNumber = Text.Encoding.ASCII.GetString(ArrayEx.GetSubset(Of Byte)(Bytes, 1, NumBytes))
                OpSucess = SUCCESS

            End If
        Else
            OpSucess = FAILURE
        End If

        Return OpSucess
    End Function

    Public Function GetAntennaConfiguration(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetAntennaConfiguration)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Sends the option byte and the two port numbers; only the reply status is used.
        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(MercuryApi.OPTION_BYTE_TAGDATA_SELECT)
        Payload.WriteByte(CByte(TxPort))
        Payload.WriteByte(CByte(RxPort))


        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    Public Function GetReadTxPower(ByRef TxPower_cdBm As Int16, ByRef MaxTxPower_cdBm As Int16, ByRef MinTxPower_cdBm As Int16) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetReadTxPower)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' All three outputs start as POWER_CENTIDBM_INVALID, so any value not read back stays
        ' marked invalid.
        TxPower_cdBm = MercuryApi.POWER_CENTIDBM_INVALID
        MaxTxPower_cdBm = MercuryApi.POWER_CENTIDBM_INVALID
        MinTxPower_cdBm = MercuryApi.POWER_CENTIDBM_INVALID

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(MercuryApi.OPTION_BYTE_READ_TAG_DATA)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                ' The reply must be exactly 7 bytes: the option byte and three signed 16-bit
                ' values.
                If ReceivedFrame.Payload.Length = 7 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        Dim optionByte As Byte = .ReadByte
                        TxPower_cdBm = .ReadInt16

                        ' The max and min limits are kept only when the reader echoes
                        ' OPTION_BYTE_TXTEST; otherwise they keep the invalid marker.
                        If optionByte = MercuryApi.OPTION_BYTE_TXTEST Then
                            MaxTxPower_cdBm = .ReadInt16
                            MinTxPower_cdBm = .ReadInt16
                        End If

                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function


    Public Function GetWriteTxPower(ByRef TxPower_cdBm As UInt16) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetWriteTxPower)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(MercuryApi.OPTION_BYTE_READ_TAG_DATA)

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            ' Any reply of 5 bytes or more is parsed; the limit words are read only to move past
            ' them and are then discarded.
            If ReceivedFrame IsNot Nothing AndAlso ReceivedFrame.Payload.Length >= 5 Then
                With New ByteReader(ReceivedFrame.Payload)
                    Dim optionByte As Byte = .ReadByte
                    TxPower_cdBm = .ReadU16
                    If optionByte = MercuryApi.OPTION_BYTE_TXTEST Then
                        Dim MaxTxPower_cdBm As UInt16 = .ReadU16
                        Dim MinTxPower_cdBm As UInt16 = .ReadU16
                    End If

                End With
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Get the current tag protocol
    ''' </summary>
    ''' <param name="CurrentProtocol">read only property that contains the results</param>
    Public Function GetCurrentTagProtocol(ByRef CurrentProtocol As ApplicationProtocol) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetCurrentTagProtocol)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            ' The protocol is set only from an exact 2-byte reply; otherwise the caller's value
            ' stays.
            If ReceivedFrame IsNot Nothing AndAlso ReceivedFrame.Payload.Length = 2 Then
                With New ByteReader(ReceivedFrame.Payload)
                    CurrentProtocol = CType(.ReadU16(), ApplicationProtocol)
                End With
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)


        End If
        Return (OpSucess)

    End Function

    Public Function GetFrequencyHopTable(ByRef HopTable() As UInt32) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetFrequencyHopTable)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Cleared first, so it stays Nothing when no reply arrives.
        HopTable = Nothing
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                With New ByteReader(ReceivedFrame.Payload)
                    ' One entry per 4 bytes, rounding down: a 10-byte payload gives 2 entries and
                    ' the last 2 bytes are ignored.
                    HopTable = .ReadU32Array(ReceivedFrame.Payload.Length \ 4)
                End With
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)

        End If
        Return (OpSucess)

    End Function

    Public Function GetRegulatoryHopTime(ByRef RegulatoryHopTime_ms As UInt32) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetRegulatoryHopTIme)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(MercuryApi.OPTION_BYTE_READ_TAG_DATA)

        Cmd.Payload = Payload.ToArray
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            ' The reply must be 5 bytes: an option byte, which is skipped, then the 4-byte hop
            ' time.
            If (ReceivedFrame IsNot Nothing) AndAlso ReceivedFrame.Payload.Length = 5 Then
                With New ByteReader(ReceivedFrame.Payload)
                    Dim OptionByte As Byte = .ReadByte
                    RegulatoryHopTime_ms = .ReadU32

                End With
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)


        End If
        Return (OpSucess)
    End Function

    Public Function GetUserGPInputs(ByRef Input1 As Boolean, ByRef Input2 As Boolean) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetUserGPInputs)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Both inputs start False so a failed or short reply reports them as off.
        Input1 = False
        Input2 = False

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing Then
                If ReceivedFrame.Payload.Length = 2 Then
                    With New ByteReader(ReceivedFrame.Payload)
                        Input1 = .ReadBool
                        Input2 = .ReadBool
                    End With
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)


        End If
        Return (OpSucess)

    End Function

    Public Function GetCurrentRegion(ByRef Region As RegionCodes) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetCurrentRegion)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                ' Region is changed only by a one-byte reply; in BeginConnection a missing value
                ' leaves mCurrentRegion NotSet, which keeps the power properties in fallback mode.
                If ReceivedFrame.Payload.Length = 1 Then
                    Region = CType(ReceivedFrame.Payload(0), RegionCodes)

                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Get current power mode
    ''' </summary>
    ''' <param name="PMode"></param>
    ''' <remarks>
    ''' This parameter applies to the M6E Nano only.
    ''' In most cases, PowerMode_FullSpeed. Full power mode is used. For Application and Firmware Update CRC, Full power mode must be selected.
    ''' </remarks>
    Public Function GetPowerMode(ByRef PMode As PowerMode) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetPowerMode)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                ' Only a one-byte reply sets PMode; otherwise the caller's value stays.
                If ReceivedFrame.Payload.Length = 1 Then
                    PMode = CType((ReceivedFrame.Payload(0)), PowerMode)

                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)
    End Function

    Public Function GetUserMode(ByRef Mode As UserMode) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetUserMode)
        Dim ReceivedFrame As MercuryRspFrame = Nothing


        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                ' Only a one-byte reply sets Mode; otherwise the caller's value stays.
                If ReceivedFrame.Payload.Length = 1 Then
                    Mode = CType(ReceivedFrame.Payload(0), UserMode)

                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)
    End Function

    Public Function GetReaderConfiguration(ByVal ConfigCode As ReaderConfigCode, ByRef Value As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetReaderConfiguration)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Payload is the option byte then the configuration key; only a one-byte reply sets Value.
        Payload.WriteByte(MercuryApi.OPTION_BYTE_TAGDATA_SELECT)
        Payload.WriteByte(CByte(ConfigCode))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                If ReceivedFrame.Payload.Length = 1 Then
                    Value = ReceivedFrame.Payload(0)
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Get Protocol Parameters for "one and only" current protocol
    ''' </summary>
    ''' <param name="Protocol">Protocol in question</param>
    ''' <param name="Parameter">Parameter in question</param>
    ''' <param name="Value">To contain the result</param>
    Public Function GetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, ByRef Value As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetProtocolParameter)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        ' Payload is the protocol byte and parameter byte; only a one-byte reply sets Value.
        Payload = New ByteWriter(BigEndianMode)
        Payload.WriteByte(CByte(Protocol))
        Payload.WriteByte(Parameter)

        Cmd.Payload = Payload.ToArray
        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                If ReceivedFrame.Payload.Length = 1 Then
                    Value = ReceivedFrame.Payload(0)
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)


        End If
        Return (OpSucess)

    End Function

    Public Function GetReaderStatistics(ByVal RequestedStatFlag As StatisticsFlag, ByRef Value As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetReaderStatistics)
        Dim ReceivedFrame As MercuryRspFrame = Nothing
        Dim Payload As ByteWriter

        Payload = New ByteWriter(BigEndianMode)
        ' Payload is the option byte then the requested statistic flag.
        Payload.WriteByte(MercuryApi.OPTION_BYTE_READ_TAG_DATA)
        Payload.WriteByte(CByte(RequestedStatFlag))

        Cmd.Payload = Payload.ToArray

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                ' The reply repeats the option and flag bytes, then the statistic's value.
                If ReceivedFrame.Payload.Length = 3 Then
                    ' Value is left unchanged if the reply is not exactly three bytes.
                    Value = ReceivedFrame.Payload(2)
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)

        End If
        Return (OpSucess)

    End Function

    Public Function GetAvailableProtocols(ByRef AvailableProtocols As ApplicationProtocol()) As Boolean
        Dim OpSucess As Boolean = FAILURE
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetAvailableProtocols)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Cleared first, so it stays Nothing when no usable reply arrives.
        AvailableProtocols = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If ReceivedFrame IsNot Nothing AndAlso ReceivedFrame.Payload.Length >= 2 Then
                With New ByteReader(ReceivedFrame.Payload)
                    ' One protocol per 16-bit word, so a 6-byte payload gives three protocols.
                    AvailableProtocols = CType(.ReadU16Array(ReceivedFrame.Payload.Length \ 2), ApplicationProtocol())
                End With
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)

        End If
        Return (OpSucess)
    End Function

    Public Function GetAvailableRegions(ByRef AvailableRegions As List(Of RegionCodes)) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetAvailableRegions)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        ' Always a new list, so a failed query leaves an empty list rather than the old one;
        ' BeginConnection stores it into mAvailableRegions.
        AvailableRegions = New List(Of RegionCodes)

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                If ReceivedFrame.Payload.Length >= 1 Then
                    Dim Regions() As Byte = ReceivedFrame.Payload
                    Dim I As Integer = 0
                    ' Each payload byte is one region code, kept in the reader's order, so
                    ' GetValidRegion's fallback is the first code reported.
                    Do While I < Regions.Length
                        Dim Region As RegionCodes = CType(Regions(I), RegionCodes)
                        AvailableRegions.Add(Region)
                        I += 1
                    Loop
                End If
            End If

            OpSucess = (ReceivedFrame.Status = StatusCode.Success)

        End If

        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Current temp in degrees Celsius
    ''' </summary>
    ''' <param name="TempDegreesC">To contain the result returned from the Reader</param>
    Public Function GetCurrentTemperature(ByRef TempDegreesC As Byte) As Boolean
        Dim OpSucess As Boolean = FAILURE 'failed
        Dim Cmd As MercuryCmdFrame = New MercuryCmdFrame(MercuryCmds.GetTemperature)
        Dim ReceivedFrame As MercuryRspFrame = Nothing

        If TxCmdRxRsp(Cmd, ReceivedFrame) Then
            If Not ReceivedFrame Is Nothing Then
                ' Only a one-byte reply sets the temperature; otherwise the caller's value stays.
                If ReceivedFrame.Payload.Length = 1 Then
                    TempDegreesC = ReceivedFrame.Payload(0)
                End If
            End If
            OpSucess = (ReceivedFrame.Status = StatusCode.Success)
        End If

        Return (OpSucess)

    End Function

    ''' <summary>
    ''' Transmit the command frame to the MercuryProtocol layer and wait for a response  from the Reader.
    ''' </summary>
    ''' <param name="Cmd">The crafted command frame</param>
    ''' <param name="Rsp">Param used to hold the response revd from the Reader. Maybe nothing if error</param>
    ''' <param name="RspTimeOut_ms">
    ''' The time-out period that we should wait to get the response from the Reader.
    ''' The default value of DEFAULT_MERCURY_RSP_TIMEOUT_ms is used in cases the basic commands
    ''' or those that do not frequently change the state of the Reader. This period can be 
    ''' increased by the caller if this function does not return anything in which case DEFAULT_MERCURY_RSP_TIMEOUT_ms can be
    ''' be increased as a last resort.
    ''' </param>
    ''' <returns>
    ''' SUCCESS if the response is non-empty, 
    ''' FAILURE when no response (empty or preset time duration has elapsed) received from the Reader or 
    ''' if there was any error.
    ''' Protect all error handling logic from the upper layers
    ''' No response back from the Reader may indicate a breakdown in communication.
    ''' </returns>
    Protected Function TxCmdRxRsp(ByVal Cmd As MercuryCmdFrame, ByRef Rsp As MercuryRspFrame, Optional ByVal RspTimeOut_ms As Integer = DEFAULT_MERCURY_RSP_TIMEOUT_ms) As Boolean
        ' This check sits outside the Try, so a closed port raises InvalidOpException to the
        ' caller instead of returning FAILURE.
        If Not _mProtocol.IsOpen Then
            Throw New InvalidOpException("Port was not open")
        End If

        Dim OpSucess As Boolean = FAILURE

        Try

            ' No receive is attempted if sending failed.
            If TxCmd(Cmd) Then
                OpSucess = RxRsp(Rsp, RspTimeOut_ms)
            End If
        Catch ex As Exception
            LogIt(LogLevel.Fatal, "TxCmdRxRsp() caught an exception: {0}", ErrEx(ex))
        End Try

        ' True means a frame arrived, even one with an error status; each command method then
        ' checks ReceivedFrame.Status itself.
        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Send a command frame to the Reader
    ''' </summary>
    ''' <param name="Cmd"></param>
    ''' <returns>SUCCESS = SUCCESSFUL / FAILURE = Error</returns>
    Protected Function TxCmd(ByVal Cmd As MercuryCmdFrame) As Boolean
        If Not _mProtocol.IsOpen Then
            Throw New InvalidOpException("Port was not open")
        End If

        Dim OpSucess As Boolean = FAILURE 'failed

        Try
            DebugPrintMePayload("TxCmd: Sending", Cmd)
            If _mProtocol.SendMsg(Cmd) Then
                OpSucess = SUCCESS
            Else
                ' A failed send marks the connection down, so IsConnected returns False until a
                ' later reply succeeds.
                mConnectionStatus = FAILURE
                LogIt(LogLevel.Warn, "TxCmd: Failure. - {0}", Cmd.ToString)
            End If
        Catch ex As Exception
            LogIt(LogLevel.Fatal, "TxCmd() caught an exception: {0}", ErrEx(ex))
        End Try

        Return OpSucess
    End Function


    ''' <summary>
    ''' Attempt to rcv a response from the reader callback
    ''' </summary>
    ''' <param name="Rsp">This is set when the response is successfully rcvd from the reader.</param>
    ''' <param name="TimeOut_ms">Amount of time, in milliseconds, to wait for a response from the Reader</param>
    ''' <returns>
    ''' SUCCESS when a response was received, FAILURE otherwise
    ''' </returns>
    Protected Function RxRsp(ByRef Rsp As MercuryRspFrame, ByVal TimeOut_ms As Integer) As Boolean
        If Not _mProtocol.IsOpen Then
            Throw New InvalidOpException("Port was not open")
        End If
        Dim OpSucess As Boolean = FAILURE 'failed
        ' Both are reset before waiting so a status or frame from an earlier exchange never
        ' survives a failed receive.
        mLastStatus = StatusCode.Null
        Rsp = Nothing


        Try
            Rsp = CType(_mProtocol.RcvMsg(TimeOut_ms), MercuryRspFrame)

            If Not Rsp Is Nothing Then
                ' Any received frame marks the link up, whatever status code it carries.
                mConnectionStatus = True
                DebugPrintMePayload("RxRsp: Received", Rsp)
                OpSucess = True

                mLastStatus = CType(Rsp.Status, StatusCode)

            Else
                mConnectionStatus = False
                ' A timeout or missing frame is recorded as RecvResponseFailure and marks the
                ' connection down.
                mLastStatus = StatusCode.RecvResponseFailure
                LogIt(LogLevel.Warn, "RxRsp: Failed to receive response.")

            End If
        Catch ex As Exception
            LogIt(LogLevel.Fatal, "RxRsp() caught an exception: {0}", ErrEx(ex))
        End Try

        Return (OpSucess)
    End Function

    ''' <summary>
    ''' Helper to log command responses
    ''' </summary>
    Protected Shared Sub DebugPrintMePayload(ByVal Label As String, ByVal Frame As MercuryFrame)

    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call skip releasing the protocol object.
    ''' </summary>
    Dim disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The protocol object is only disposed when called through Dispose(), not from a
                ' finalizer path.
                If _mProtocol IsNot Nothing Then
                    _mProtocol.Dispose()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Called after the managed cleanup so the object is not queued for finalization again.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
