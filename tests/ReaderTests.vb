''' <summary>
''' MercuryComm's jobs against the reader stand-in over ConnectEthernet, one test each.
''' </summary>
Public Class ReaderTests

    Private Const EPC1 As String = "3074257BF7194E4000001A85"
    Private Const EPC2 As String = "3074257BF40C0E80000003E9"
    Private Shared ReadOnly AllEPCs As String() = {EPC1, EPC2, "3074257BF40C0EC0000007D1", "3074257BF40C0F0000000BB9"}
    Private Shared ReadOnly AllTIDs As String() = {"E2801105200074A10000A001", "E2801105200074A10000A002", "E2801105200074A10000A003", "E2801105200074A10000A0FF"}

    ''' <summary>
    ''' Selects on the EPC bank from bit 0 for 96 bits, which is the full 24-hex-digit EPC (24 × 4 =
    ''' 96).
    ''' </summary>
    Private Shared Function EpcFilter(ByVal EPC As String) As SelectFilter
        Return New SelectFilter(SelectOption.EPC, 0, 96, ReaderRig.HexBytes(EPC))
    End Function

    <Fact>
    Public Sub ConnectLeavesBootLoaderAndLoadsIdentity()
        Using Rig As New ReaderRig()
            Dim Program As ProgramCodes
            Assert.True(Rig.Comm.IsConnected)
            Assert.True(Rig.Comm.GetCurrentProgram(Program))
            Assert.Equal(ProgramCodes.Application, Program)
            Assert.Equal("14.01.06.00", Rig.Comm.BootLoaderVersion)
            Assert.Equal("18010009", Rig.Comm.HardwareVersion)
            Assert.Equal("2019-04-12", Rig.Comm.ApplicationFWDate)
            Assert.Equal("01.09.00.02", Rig.Comm.ApplicationFWVersion)
            Assert.Equal(Rig.Reader.SerialNumber, Rig.Comm.ReaderSerialNumber)
            Assert.True(Rig.Comm.IsValidOperatingRegion(RegionCodes.EU3))
            Assert.False(Rig.Comm.IsValidOperatingRegion(RegionCodes.JP))
            Assert.Equal(5.0, Rig.Comm.MinTxPower_dBm)
            Assert.Equal(30.0, Rig.Comm.MaxTxPower_dBm)
            Rig.Comm.Disconnect()
            Assert.False(Rig.Comm.IsConnected)
            ' Once disconnected, a command throws instead of returning False.
            Assert.Throws(Of RenleTro.Utility.InvalidOpException)(Function() Rig.Comm.GetCurrentTemperature(0))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryFindsTheFieldThroughTheTagBuffer()
        Using Rig As New ReaderRig()
            Dim Count As Byte
            Dim InBuffer As Integer
            Dim Tags As List(Of RFIDTag) = Nothing
            ' The default field holds all four tags, so the search reports 4, and the buffer holds
            ' 4 until it is cleared.
            Assert.True(Rig.Comm.ReadTagMultiple(20, Count))
            Assert.Equal(4, CInt(Count))
            Assert.True(Rig.Comm.GetNumberTagsInBuffer(InBuffer))
            Assert.Equal(4, InBuffer)
            ' Flags are OR'd to request several kinds of metadata. The requested antenna number is
            ' 1 for every tag.
            Assert.True(Rig.Comm.GetTagsInBuffer(MetaDataFlags.SearchFlag_ReadCount Or MetaDataFlags.SearchFlag_AntennaNumber, Tags))
            Assert.Equal(AllEPCs, Tags.Select(Function(T) T.EPCData).ToArray())
            Assert.All(Tags, Sub(T) Assert.Equal(CByte(1), T.Antenna))

            ' Clearing matters: the next search reads from the buffer, and tags left over would
            ' inflate its count.
            Assert.True(Rig.Comm.ClearTagBuffer())
            Assert.True(Rig.Comm.GetNumberTagsInBuffer(InBuffer))
            Assert.Equal(0, InBuffer)

            ' A search longer than the 2500 ms reply allowance is waited out.
            Assert.True(Rig.Comm.ReadTagMultipleWithData(AntennaSelection.DEFAULT_ANTENNAS, MemoryBank.TID, 0, 6, 3000, Count))
            Assert.Equal(4, CInt(Count))
            Assert.True(Rig.Comm.GetTagsInBuffer(MetaDataFlags.SearchFlag_TagType, Tags))
            ' The data read from the TID bank comes back in each tag's EPCTID, alongside its EPC.
            Assert.Equal(AllTIDs, Tags.Select(Function(T) T.EPCTID).ToArray())
            Assert.Equal(AllEPCs, Tags.Select(Function(T) T.EPCData).ToArray())

            Rig.Comm.ClearTagBuffer()
            ' The EPC filter narrows the search to the one tag that carries EPC2.
            Assert.True(Rig.Comm.ReadTagMultipleWithTagFilterWithData(AntennaSelection.DEFAULT_ANTENNAS, EpcFilter(EPC2), 0, 3000, Count))
            Assert.Equal(1, CInt(Count))
            Rig.Comm.GetTagsInBuffer(MetaDataFlags.SearchFlag_TagType, Tags)
            Assert.Equal(EPC2, Tags.Single().EPCData)

            Dim One As RFIDTag = Nothing
            ' A single-tag read returns the first tag of the field, the one with EPC1.
            Assert.True(Rig.Comm.ReadTagSingle(One, MetaDataFlags.SearchFlag_All, 20))
            Assert.Equal(EPC1, One.EPCData)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFieldIsASuccessWithNoTags()
        Using Rig As New ReaderRig()
            ' Count is preset to 99, so reading 0 afterwards proves the search wrote it.
            Dim Count As Byte = 99
            ' With no endings, KeepTags keeps only the "#" lines, which leaves no tags in the
            ' field.
            Rig.KeepTags()
            Assert.True(Rig.Comm.ReadTagMultiple(20, Count))
            Assert.Equal(0, CInt(Count))
            Assert.Empty(Rig.SearchEPCs())
        End Using
    End Sub

    <Fact>
    Public Sub TagMemoryIsReadAndWritten()
        Using Rig As New ReaderRig()
            Dim Words() As UInt16 = Nothing
            Assert.True(Rig.Comm.ReadTagData(MemoryBank.TID, 0, 6, Words, 500))
            ' 6 words are 24 hex digits. HexWords splits the TID into 4-digit words ("E280",
            ' "1105", ...) for comparison.
            Assert.Equal(ReaderRig.HexWords(AllTIDs(0)), Words)

            Dim NewEPC() As UInt16 = ReaderRig.HexWords("3074257BF7194E4000001A86")
            ' The new EPC differs from EPC1 only in its last digit. The two searches show that the
            ' tag written was the one carrying EPC1.
            Assert.True(Rig.Comm.C1G2WriteTagEPC(NewEPC, 500))
            Assert.Contains("3074257BF7194E4000001A86", Rig.SearchEPCs())
            Assert.DoesNotContain(EPC1, Rig.SearchEPCs())

            Dim UserData() As UInt16 = {&H1234US, &HABCDUS, &H42US}
            ' Three words are written at word 2 of the User bank and read back from the same
            ' address.
            Assert.True(Rig.Comm.C1G2WriteMemoryBank(2, MemoryBank.User, 0, UserData))
            Assert.True(Rig.Comm.ReadTagData(MemoryBank.User, 2, 3, Words, 500))
            Assert.Equal(UserData, Words)
        End Using
    End Sub

    <Fact>
    Public Sub KillRemovesTheTagAndLockGuardsItsMemory()
        Using Rig As New ReaderRig()
            ' A wrong kill password fails. The accepted password, &HA002, matches the last four
            ' hex digits of that tag's TID.
            Assert.False(Rig.Comm.C1G2KillTag(&HBADUI, EpcFilter(EPC2)))
            Assert.True(Rig.Comm.C1G2KillTag(&HA002UI, EpcFilter(EPC2)))
            Assert.Equal(3, Rig.SearchEPCs().Count)
            Assert.DoesNotContain(EPC2, Rig.SearchEPCs())

            ' Password-write lock on the EPC bank (mask and action bit 5).
            Assert.True(Rig.Comm.C1G2LockTag(0, &H20US, &H20US, EpcFilter(EPC1), 500))
            ' After the lock, writing a new EPC to that tag fails.
            Assert.False(Rig.Comm.C1G2WriteTagEPC(ReaderRig.HexWords(EPC2), 500))
            ' A lock with an empty SelectFilter is refused with an exception instead of a failed
            ' command.
            Assert.Throws(Of ArgumentException)(Function() Rig.Comm.C1G2LockTag(0, &H20US, &H20US, New SelectFilter(), 500))
        End Using
    End Sub

    <Fact>
    Public Sub ReaderSettingsAreSetAndReadBack()
        Using Rig As New ReaderRig()
            Dim C As MercuryComm = Rig.Comm
            ' Configuring only Antenna2 for searching makes its check succeed and Antenna1's fail,
            ' until SetSingleTagAntennaPort adds Antenna1.
            Assert.True(C.SetMultiAntennaSearchConfigurations(New List(Of LogicalAntenna) From {New LogicalAntenna(Antennas.Antenna2, Antennas.Antenna2)}))
            Assert.True(C.GetAntennaConfiguration(Antennas.Antenna2, Antennas.Antenna2))
            Assert.False(C.GetAntennaConfiguration(Antennas.Antenna1, Antennas.Antenna1))
            Assert.True(C.SetSingleTagAntennaPort(Antennas.Antenna1, Antennas.Antenna1))
            Assert.True(C.GetAntennaConfiguration(Antennas.Antenna1, Antennas.Antenna1))

            Dim Power, Max, Min As Int16
            Dim WritePower As UInt16
            ' Powers are in centi-dBm: 2500 is 25.0 dBm. 3100 exceeds the reported maximum of 3000
            ' (30.0 dBm) and is refused. The minimum of 500 matches MinTxPower_dBm 5.0.
            Assert.True(C.SetReadTxPower(2500))
            Assert.True(C.SetWriteTxPower(2200))
            Assert.False(C.SetReadTxPower(3100))
            Assert.True(C.GetReadTxPower(Power, Max, Min))
            Assert.True(C.GetWriteTxPower(WritePower))
            Assert.Equal({2500S, 3000S, 500S}, {Power, Max, Min})
            Assert.Equal(2200US, WritePower)

            ' Switching to EU3 lowers MaxTxPower_dBm to 27.0. JP is refused because
            ' IsValidOperatingRegion rejects it for this reader.
            Assert.True(C.SetCurrentRegion(RegionCodes.EU3))
            Dim Region As RegionCodes
            Assert.True(C.GetCurrentRegion(Region))
            Assert.Equal(RegionCodes.EU3, Region)
            Assert.Equal(27.0, C.MaxTxPower_dBm)
            Assert.False(C.SetCurrentRegion(RegionCodes.JP))

            Dim Protocol As ApplicationProtocol
            Assert.True(C.SetCurrentTagProtocol(ApplicationProtocol.ISO180006B))
            Assert.True(C.GetCurrentTagProtocol(Protocol))
            Assert.Equal(ApplicationProtocol.ISO180006B, Protocol)

            Dim Table() As UInt32 = {915250UI, 920250UI}
            Dim HopTime As UInt32
            Assert.True(C.SetFrequencyHopTable(Table))
            Assert.True(C.SetRegulatoryHopTime(250))
            Assert.True(C.GetRegulatoryHopTime(HopTime))
            Assert.Equal(250UI, HopTime)
            Dim ReadTable() As UInt32 = Nothing
            Assert.True(C.GetFrequencyHopTable(ReadTable))
            Assert.Equal(Table, ReadTable)
            ' UInt32(62) declares 63 entries, which is too many for a hop table, so the call
            ' throws before anything is sent.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() C.SetFrequencyHopTable(New UInt32(62) {}))

            Dim PMode As PowerMode
            Dim UMode As UserMode
            Dim Value As Byte
            Assert.True(C.SetPowerMode(PowerMode.MaxSave))
            Assert.True(C.GetPowerMode(PMode))
            Assert.Equal(PowerMode.MaxSave, PMode)
            Assert.True(C.SetUserMode(UserMode.Portal))
            Assert.True(C.GetUserMode(UMode))
            Assert.Equal(UserMode.Portal, UMode)
            Assert.True(C.SetReaderConfiguration(ReaderConfigCode.UniqueByData, 1))
            Assert.True(C.GetReaderConfiguration(ReaderConfigCode.UniqueByData, Value))
            Assert.Equal(1, CInt(Value))
            Assert.True(C.SetProtocolConfiguration(ProtocolValue.Gen2, &H12, Nothing, 7))
            Assert.True(C.GetProtocolConfiguration(ProtocolValue.Gen2, &H12, Value))
            Assert.Equal(7, CInt(Value))
        End Using
    End Sub

    <Fact>
    Public Sub GPIOOutputsAreSetAndInputsRead()
        Using Rig As New ReaderRig()
            Dim Outputs() As Boolean = Nothing
            Dim In1, In2 As Boolean
            Assert.True(Rig.Comm.SetUserGPOutputs(GPOutput.Output2, True))
            Assert.True(Rig.Comm.GetUserGPOutputs(Outputs))
            ' Output2 is the second element of the returned array.
            Assert.Equal({False, True}, Outputs)
            Rig.Reader.GPInputs(0) = True
            Assert.True(Rig.Comm.GetUserGPInputs(In1, In2))
            Assert.Equal({True, False}, {In1, In2})
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticsReportTheReader()
        Using Rig As New ReaderRig()
            Dim Temp As Byte
            Dim Stat As Byte
            Dim Protocols() As ApplicationProtocol = Nothing
            Dim Regions As List(Of RegionCodes) = Nothing
            Dim Hardware() As Byte = Nothing
            Assert.True(Rig.Comm.GetCurrentTemperature(Temp))
            Assert.InRange(Temp, 1, 80)
            Assert.True(Rig.Comm.GetReaderStatistics(StatisticsFlag.Temperature, Stat))
            ' The temperature statistic must match the temperature command's value.
            Assert.Equal(Temp, Stat)
            Assert.True(Rig.Comm.GetAvailableProtocols(Protocols))
            Assert.Contains(ApplicationProtocol.Gen2, Protocols)
            Assert.True(Rig.Comm.GetAvailableRegions(Regions))
            Assert.Equal("NA EU3 Open", String.Join(" ", Regions))
            Assert.True(Rig.Comm.GetHardwareVersion(0, Hardware))
            ' The binary hardware version equals the bytes of the HardwareVersion string:
            ' "18010009" gives 4 bytes.
            Assert.Equal(ReaderRig.HexBytes(Rig.Comm.HardwareVersion), Hardware)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpkeepInTheBootLoader()
        Using Rig As New ReaderRig()
            Dim C As MercuryComm = Rig.Comm
            Dim Program As ProgramCodes
            Dim Size As UInt32? = Nothing
            Dim Words() As UInt16 = Nothing
            Assert.True(C.StartBootloader())
            C.GetCurrentProgram(Program)
            Assert.Equal(ProgramCodes.Bootloader, Program)
            Assert.True(C.VerifyImageCRC())

            Assert.True(C.GetSectorSize(FlashMemorySector.Sector_2, Size))
            Assert.Equal(4096UI, Size.Value)
            Assert.True(C.EraseFlashSector(0, FlashMemorySector.Sector_2))
            ' Offsets are in bytes. Bytes 0–3 get 12 34 56 78. A plain write over bytes 2–3 fails
            ' because they already hold data, while Modify replaces them with AB CD. Word 2 (bytes
            ' 4–5) keeps its erased FFFF, giving {1234, ABCD, FFFF}.
            Assert.True(C.WriteFlashSector(0, 0, FlashMemorySector.Sector_2, {&H12, &H34, &H56, &H78}))
            Assert.False(C.WriteFlashSector(0, 2, FlashMemorySector.Sector_2, {0, 0}))
            Assert.True(C.ModifyFlashSector(0, 2, FlashMemorySector.Sector_2, {&HAB, &HCD}))
            Assert.True(C.ReadFlash(FlashMemorySector.Sector_2, 0, 3, Words))
            Assert.Equal({&H1234US, &HABCDUS, &HFFFFUS}, Words)

            Assert.True(C.SetBaudRate(57600))
            ' An unsupported baud rate throws instead of returning False.
            Assert.Throws(Of RenleTro.Utility.InvalidArgException)(Function() C.SetBaudRate(12345))
            ' Booting the firmware returns the reader to the application program.
            Assert.True(C.BootFirmware())
            C.GetCurrentProgram(Program)
            Assert.Equal(ProgramCodes.Application, Program)
        End Using
    End Sub

End Class
