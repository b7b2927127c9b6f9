''' <summary>
''' Station records: StationMaster, StationStatus, StationStatusEvent and StationInfo.
''' </summary>
Public Class CoreStationTests

    Private Shared Function NewMaster() As StationMaster
        ' The ActivationKey becomes StationInfo.UniqueID, as the logon test checks.
        Return New StationMaster("STN1", "Dock 1", "10.0.0.5") With {.ActivationKey = "HOST1.SID1", .LicenseKey = "L1", .SoftwareVersion = "1.0"}
    End Function

    <Theory>
    <InlineData("10.0.0.5", "10.0.0.5")>
    <InlineData("2001:0DB8:0000:0000:0000:0000:0000:0001", "2001:db8::1")>
    <InlineData("not an address", Nothing)>
    <InlineData(Nothing, Nothing)>
    Public Sub StationMaster_KeepsIpAddressCanonical(Given As String, Kept As String)
        ' Valid addresses are kept in canonical form; an IPv6 address, for example, is compressed
        ' and lowercased. Text that is not an address, and Nothing, are kept as Nothing.
        Assert.Equal(Kept, New StationMaster("STN1", "Dock 1", Given).IPAddress)
    End Sub

    <Fact>
    Public Sub StationMaster_ComparesTheNamedMembersOnly()
        Dim a = NewMaster()
        ' CreationDate and the error set below differ from a, yet the two still compare equal, so
        ' neither is among the compared members.
        Dim b As New StationMaster(a) With {.CreationDate = Date.Now}
        b.SetError(ErrorCode.EXPIRED, "other")
        Assert.True(a = b)
        Assert.False(a <> b)

        ' A zero-padded form of the same address still compares equal.
        b.IPAddress = "10.000.0.5"
        Assert.True(a = b)

        ' LicenseKey is compared. The Shared Compare and the <> operator agree.
        b.LicenseKey = "L2"
        Assert.False(StationMaster.Compare(a, b))
        Assert.True(a <> b)
    End Sub

    <Fact>
    Public Sub StationStatus_CopyResetCompare()
        Dim running As New StationStatus(TimeSpan.FromMinutes(5), True, True)
        Dim s As New StationStatus
        ' Copy takes every compared value, so the copy equals its source.
        s.Copy(running)
        Assert.True(s = running)

        ' A changed UpTime breaks equality, so UpTime is compared.
        s.UpTime = TimeSpan.FromMinutes(6)
        Assert.True(s <> running)

        ' After Reset the status equals a newly constructed one.
        s.Reset()
        Assert.True(StationStatus.Compare(s, New StationStatus))
    End Sub

    ''' <summary>A missing old or new status counts as every flag False.</summary>
    <Theory>
    <InlineData(True, True, False, True, False, True, False, True, True)>
    <InlineData(True, True, True, True, True, True, False, False, False)>
    <InlineData(Nothing, Nothing, Nothing, True, False, False, True, False, False)>
    <InlineData(True, False, False, Nothing, Nothing, Nothing, True, False, False)>
    Public Sub StationStatusEvent_FlagsEachChange(OldOn As Boolean?, OldEn As Boolean?, OldRun As Boolean?,
                                                  NewOn As Boolean?, NewEn As Boolean?, NewRun As Boolean?,
                                                  OnChanged As Boolean, EnChanged As Boolean, RunChanged As Boolean)
        ' A row whose IsOn is Nothing gives no status at all. Each row sets all three flags or
        ' none, so En.Value and Run.Value are only read when they have values.
        Dim Status = Function(IsOn As Boolean?, En As Boolean?, Run As Boolean?) _
            If(IsOn.HasValue, New StationStatus With {.IsOnLine = IsOn.Value, .IsEnabled = En.Value, .IsRunning = Run.Value}, Nothing)
        ' In the third row the old status is missing and counts as all False. Against the new
        ' (True, False, False), only the online flag changes. The fourth row is the same case the
        ' other way round.
        Dim ev As New StationStatusEvent(NewMaster(), Status(OldOn, OldEn, OldRun), Status(NewOn, NewEn, NewRun))
        Assert.Equal(OnChanged, ev.IsOnLineChanged)
        Assert.Equal(EnChanged, ev.IsEnabledChanged)
        Assert.Equal(RunChanged, ev.IsRunningChanged)
        Assert.Equal(OnChanged Or EnChanged Or RunChanged, ev.AnyStateChanges())
    End Sub

    <Fact>
    Public Sub StationStatusEvent_ReaderOnLineChangedCounts()
        Dim ev As New StationStatusEvent(NewMaster())
        Assert.False(ev.AnyStateChanges())
        ' ReaderOnLineChanged is not one of the three status flags, yet it alone makes
        ' AnyStateChanges True.
        ev.ReaderOnLineChanged = True
        Assert.True(ev.AnyStateChanges())
    End Sub

    <Fact>
    Public Sub StationInfo_LogonLogoffAndTransactions()
        Dim info As New StationInfo(NewMaster())
        Assert.Equal("HOST1.SID1", info.UniqueID)
        Assert.False(info.IsOnLine)

        ' Logon and logoff each set IsOnLine, LastTransaction, and LastTxTime to their own
        ' timestamp.
        info.StationLoggedOn()
        Assert.True(info.IsOnLine)
        Assert.Equal("Logon", info.LastTransaction)
        Assert.Equal(info.LoggedOn, info.LastTxTime)

        ' An ordinary transaction updates LastTransaction but leaves the online state alone.
        info.LogTransaction("Read")
        Assert.Equal("Read", info.LastTransaction)
        Assert.True(info.IsOnLine)

        info.StationLoggedOff()
        Assert.False(info.IsOnLine)
        Assert.Equal("Logoff", info.LastTransaction)
        Assert.Equal(info.LoggedOff, info.LastTxTime)
        Assert.True(info.LoggedOn <= info.LoggedOff)
    End Sub

End Class
