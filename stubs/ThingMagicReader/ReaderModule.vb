' Stands in for the reader module (ThingMagic M6e): serves its serial command set on a loopback TCP
' port, with the module's state (boot loader until BootFirmware, versions, serial number, regions,
' power, antennas, GPIO, flash sectors, tag buffer) and the tag field of a text file.
Imports System.Net
Imports System.Net.Sockets

Public Class ReaderModule

    Public Shared ReadOnly DefaultTagFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReaderTags.txt")

    Public Property SerialNumber As String = "TM6E19A00042"
    Public ReadOnly Property Port As Integer
    Public Property TagFile As String
    ''' <summary>The two general-purpose inputs, as the module's connector would drive them.</summary>
    Public ReadOnly Property GPInputs As Boolean() = New Boolean(1) {}

    Private Const SectorSize As Integer = 4096
    ''' <summary>
    ''' A fixed temperature. GetTemperature and GetReaderStatistics always report this value here,
    ''' where the module reports the temperature it measures.
    ''' </summary>
    Private Const Temperature As Byte = 31
    Private Shared ReadOnly Regions As RegionCodes() = {RegionCodes.NA, RegionCodes.EU3, RegionCodes.Open}
    ' Power range (centi-dBm) of each region.
    Private Shared ReadOnly PowerRange As New Dictionary(Of RegionCodes, Int16()) From {
        {RegionCodes.NA, {500, 3000}}, {RegionCodes.EU3, {500, 2700}}, {RegionCodes.Open, {0, 3150}}}
    Private Shared ReadOnly Protocols As ApplicationProtocol() = {ApplicationProtocol.Gen2, ApplicationProtocol.ISO180006B}
    Private Shared ReadOnly BootCommands As MercuryCmds() = {MercuryCmds.ReadFlash, MercuryCmds.VersionNumber,
        MercuryCmds.BootFirmware, MercuryCmds.SetBaudRate, MercuryCmds.EraseFlashSector, MercuryCmds.VerifyImageCRC,
        MercuryCmds.StartBootLoader, MercuryCmds.GetCurrentProgram, MercuryCmds.WriteFlashSector,
        MercuryCmds.GetSectorSize, MercuryCmds.ModifyFlashSector, MercuryCmds.GetHardwareVersion}

    Private mListener As TcpListener
    Private ReadOnly mClients As New List(Of TcpClient)
    Private ReadOnly mLock As New Object

    ' Module state, from New on; it outlives connections.
    Private mProgram As ProgramCodes = ProgramCodes.Bootloader
    Private mBaudRate As Integer = 9600
    Private mRegion As RegionCodes = RegionCodes.NA
    Private mReadPower As Int16 = 3000
    Private mWritePower As Int16 = 3000
    Private mAntennas As New List(Of Byte()) From {New Byte() {1, 1}}
    Private mProtocol As UInt16 = ApplicationProtocol.Gen2
    Private mHopTable As UInt32() = {902750UI, 915250UI, 927250UI}
    ''' <summary>
    ''' Hop time and hop table drive no frequency hopping here. They are only stored and returned,
    ''' apart from the first table entry, which is given as every read's frequency.
    ''' </summary>
    Private mHopTime As UInt32 = 400
    ''' <summary>
    ''' Power mode and user mode are only stored and echoed back here, and change nothing else in
    ''' this stub. On the module, the power mode sets how it uses power.
    ''' </summary>
    Private mPowerMode As Byte
    Private mUserMode As Byte
    Private ReadOnly mConfig As New Dictionary(Of Byte, Byte)
    Private ReadOnly mProtocolParams As New Dictionary(Of Integer, Byte)
    Private ReadOnly mOutputs(1) As Boolean
    Private ReadOnly mFlash As New Dictionary(Of Byte, Byte()) From {{1, Erased()}, {2, Erased()}}
    Private ReadOnly mBuffer As New List(Of RFIDTag)
    Private mSearchStart As Date = Date.Now

    Public Sub New(ByVal Port As Integer, ByVal TagFile As String)
        Me.Port = Port
        Me.TagFile = TagFile
    End Sub

    Public Sub Start()
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Dim Acceptor As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "Reader " & Port}
        Acceptor.Start(mListener)
    End Sub

    ''' <summary>Stops listening and drops every connection; the module's state stays as it was.</summary>
    Public Sub [Stop]()
        If mListener IsNot Nothing Then mListener.Stop()
        SyncLock mClients
            For Each Client As TcpClient In mClients
                Client.Close()
            Next
            mClients.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop(ByVal Listener As Object)
        Try
            Do
                Dim Client As TcpClient = CType(Listener, TcpListener).AcceptTcpClient()
                SyncLock mClients
                    mClients.Add(Client)
                End SyncLock
                Dim Session As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
                Session.Start(Client)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal State As Object)
        Dim Client As TcpClient = CType(State, TcpClient)
        Dim Link As New MercuryProtocol(True)
        Try
            Link.Open(New RenleTro.Communications.ByteStreamIO(Client.GetStream(), mBaudRate))
            Do While Link.IsOpen
                Dim Cmd As MercuryFrame = Link.RcvMsg(1000)
                If Cmd IsNot Nothing Then Link.SendMsg(Answer(Cmd))
            Loop
        Catch ex As Exception
        End Try
        Link.Close()
    End Sub

    ''' <summary>The module's reply to one command.</summary>
    Private Function Answer(ByVal Cmd As MercuryFrame) As MercuryRspFrame
        Dim Op As MercuryCmds = CType(Cmd.Opcode, MercuryCmds)
        Dim R As New ByteReader(Cmd.Payload)
        Dim W As New ByteWriter()
        Dim Status As StatusCode
        SyncLock mLock
            Try
                If mProgram = ProgramCodes.Bootloader AndAlso Not BootCommands.Contains(Op) Then
                    Status = StatusCode.InvalidOpcode
                ElseIf Op = MercuryCmds.SearchRead OrElse Op = MercuryCmds.MultipleRead Then
                    Status = Search(Op, R, W)
                Else
                    Status = If(BootCommand(Op, R, W), If(TagCommand(Op, R, W), Setting(Op, R, W)))
                End If
            Catch ex As IO.EndOfStreamException
                Status = StatusCode.WrongNumberOfData
            End Try
        End SyncLock
        Return New MercuryRspFrame(Cmd.Opcode, Status, W.ToArray())
    End Function

    ' Boot loader, version and flash commands; Nothing for any other opcode.
    Private Function BootCommand(ByVal Op As MercuryCmds, ByVal R As ByteReader, ByVal W As ByteWriter) As StatusCode?
        Select Case Op
            Case MercuryCmds.GetCurrentProgram
                W.WriteByte(mProgram)
            Case MercuryCmds.VersionNumber
                W.WriteU32Array({&H14010600UI, M6eHardwareVersions.M6e1_1_9, &H20190412UI, &H1090002UI, 1UI << (ApplicationProtocol.Gen2 - 1)})
            Case MercuryCmds.BootFirmware
                mProgram = ProgramCodes.Application
            Case MercuryCmds.StartBootLoader
                mProgram = ProgramCodes.Bootloader
            ' VerifyImageCRC checks nothing in this stub and always answers Success with no data.
            ' The module checks the CRC of its application image.
            Case MercuryCmds.VerifyImageCRC
            Case MercuryCmds.SetBaudRate
                Dim Rate As Integer = R.ReadInt32()
                If Not [Enum].IsDefined(GetType(BaudRates), Rate) Then Return StatusCode.InvalidBaudRate
                mBaudRate = Rate
            Case MercuryCmds.GetHardwareVersion
                R.ReadByte()
                If R.ReadByte() = &H40 Then
                    W.WriteByte(CByte(SerialNumber.Length))
                    W.WriteBArray(Text.Encoding.ASCII.GetBytes(SerialNumber))
                Else
                    W.WriteDWord(M6eHardwareVersions.M6e1_1_9)
                End If
            Case MercuryCmds.GetSectorSize
                If Not mFlash.ContainsKey(R.ReadByte()) Then Return StatusCode.FlashIllegalSector
                W.WriteDWord(SectorSize)
            Case MercuryCmds.ReadFlash
                Dim Address As Integer = CInt(R.ReadU32()) * 2
                Dim Sector As Byte = R.ReadByte()
                Dim Count As Integer = R.ReadByte() * 2
                If Not mFlash.ContainsKey(Sector) Then Return StatusCode.FlashIllegalSector
                If Address + Count > SectorSize Then Return StatusCode.ProtocolInvalidAddress
                W.WriteBArray(ArrayEx.GetSubset(mFlash(Sector), Address, Count))
            Case MercuryCmds.EraseFlashSector, MercuryCmds.WriteFlashSector, MercuryCmds.ModifyFlashSector
                ' The flash password is read and then ignored, so any value passes for erase,
                ' write and modify. The module refuses flash erase and write commands whose
                ' password is wrong.
                R.ReadU32() ' password
                Dim Address As Integer = If(Op = MercuryCmds.EraseFlashSector, 0, CInt(R.ReadU32()))
                Dim Sector As Byte = R.ReadByte()
                If Not mFlash.ContainsKey(Sector) Then Return StatusCode.FlashIllegalSector
                If mProgram <> ProgramCodes.Bootloader Then Return StatusCode.InvalidOpcode
                If Op = MercuryCmds.EraseFlashSector Then
                    mFlash(Sector) = Erased()
                    Return StatusCode.Success
                End If
                Dim Data() As Byte = R.ReadBArray(R.Remaining)
                If Address + Data.Length > SectorSize Then Return StatusCode.ProtocolInvalidAddress
                ' A plain write goes only where the sector is erased; a modify overwrites.
                If Op = MercuryCmds.WriteFlashSector AndAlso ArrayEx.GetSubset(mFlash(Sector), Address, Data.Length).Any(Function(B) B <> &HFF) Then
                    Return StatusCode.FlashWriteToNonErasedArea
                End If
                Array.Copy(Data, 0, mFlash(Sector), Address, Data.Length)
            Case Else
                Return Nothing
        End Select
        Return StatusCode.Success
    End Function

    Private Shared Function Erased() As Byte()
        Return Enumerable.Repeat(CByte(&HFF), SectorSize).ToArray()
    End Function

    ' A search of the field: ReadTagSingle (SearchRead) or one of the three MultipleRead forms.
    Private Function Search(ByVal Op As MercuryCmds, ByVal R As ByteReader, ByVal W As ByteWriter) As StatusCode
        Dim Payload() As Byte = R.ReadBArray(R.Remaining)
        R = New ByteReader(Payload)
        Dim Tags As List(Of FieldTag) = TagField.Load(TagFile)
        Dim Timeout As Integer
        mSearchStart = Date.Now
        If Op = MercuryCmds.SearchRead Then
            Timeout = R.ReadU16()
            R.ReadByte()
            Dim Flags As MetaDataFlags = CType(R.ReadU16(), MetaDataFlags)
            Threading.Thread.Sleep(Timeout)
            If Tags.Count = 0 Then Return StatusCode.NoTagsFound
            W.WriteByte(0)
            W.WriteU16(Flags)
            WriteRecord(W, Found(Tags(0), Nothing), Flags, True)
            Return StatusCode.Success
        End If
        Dim Embedded() As Byte = Nothing
        If Payload.Length = 4 Then
            R.ReadU16()
            Timeout = R.ReadU16()
        Else
            Dim SelectOpt As Byte = R.ReadByte()
            R.ReadU16()
            Timeout = R.ReadU16()
            ' An embedded read: count 1, its length, the read's opcode, then the read itself.
            If Payload.Length = 8 + Payload(6) AndAlso Payload(7) = MercuryCmds.ReadTagData Then
                Embedded = ArrayEx.GetSubset(Payload, 8, Payload(6))
            Else
                R.ReadU32() ' access password
                Tags = Tags.Where(Filter(R, SelectOpt)).ToList()
            End If
        End If
        Threading.Thread.Sleep(Timeout)
        For Each Tag As FieldTag In Tags
            Dim Data() As UInt16 = Nothing
            If Embedded IsNot Nothing Then
                Dim E As New ByteReader(Embedded)
                E.ReadU16()
                E.ReadByte()
                Dim Bank As UInt16() = Tag.Bank(CType(E.ReadByte(), MemoryBank))
                Dim Ptr As Integer = CInt(E.ReadU32())
                Dim Count As Integer = E.ReadByte()
                If Ptr + Count <= Bank.Length Then Data = ArrayEx.GetSubset(Bank, Ptr, Count)
            End If
            Dim Seen As RFIDTag = Found(Tag, Data)
            Dim Known As RFIDTag = mBuffer.FirstOrDefault(Function(B) B.EPCData = Seen.EPCData)
            If Known Is Nothing Then
                mBuffer.Add(Seen)
            Else
                Known.ReadCount = CByte(Math.Min(Known.ReadCount + 1, 255))
            End If
        Next
        W.WriteByte(CByte(Math.Min(Tags.Count, 255)))
        Return If(Tags.Count = 0, StatusCode.NoTagsFound, StatusCode.Success)
    End Function

    Private Function Found(ByVal Tag As FieldTag, ByVal Data() As UInt16) As RFIDTag
        ' Every read here gets a read count of 1, an RSSI fixed at -52 and the first antenna of
        ' the first configured pair, whatever port was set. The module reports the measured signal
        ' strength and the antenna each tag was actually read on.
        Return New RFIDTag With {.ReadCount = 1, .RSSI = -52, .Antenna = mAntennas(0)(0), .ProtocolID = CByte(mProtocol),
            .TimeStamp = CUInt((Date.Now - mSearchStart).TotalMilliseconds), .TagData = If(Data, New UInt16() {}),
            .EPCData = RenleTro.RFID.EPCglobal.EpcToHexStr(Tag.PC, Tag.EPC), .EPCCRC = Tag.CRC}
    End Function

    ' One tag record: the metadata that Flags asks for, then the EPC (length in bits with PC and CRC).
    ' A single read sends no PC word; a buffer record does.
    Private Sub WriteRecord(ByVal W As ByteWriter, ByVal Tag As RFIDTag, ByVal Flags As MetaDataFlags, ByVal IsSingle As Boolean)
        If Flags.HasFlag(MetaDataFlags.SearchFlag_ReadCount) Then W.WriteByte(Tag.ReadCount)
        If Flags.HasFlag(MetaDataFlags.SearchFlag_RedundantRSSI) Then W.WriteByte(CByte(Tag.RSSI And &HFF))
        If Flags.HasFlag(MetaDataFlags.SearchFlag_AntennaNumber) Then W.WriteByte(Tag.Antenna)
        ' The frequency sent is always taken from the first entry of the hop table, never from a
        ' hop. The module reports the frequency the tag was read on.
        If Flags.HasFlag(MetaDataFlags.SearchFlag_Frequency) Then W.WriteBArray(ArrayEx.GetSubset(BitConverter.GetBytes(mHopTable(0)).Reverse().ToArray(), 1, 3))
        If Flags.HasFlag(MetaDataFlags.SearchFlag_Timestamp) Then W.WriteDWord(Tag.TimeStamp)
        If Flags.HasFlag(MetaDataFlags.SearchFlag_Phase) Then W.WriteU16(Tag.Phase)
        If Flags.HasFlag(MetaDataFlags.SearchFlag_ProtocolID) Then W.WriteByte(Tag.ProtocolID)
        If Flags.HasFlag(MetaDataFlags.SearchFlag_TagType) Then
            W.WriteU16(CUShort(Tag.TagData.Length * 16))
            W.WriteU16Array(Tag.TagData)
        End If
        ' The GPIO byte of a single read is always 0 here, even when GPInputs is set. The module
        ' reports its pins' state.
        If IsSingle AndAlso Flags.HasFlag(MetaDataFlags.SearchFlag_GPIO) Then W.WriteByte(0)
        Dim EPC() As UInt16 = Enumerable.Range(0, Tag.EPCData.Length \ 4).Select(Function(I) Convert.ToUInt16(Tag.EPCData.Substring(I * 4, 4), 16)).ToArray()
        W.WriteU16(CUShort(EPC.Length * 16 + 32))
        If Not IsSingle Then W.WriteU16(RenleTro.RFID.EPCglobal.MakePCWord(EPC.Length, False, 0))
        W.WriteU16Array(EPC)
        W.WriteU16(Tag.EPCCRC)
    End Sub

    ' The select filter that follows a select option: [bit pointer] bit length, mask.
    Private Shared Function Filter(ByVal R As ByteReader, ByVal SelectOpt As Byte) As Func(Of FieldTag, Boolean)
        Dim Opt As SelectOption = CType(SelectOpt And 7, SelectOption)
        If Opt = SelectOption.None Then Return Function(T) True
        Dim Pointer As Integer = If(Opt = SelectOption.EPC, 32, CInt(R.ReadU32()))
        Dim Length As Integer = R.ReadByte()
        Dim Mask() As Byte = R.ReadBArray((Length + 7) \ 8)
        Dim Bank As MemoryBank = If(Opt = SelectOption.TID, MemoryBank.TID, If(Opt = SelectOption.UserMemory, MemoryBank.User, MemoryBank.EPC))
        Return Function(T)
                   Dim Bits() As Byte = FieldTag.ToBytes(T.Bank(Bank))
                   If Pointer + Length > Bits.Length * 8 Then Return False
                   For I As Integer = 0 To Length - 1
                       Dim P As Integer = Pointer + I
                       If ((Bits(P \ 8) >> (7 - P Mod 8)) And 1) <> ((Mask(I \ 8) >> (7 - I Mod 8)) And 1) Then Return False
                   Next
                   Return True
               End Function
    End Function

    ' Tag memory, kill and lock, on the first tag of the field that the select filter takes.
    Private Function TagCommand(ByVal Op As MercuryCmds, ByVal R As ByteReader, ByVal W As ByteWriter) As StatusCode?
        If Op <> MercuryCmds.ReadTagData AndAlso Op <> MercuryCmds.WriteTagEPC AndAlso Op <> MercuryCmds.WriteTagData AndAlso
            Op <> MercuryCmds.KillTag AndAlso Op <> MercuryCmds.LockTag Then Return Nothing
        Dim Tags As List(Of FieldTag) = TagField.Load(TagFile)
        R.ReadU16() ' timeout
        Dim SelectOpt As Byte = 0
        If Op = MercuryCmds.WriteTagEPC Then R.ReadU16() Else SelectOpt = R.ReadByte()
        Dim Tag As FieldTag
        Select Case Op
            Case MercuryCmds.ReadTagData
                Dim Bank As MemoryBank = CType(R.ReadByte(), MemoryBank)
                Dim Ptr As Integer = CInt(R.ReadU32())
                Dim Count As Integer = R.ReadByte()
                If Tags.Count = 0 Then Return StatusCode.NoTagsFound
                Dim Words() As UInt16 = Tags(0).Bank(Bank)
                If Ptr + Count > Words.Length Then Return StatusCode.ProtocolInvalidAddress
                ' The option byte, the words, then the bank.
                W.WriteByte(SelectOpt)
                W.WriteU16Array(ArrayEx.GetSubset(Words, Ptr, Count))
                W.WriteByte(Bank)
                Return StatusCode.Success
            Case MercuryCmds.WriteTagEPC
                If Tags.Count = 0 Then Return StatusCode.NoTagsFound
                Tag = Tags(0)
                If Tag.IsLocked(MemoryBank.EPC) Then Return StatusCode.Gen2MemoryLocked
                Tag.EPC = R.ReadU16Array(R.Remaining \ 2)
            Case MercuryCmds.WriteTagData
                Dim Ptr As Integer = CInt(R.ReadU32())
                Dim Bank As MemoryBank = CType(R.ReadByte(), MemoryBank)
                Dim Password As UInt32 = R.ReadU32()
                Tag = Tags.FirstOrDefault(Filter(R, SelectOpt))
                If Tag Is Nothing Then Return StatusCode.NoTagsFound
                If Tag.IsLocked(Bank) AndAlso Password <> Tag.AccessPassword Then Return StatusCode.Gen2MemoryLocked
                If Not Tag.WriteBank(Bank, Ptr, R.ReadU16Array(R.Remaining \ 2)) Then Return StatusCode.ProtocolInvalidAddress
            Case MercuryCmds.KillTag
                Dim Password As UInt32 = R.ReadU32()
                R.ReadByte()
                Tag = Tags.FirstOrDefault(Filter(R, SelectOpt))
                If Tag Is Nothing Then Return StatusCode.NoTagsFound
                If Password = 0 OrElse Password <> Tag.KillPassword Then Return StatusCode.ProtocolInvalidKillPassword
                Tags.Remove(Tag)
            Case Else ' LockTag
                Dim Password As UInt32 = R.ReadU32()
                Dim Mask As UInt16 = R.ReadU16()
                Dim Action As UInt16 = R.ReadU16()
                Tag = Tags.FirstOrDefault(Filter(R, SelectOpt))
                If Tag Is Nothing Then Return StatusCode.NoTagsFound
                If Password <> Tag.AccessPassword Then Return StatusCode.Gen2OtherError
                Tag.Lock = (Tag.Lock And Not Mask) Or (Action And Mask)
        End Select
        TagField.Save(TagFile, Tags)
        Return StatusCode.Success
    End Function

    ' Reader settings, GPIO, diagnostics and the tag buffer.
    Private Function Setting(ByVal Op As MercuryCmds, ByVal R As ByteReader, ByVal W As ByteWriter) As StatusCode
        Select Case Op
            Case MercuryCmds.GetTagIDBuffer
                If R.EOF Then
                    W.WriteU16(0)
                    W.WriteU16(CUShort(mBuffer.Count))
                    Return StatusCode.Success
                End If
                Dim Flags As MetaDataFlags = CType(R.ReadU16(), MetaDataFlags)
                W.WriteU16(Flags)
                W.WriteByte(R.ReadByte())
                W.WriteByte(CByte(Math.Min(mBuffer.Count, 255)))
                For Each Tag As RFIDTag In mBuffer.Take(255)
                    WriteRecord(W, Tag, Flags, False)
                Next
            Case MercuryCmds.ClearTagBuffer
                mBuffer.Clear()
            Case MercuryCmds.SetAntennaPort
                Dim Pairs As New List(Of Byte())
                If R.ReadByte() = 1 Then
                    Pairs.Add(R.ReadBArray(2))
                Else
                    Do While Not R.EOF
                        Pairs.Add(R.ReadBArray(2))
                    Loop
                End If
                If Pairs.Count = 0 OrElse Pairs.SelectMany(Function(P) P).Any(Function(A) A < 1 OrElse A > 4) Then Return StatusCode.InvalidAntennaConfig
                mAntennas = Pairs
            Case MercuryCmds.GetAntennaConfiguration
                R.ReadByte()
                Dim Pair() As Byte = R.ReadBArray(2)
                If Not mAntennas.Any(Function(P) P.SequenceEqual(Pair)) Then Return StatusCode.InvalidAntennaConfig
            Case MercuryCmds.SetReadTxPower, MercuryCmds.SetWriteTxPower
                Dim Power As Integer = R.ReadU16()
                If Power > PowerRange(mRegion)(1) Then Return StatusCode.PowerTooHigh
                If Power < PowerRange(mRegion)(0) Then Return StatusCode.PowerTooLow
                If Op = MercuryCmds.SetReadTxPower Then mReadPower = CShort(Power) Else mWritePower = CShort(Power)
            Case MercuryCmds.GetReadTxPower, MercuryCmds.GetWriteTxPower
                Dim Opt As Byte = R.ReadByte()
                W.WriteByte(Opt)
                W.WriteInt16(If(Op = MercuryCmds.GetReadTxPower, mReadPower, mWritePower))
                If Opt = MercuryApi.OPTION_BYTE_TXTEST Then
                    W.WriteInt16(PowerRange(mRegion)(1))
                    W.WriteInt16(PowerRange(mRegion)(0))
                End If
            Case MercuryCmds.SetCurrentTagProtocol
                Dim Protocol As UInt16 = R.ReadU16()
                If Not Protocols.Contains(CType(Protocol, ApplicationProtocol)) Then Return StatusCode.InvalidProtocolSpecified
                mProtocol = Protocol
            Case MercuryCmds.GetCurrentTagProtocol
                W.WriteU16(mProtocol)
            Case MercuryCmds.GetAvailableProtocols
                W.WriteU16Array(Protocols.Select(Function(P) CUShort(P)).ToArray())
            Case MercuryCmds.GetAvailableRegions
                W.WriteBArray(Regions.Select(Function(Rg) CByte(Rg)).ToArray())
            Case MercuryCmds.SetCurrentRegion
                Dim Region As RegionCodes = CType(R.ReadByte(), RegionCodes)
                If Not Regions.Contains(Region) Then Return StatusCode.InvalidRegion
                mRegion = Region
                ' The new region's range bounds the power settings.
                mReadPower = Math.Max(Math.Min(mReadPower, PowerRange(Region)(1)), PowerRange(Region)(0))
                mWritePower = Math.Max(Math.Min(mWritePower, PowerRange(Region)(1)), PowerRange(Region)(0))
            Case MercuryCmds.GetCurrentRegion
                W.WriteByte(mRegion)
            Case MercuryCmds.SetFrequencyHopTable ' also SetRegulatoryHopTime: option 1 and 32 bits
                If R.Remaining = 5 AndAlso R.ReadByte() = 1 Then
                    mHopTime = R.ReadU32()
                Else
                    If R.Remaining Mod 4 <> 0 OrElse R.Remaining = 0 Then Return StatusCode.WrongNumberOfData
                    mHopTable = R.ReadU32Array(R.Remaining \ 4)
                End If
            Case MercuryCmds.GetFrequencyHopTable ' also GetRegulatoryHopTime: option 1
                If R.EOF Then
                    W.WriteU32Array(mHopTable)
                Else
                    W.WriteByte(R.ReadByte())
                    W.WriteDWord(mHopTime)
                End If
            Case MercuryCmds.SetUserGPOutputs
                Dim Pin As Byte = R.ReadByte()
                If Pin < 1 OrElse Pin > 2 Then Return StatusCode.InvalidParameterValue
                mOutputs(Pin - 1) = R.ReadBool()
            Case MercuryCmds.GetUserGPOutputs
                W.WriteBool(mOutputs(0))
                W.WriteBool(mOutputs(1))
            Case MercuryCmds.GetUserGPInputs
                W.WriteBool(GPInputs(0))
                W.WriteBool(GPInputs(1))
            Case MercuryCmds.SetPowerMode
                mPowerMode = R.ReadByte()
            Case MercuryCmds.GetPowerMode
                W.WriteByte(mPowerMode)
            Case MercuryCmds.SetUserMode
                mUserMode = R.ReadByte()
            Case MercuryCmds.GetUserMode
                W.WriteByte(mUserMode)
            Case MercuryCmds.SetReaderConfiguration
                R.ReadByte()
                mConfig(R.ReadByte()) = R.ReadByte()
            Case MercuryCmds.GetReaderConfiguration
                R.ReadByte()
                Dim Value As Byte
                mConfig.TryGetValue(R.ReadByte(), Value)
                W.WriteByte(Value)
            Case MercuryCmds.SetProtocolParameter, MercuryCmds.GetProtocolParameter
                Dim Protocol As Byte = R.ReadByte()
                If Not Protocols.Contains(CType(Protocol, ApplicationProtocol)) Then Return StatusCode.InvalidProtocolSpecified
                Dim Key As Integer = Protocol * 256 + R.ReadByte()
                If Op = MercuryCmds.SetProtocolParameter Then
                    ' The last byte is the value, after the parameter's option if it has one.
                    mProtocolParams(Key) = R.ReadBArray(R.Remaining).Last()
                Else
                    Dim Value As Byte
                    mProtocolParams.TryGetValue(Key, Value)
                    W.WriteByte(Value)
                End If
            Case MercuryCmds.GetReaderStatistics
                W.WriteByte(R.ReadByte())
                Dim Flags As StatisticsFlag = CType(R.ReadByte(), StatisticsFlag)
                W.WriteByte(Flags)
                If Flags.HasFlag(StatisticsFlag.Temperature) Then W.WriteByte(Temperature)
            Case MercuryCmds.GetTemperature
                W.WriteByte(Temperature)
            Case Else
                Return StatusCode.InvalidOpcode
        End Select
        Return StatusCode.Success
    End Function

End Class
