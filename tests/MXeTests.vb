Imports System.Collections.Concurrent

''' <summary>
''' MXeControl driven as frmMain drives it, against the reader stand-in. MXeControl is one shared
''' instance: every test that instantiates it belongs to the collection "MXeControl".
''' </summary>
<Collection("MXeControl")>
Public Class MXeTests

    Private ReadOnly Status As New BlockingCollection(Of Boolean)
    Private ReadOnly Reads As New BlockingCollection(Of List(Of RFIDTag))
    Private ReadOnly Timeouts As New BlockingCollection(Of Date)

    ''' <summary>
    ''' Each test gets a new instance of this class, so these queues start empty per test. The
    ''' control's event handlers add to them from the control's own threads, and the test takes from
    ''' them with timeouts.
    ''' </summary>
    Private Function StartControl(ByVal Rig As ReaderRig) As MXeControl
        ' Instantiate hands out one shared object, as OnlyTheLastReleaseClosesTheReader shows with
        ' Assert.Same. The handlers below therefore attach to whatever instance is current.
        Dim MXe As MXeControl = MXeControl.Instantiate()
        AddHandler MXe.ConnectionStatusChanged, Sub(Connected) Status.Add(Connected)
        AddHandler MXe.RFIDTagsRead, Sub(Ctrl, Tags) Reads.Add(Tags)
        AddHandler MXe.RFIDProcessTimeout, Sub(Ctrl) Timeouts.Add(Date.Now)
        MXe.ReaderAddress = "localhost:" & Rig.Reader.Port
        MXe.AntennaSelect(Antennas.Antenna1)
        MXe.ReadPower = 40
        MXe.Connect()
        Return MXe
    End Function

    ' The next connection status reported within Timeout_ms that equals Connected.
    Private Function Reported(ByVal Connected As Boolean, ByVal Timeout_ms As Integer) As Boolean
        Dim Value As Boolean
        Dim Deadline As Date = Date.Now.AddMilliseconds(Timeout_ms)
        ' Waits only for the time left before the deadline and skips reports that do not match.
        ' Math.Max keeps the wait from going negative: with a 3000 ms limit and 3100 ms already
        ' spent, TryTake gets 0 and returns at once.
        Do While Status.TryTake(Value, Math.Max(0, CInt((Deadline - Date.Now).TotalMilliseconds)))
            If Value = Connected Then Return True
        Loop
        Return False
    End Function

    <Fact>
    Public Sub ScansAsSleeveScanDrivesIt()
        Using Rig As New ReaderRig(Connect:=False)
            Rig.KeepTags("A001")
            Dim MXe As MXeControl = StartControl(Rig)
            Try
                Assert.True(Reported(True, 5000))
                Dim Started As Date = Date.Now
                ' A second connected report must follow the first, 500 to 2500 ms later.
                Assert.True(Reported(True, 2500))
                Assert.InRange((Date.Now - Started).TotalMilliseconds, 500, 2500)
                Assert.True(MXe.IsLowlevelRunning)
                Assert.Equal(Rig.Reader.SerialNumber, MXe.SerialNumber)
                Assert.Equal(30.0, MXe.ReadPower)

                Dim Tags As List(Of RFIDTag) = Nothing
                MXe.StartRFIDScan(5000)
                Assert.True(Reads.TryTake(Tags, 5000))
                Assert.True(MXe.StopRFIDScan(1000))
                Assert.Equal("3074257BF7194E4000001A85", Tags.Single().EPCData)
                Assert.Equal("E2801105200074A10000A001", Tags.Single().EPCTID)

                Rig.KeepTags("A001", "A002")
                ' Drops results left over from the previous scan, so the next TryTake sees only
                ' this scan's read.
                Do While Reads.TryTake(Tags)
                Loop
                MXe.StartRFIDScan(5000)
                Assert.True(Reads.TryTake(Tags, 5000))
                Assert.True(MXe.StopRFIDScan(1000))
                Assert.Equal(2, Tags.Count)

                Rig.KeepTags()
                Do While Reads.TryTake(Tags)
                Loop
                Started = Date.Now
                MXe.StartRFIDScan(2000)
                Dim TimedOut As Date
                ' With no tags in the field, the 2000 ms scan ends by a timeout event. The
                ' accepted window of 1900 to 3000 ms allows for event delivery.
                Assert.True(Timeouts.TryTake(TimedOut, 4000))
                Assert.InRange((TimedOut - Started).TotalMilliseconds, 1900, 3000)
                Assert.Equal(0, Reads.Count)

                Rig.Reader.Stop()
                Assert.True(Reported(False, 3000))
                Rig.Reader.Start()
                Assert.True(Reported(True, 3000))
            Finally
                ' Releasing in Finally keeps a failed assertion from leaving the shared instance
                ' open for the next test in the collection.
                MXeControl.ReleaseInstance(MXe)
            End Try
            Assert.False(MXe.IsConnected)
            Assert.False(MXe.IsLowlevelRunning)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyTheLastReleaseClosesTheReader()
        Using Rig As New ReaderRig(Connect:=False)
            Dim MXe As MXeControl = StartControl(Rig)
            Dim Second As MXeControl = MXeControl.Instantiate()
            Assert.Same(MXe, Second)
            Assert.True(Reported(True, 5000))
            ' Two Instantiate calls are matched by two releases. The reader stays running after
            ' the first release and closes only after the second.
            MXeControl.ReleaseInstance(Second)
            Assert.True(MXe.IsLowlevelRunning)
            MXeControl.ReleaseInstance(MXe)
            Assert.False(MXe.IsConnected)
            ' After the last release, Instantiate builds a new object instead of returning the
            ' closed one.
            Dim Fresh As MXeControl = MXeControl.Instantiate()
            Assert.NotSame(MXe, Fresh)
            MXeControl.ReleaseInstance(Fresh)
        End Using
    End Sub

End Class
