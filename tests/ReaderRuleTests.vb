''' <summary>
''' The rules MercuryComm's jobs rest on: the frame CRC, the reply size check and a missing reply,
''' with the replies of the reader stand-in altered on their way by a ReaderRelay.
''' </summary>
Public Class ReaderRuleTests

    <Fact>
    Public Sub FramesCarryTheCrcAndABadCrcIsNoReply()
        ' The module's own version command: FF 00 03, CRC 1D 0C.
        Assert.Equal(New Byte() {&HFF, 0, 3, &H1D, &HC}, New MercuryCmdFrame(MercuryCmds.VersionNumber).ToBytes())
        Using Rig As New ReaderRig(Relayed:=True)
            Dim Temp As Byte
            Rig.Relay.Tamper = Function(F)
                                   Dim Bytes() As Byte = F.ToBytes()
                                   Bytes(Bytes.Length - 1) = Bytes(Bytes.Length - 1) Xor CByte(1)
                                   Return Bytes
                               End Function
            Assert.False(Rig.Comm.GetCurrentTemperature(Temp))
            Rig.Relay.Tamper = Function(F) F.ToBytes()
            Assert.True(Rig.Comm.GetCurrentTemperature(Temp))
        End Using
    End Sub

    <Fact>
    Public Sub AReplyOfTheWrongSizeLeavesTheValueAsItWas()
        Using Rig As New ReaderRig(Relayed:=True)
            Dim Words() As UInt16 = {7}
            Dim Region As RegionCodes = RegionCodes.KR
            Rig.Relay.Tamper = Function(F) New MercuryRspFrame(F.Opcode, F.Status, F.Payload.Concat({CByte(0)}).ToArray()).ToBytes()
            Assert.True(Rig.Comm.ReadTagData(MemoryBank.TID, 0, 6, Words, 500))
            Assert.Equal(New UInt16() {7}, Words)
            Assert.True(Rig.Comm.GetCurrentRegion(Region))
            Assert.Equal(RegionCodes.KR, Region)
        End Using
    End Sub

    <Fact>
    Public Sub ACommandWithoutReplyFailsAndDropsTheConnection()
        Using Rig As New ReaderRig(Relayed:=True)
            Dim Temp As Byte
            Assert.True(Rig.Comm.IsConnected)
            Rig.Relay.Tamper = Function(F) Nothing
            Assert.False(Rig.Comm.GetCurrentTemperature(Temp))
            Assert.False(Rig.Comm.IsConnected)
            Assert.Equal("RecvResponseFailure", Rig.Comm.LastStatusMessage)
        End Using
    End Sub

End Class
