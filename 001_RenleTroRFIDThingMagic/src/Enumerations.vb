' Values of the reader module's serial protocol (opcodes, status codes, flags), as the module's
' documentation gives them where it gives them.
Namespace Enumerations

    ''' <summary>
    ''' Opcodes go in the third byte of a frame: MercuryProtocol casts a received command's opcode
    ''' byte to this type, and MercuryFrame.ToString prints it by name. Each Set opcode here is its
    ''' Get opcode plus &amp;H30; for example, GetReadTxPower is &amp;H62 and SetReadTxPower is
    ''' &amp;H92.
    ''' </summary>
    Public Enum MercuryCmds As Byte
        ReadFlash = &H2
        VersionNumber = &H3
        BootFirmware = &H4
        SetBaudRate = &H6
        EraseFlashSector = &H7
        VerifyImageCRC = &H8
        StartBootLoader = &H9
        GetCurrentProgram = &HC
        WriteFlashSector = &HD
        GetSectorSize = &HE
        ModifyFlashSector = &HF
        GetHardwareVersion = &H10
        SearchRead = &H21
        MultipleRead = &H22
        WriteTagEPC = &H23
        WriteTagData = &H24
        LockTag = &H25
        KillTag = &H26
        ReadTagData = &H28
        GetTagIDBuffer = &H29
        ClearTagBuffer = &H2A
        GetAntennaConfiguration = &H61
        GetReadTxPower = &H62
        GetCurrentTagProtocol = &H63
        GetWriteTxPower = &H64
        ' The hop table and the hop time share an opcode; the hop time goes with option byte 1.
        GetFrequencyHopTable = &H65
        ''' <summary>
        ''' This name and GetFrequencyHopTable share &amp;H65, so ToString on that value gives only
        ''' one of the two names, and a logged frame cannot tell them apart.
        ''' </summary>
        GetRegulatoryHopTIme = &H65
        GetUserGPInputs = &H66
        GetCurrentRegion = &H67
        GetPowerMode = &H68
        GetUserMode = &H69
        GetReaderConfiguration = &H6A
        GetProtocolParameter = &H6B
        GetReaderStatistics = &H6C
        ' Reads back the two outputs that SetUserGPOutputs sets.
        GetUserGPOutputs = &H6E
        GetAvailableProtocols = &H70
        GetAvailableRegions = &H71
        GetTemperature = &H72
        SetAntennaPort = &H91
        SetReadTxPower = &H92
        SetCurrentTagProtocol = &H93
        SetWriteTxPower = &H94
        SetFrequencyHopTable = &H95
        ''' <summary>
        ''' This name shares &amp;H95 with SetFrequencyHopTable in the same way, so a logged frame
        ''' shows one of the two names whichever command was sent.
        ''' </summary>
        SetRegulatoryHopTime = &H95
        SetUserGPOutputs = &H96
        SetCurrentRegion = &H97
        SetPowerMode = &H98
        SetUserMode = &H99
        SetReaderConfiguration = &H9A
        SetProtocolParameter = &H9B
    End Enum

    ''' <summary>
    ''' The values match the two status bytes of a reply, which MercuryProtocol reads high byte
    ''' first: the bytes 04 00 give &amp;H400, NoTagsFound. A status of zero is Success.
    ''' </summary>
    Public Enum StatusCode As UInt16
        Success = &H0
        WrongNumberOfData = &H100
        InvalidOpcode = &H101
        UnimplementedOpcode = &H102
        PowerTooHigh = &H103
        InvalidFrequency = &H104
        InvalidParameterValue = &H105
        PowerTooLow = &H106
        UnimplementedFeature = &H109
        InvalidBaudRate = &H10A
        InvalidRegion = &H10B
        InvalidImageCRC = &H200
        FlashBadErasePassword = &H300
        FlashBadWritePassword = &H301
        FlashIllegalSector = &H303
        FlashWriteToNonErasedArea = &H304
        NoTagsFound = &H400
        NoProtocolDefined = &H401
        InvalidProtocolSpecified = &H402
        ProtocolNoDataRead = &H404
        ProtocolWriteFailed = &H406
        ProtocolInvalidAddress = &H409
        ProtocolInvalidKillPassword = &H40C
        Gen2OtherError = &H420
        Gen2MemoryLocked = &H424
        InvalidAntennaConfig = &H507
        SystemUnknownError = &H7F00
        ' Host-side codes, never sent by the reader.
        RecvResponseFailure = &HFFFE
        Null = &HFFFF
    End Enum

    ''' <summary>
    ''' MXeControl's idle check passes Unknown to GetCurrentProgram and ignores the result, so the
    ''' call only tests whether the reader still answers.
    ''' </summary>
    Public Enum ProgramCodes As Byte
        Unknown = &H0
        Bootloader = &H11
        Application = &H12
    End Enum

    Public Enum RegionCodes As Byte
        NotSet = &H0
        NA = &H1
        EU = &H2
        KR = &H3
        ''' <summary>
        ''' The brackets let the Visual Basic keyword In serve as a member name.
        ''' </summary>
        [IN] = &H4
        JP = &H5
        PRC = &H6
        EU2 = &H7
        EU3 = &H8
        KR2 = &H9
        AU = &HB
        NZ = &HC
        Open = &HFF
    End Enum

    ' Hardware version word: module code &H18 (M6e), board revision, part revision.
    Public Enum M6eHardwareVersions As UInt32
        M6e_0_3 = &H18000003UI
        M6e_0_4 = &H18000004UI
        M6e_0_5A = &H1800005AUI
        M6e_0_6 = &H18000006UI
        M6e_0_20 = &H18000020UI
        M6e1_1_7 = &H18010007UI
        M6e1_1_8 = &H18010008UI
        M6e1_1_9 = &H18010009UI
        M6e1_1_10 = &H18010010UI
        M6e1_1_11 = &H18010011UI
    End Enum

    ''' <summary>
    ''' Each value is the rate itself in bits per second, so a member converts directly to the
    ''' Integer baud that MercuryProtocol.Open and BaudRate take.
    ''' </summary>
    Public Enum BaudRates As Integer
        Baud9600 = 9600
        Baud19200 = 19200
        Baud38400 = 38400
        Baud57600 = 57600
        Baud115200 = 115200
        Baud230400 = 230400
        Baud460800 = 460800
        Baud921600 = 921600
    End Enum

    Public Enum FlashMemorySector As Byte
        Sector_1 = 1
        Sector_2 = 2
    End Enum

    ' Tag metadata flags, in the order the fields follow one another in a tag record.
    <Flags>
    Public Enum MetaDataFlags As UInt16
        SearchFlag_None = &H0
        SearchFlag_ReadCount = &H1
        SearchFlag_RedundantRSSI = &H2
        SearchFlag_AntennaNumber = &H4
        SearchFlag_Frequency = &H8
        SearchFlag_Timestamp = &H10
        SearchFlag_Phase = &H20
        SearchFlag_ProtocolID = &H40
        ''' <summary>
        ''' MXeControl's search asks for ReadCount Or AntennaNumber Or TagType, which is &amp;H1 +
        ''' &amp;H4 + &amp;H80 = &amp;H85.
        ''' </summary>
        SearchFlag_TagType = &H80
        SearchFlag_GPIO = &H100
        ''' <summary>
        ''' &amp;H1FF is the OR of all nine single-bit flags above, &amp;H1 through &amp;H100.
        ''' </summary>
        SearchFlag_All = &H1FF
    End Enum

    Public Enum AntennaSelection As UInt16
        ''' <summary>
        ''' MXeControl's search cycles pass DEFAULT_ANTENNAS after the port has been set with
        ''' SetSingleTagAntennaPort.
        ''' </summary>
        DEFAULT_ANTENNAS = &H0
        ANTENNA_1_THEN_2 = &H1
        ANTENNA_2_THEN_1 = &H2
        CONFIGURED_LIST = &H3
    End Enum

    Public Enum GPOutput As Byte
        Output1 = 1
        Output2 = 2
    End Enum

    Public Enum PowerMode As Byte
        FullSpeed = 0
        MinSave = 1
        MedSave = 2
        MaxSave = 3
        Sleep = 4
    End Enum

    Public Enum UserMode As Byte
        Unspecified = 0
        Printer = 1
        Conveyor = 2
        Portal = 3
        Handheld = 4
    End Enum

    Public Enum ReaderConfigCode As Byte
        UniqueByAntenna = 0
        TransmitPowerSave = 1
        ExtendedEPC = 2
        SafetyAntennaCheck = 3
        SafetyTemperatureCheck = 4
        RecordHighestRSSI = 5
        UniqueByData = 8
        RSSIInDBm = 9
    End Enum

    Public Enum ProtocolValue As Byte
        ISO180006B = &H3
        Gen2 = &H5
    End Enum

    ''' <summary>
    ''' ISO180006B and Gen2 have the same numbers here as in ProtocolValue (&amp;H3 and &amp;H5), so
    ''' these two convert between the enums unchanged. This type is two bytes wide and adds further
    ''' protocols.
    ''' </summary>
    Public Enum ApplicationProtocol As UInt16
        None = &H0
        ISO180006B = &H3
        Gen2 = &H5
        ISO180006B_UCODE = &H6
        IPX64 = &H7
        IPX256 = &H8
    End Enum

    ''' <summary>
    ''' Each statistic is one bit, so several fit in one byte; for example, Temperature Or
    ''' AntennaPorts is &amp;H18.
    ''' </summary>
    <Flags>
    Public Enum StatisticsFlag As Byte
        RFOnTime = &H1
        NoiseFloor = &H2
        Frequency = &H4
        Temperature = &H8
        AntennaPorts = &H10
        Protocol = &H20
    End Enum

End Namespace
