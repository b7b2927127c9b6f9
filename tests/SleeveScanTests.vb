Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports GalaxyTrack.Ralnovio.SleeveScan
Imports RenleTro


''' <summary>
''' SleeveScan's tests share the reader control (one per process), the Core stand-in's subscription
''' and the program's options file, so they run alone.
''' </summary>
<CollectionDefinition("SleeveScan", DisableParallelization:=True)>
Public Class SleeveScanCollection
End Class

''' <summary>
''' SleeveScan's window driven as a person would: on a UI thread of its own, with the reader and the
''' Core stand-ins hosted in this process.
''' </summary>
<Collection("SleeveScan")>
Public Class SleeveScanTests
    Implements IDisposable

    Private Const ReaderPort As Integer = 18301
    Private Const OtherReaderPort As Integer = 18303
    Private Const KnownEPC As String = "3074257BF7194E4000001A85"
    Private Const KnownTID As String = "E2801105200074A10000A001"

    Private ReadOnly TagFile As String = Path.GetTempFileName()
    Private ReadOnly Reader As ReaderModule
    Private ReadOnly Core As New Stubs.CoreService()
    Private Main As frmMain
    Private UiThread As Thread

    Public Sub New()
        SetTags("A001")
        Reader = StartReader(ReaderPort)
        Core.Start("net.tcp://localhost:18302/CoreService")
        AppConfigControl.Load()
        With AppConfigControl.ApplicationOptions
            .ReaderAddress = "localhost:" & ReaderPort
            .ReadPower = 20
            .CoreUrl = "SleeveScanCore"
            .EnableDebugLogging = False
        End With
        AppConfigControl.Save()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If UiThread IsNot Nothing AndAlso UiThread.IsAlive Then
            Act(AddressOf Main.Close)
            UiThread.Join(10000)
        End If
        Reader.Stop()
        Core.Stop()
        Stubs.CoreService.Subscribed = False
        Logger.Level = Logger.LogLevel.Information
        File.Delete(TagFile)
    End Sub

#Region "Rig"

    ''' <summary>A reader stand-in whose serial number is encrypted as a station's is, with the configured password.</summary>
    Private Function StartReader(Port As Integer) As ReaderModule
        Dim module1 As New ReaderModule(Port, TagFile)
        ' The AES key is the SHA-256 hash of the configured password (32 bytes). The random IV is
        ' prepended to the ciphertext, and the whole is Base64-encoded as the serial number.
        Using alg = Security.Cryptography.Aes.Create(), sha = SHA256.Create()
            alg.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Password.Get()))
            Dim plain = Encoding.UTF8.GetBytes("SN-" & Port)
            module1.SerialNumber = Convert.ToBase64String(alg.IV.Concat(alg.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray())
        End Using
        module1.Start()
        Return module1
    End Function

    ''' <summary>Puts in the field the tags of the reader's tag file whose TIDs end so.</summary>
    Private Sub SetTags(ParamArray TidEndings() As String)
        ' Unlike ReaderRig.KeepTags, this drops the "#" lines. The TID is the second
        ' space-separated field, and no endings leaves the file empty.
        File.WriteAllLines(TagFile, File.ReadAllLines(ReaderModule.DefaultTagFile).Where(Function(l) Not l.StartsWith("#") AndAlso TidEndings.Any(Function(e) l.Split(" "c)(1).EndsWith(e))))
    End Sub

    ''' <summary>Opens the window as the program does, on an STA thread with its own message loop.</summary>
    Private Sub Open(Optional Subscribed As Boolean = False)
        ' Set before the window opens, so that its first Core check already sees this state.
        Stubs.CoreService.Subscribed = Subscribed
        Dim shown As New ManualResetEventSlim()
        ' WinForms needs an STA thread with its own message loop. The test thread only waits, up
        ' to 20 s, for Shown.
        UiThread = New Thread(Sub()
                                  Main = New frmMain()
                                  AddHandler Main.Shown, Sub() shown.Set()
                                  Application.Run(Main)
                              End Sub) With {.IsBackground = True}
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        Assert.True(shown.Wait(20000))
    End Sub

    ''' <summary>Opens the window with the Core subscribed and waits until Scan Orders can be clicked.</summary>
    Private Sub OpenOnline()
        Open(True)
        Assert.True(WaitFor(Function() UI(Function() Main.btnScan.Enabled)))
    End Sub

    Private Function UI(Of T)(Read As Func(Of T)) As T
        ' Invoke blocks until the read has run on the window's thread.
        Return CType(Main.Invoke(Read), T)
    End Function

    ''' <summary>Does something on the window's thread without waiting for it (a click may open a modal dialog).</summary>
    Private Sub Act(Action As Action)
        ' BeginInvoke returns at once, so a modal dialog opened by the action cannot block the
        ' test thread.
        Main.BeginInvoke(Action)
    End Sub

    Private Shared Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 15) As Boolean
        Dim deadline = Date.Now.AddSeconds(Seconds)
        ' Polls every 100 ms. The condition is evaluated once more after the deadline, so a late
        ' success still counts.
        While Not Condition() AndAlso Date.Now < deadline
            Thread.Sleep(100)
        End While
        Return Condition()
    End Function

    ''' <summary>The open form that matches, once the window has opened it.</summary>
    Private Function OpenForm(Of T As Form)(Optional Match As Func(Of T, Boolean) = Nothing) As T
        Dim found As T = Nothing
        Assert.True(WaitFor(Function()
                                ' With no Match given, the first open form of type T is taken.
                                found = UI(Function() Application.OpenForms.OfType(Of T)().FirstOrDefault(If(Match, Function(f) True)))
                                Return found IsNot Nothing
                            End Function))
        Return found
    End Function

    ''' <summary>Menu, Options..., and the passcode box that asks first; Nothing enters no passcode and clicks Cancel.</summary>
    Private Sub EnterOptions(Passcode As String)
        Act(Sub()
                Main.btnMenu.PerformClick()
                Main.mnuOptions.PerformClick()
            End Sub)
        Dim box = OpenForm(Of frmEnterPassword)()
        Act(Sub()
                If Passcode Is Nothing Then
                    box.btnCancel.PerformClick()
                Else
                    box.txtPasscode.Text = Passcode
                    box.btnOK.PerformClick()
                End If
            End Sub)
    End Sub

    Private Function GridRows() As String()()
        Return UI(Function() Main.gcOrderView.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.FormattedValue)).ToArray()).ToArray())
    End Function

    ''' <summary>The read power (centi-dBm) the reader stand-in at Port runs at.</summary>
    Private Shared Function ReadPowerAt(Port As Integer) As Integer
        Dim comm As New MercuryComm()
        comm.ConnectEthernet("127.0.0.1", Port)
        Try
            Dim power, max, min As Int16
            comm.GetReadTxPower(power, max, min)
            Return power
        Finally
            comm.Disconnect()
        End Try
    End Function

#End Region

    <Theory>
    <InlineData(False, "Core NOT_SUBSCRIBED")>
    <InlineData(True, "Core Online")>
    Public Sub Start_ShowsReaderAndCoreState(Subscribed As Boolean, CoreText As String)
        Open(Subscribed)

        Assert.True(WaitFor(Function() UI(Function() Main.lblRFIDCoreStatus.Text) = CoreText))
        Assert.Equal("RFID localhost:" & ReaderPort, UI(Function() Main.lblRFIDStatus.Text))
        Assert.Equal(Color.Green, UI(Function() Main.lblRFIDStatus.BackColor))
        Assert.Equal(If(Subscribed, Color.Green, Color.Red), UI(Function() Main.lblRFIDCoreStatus.BackColor))
        ' When not subscribed, the button is given 3 s to stay disabled.
        Assert.Equal(Subscribed, WaitFor(Function() UI(Function() Main.btnScan.Enabled), 3))
    End Sub

    <Fact>
    Public Sub Scan_OneTag_ShowsItsOrderLines()
        OpenOnline()

        Act(AddressOf Main.btnScan.PerformClick)

        Assert.True(WaitFor(Function() GridRows().Length > 0))
        ' The tag label joins the read EPC and TID with "@".
        Assert.Equal(KnownEPC & "@" & KnownTID, UI(Function() Main.lblTagId.Text))
        Assert.Equal({"Order Num", "Pick List", "Cust Num", "Customer", "Item Num", "Description", "Scan Date"},
                     UI(Function() Main.gcOrderView.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray()))
        Dim row = Assert.Single(GridRows())
        Assert.Equal({"5001", "7001", "301", "Harbor Outfitters", "SLV-812345", "Sleeve 40 in, blue"}, row.Take(6).ToArray())
        ' The date is compared in the current culture's "g" format, the same format the grid
        ' shows.
        Assert.Equal(#12/14/2026 9:15:00 AM#.ToString("g"), row(6))
        Assert.Equal("Scan Orders", UI(Function() Main.btnScan.Text))
    End Sub

    <Theory>
    <InlineData("A0FF", "TAG NOT RECOGNIZED")>
    <InlineData("A001 A002", "2 TAGS IN ANTENNA FIELD")>
    <InlineData("", "ROLL A TAG")>
    Public Sub Scan_OtherFields_ShowWhy(TidEndings As String, Message As String)
        ' An empty string splits to no endings, which leaves the field empty.
        SetTags(TidEndings.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        OpenOnline()

        Act(AddressOf Main.btnScan.PerformClick)

        Assert.True(WaitFor(Function() UI(Function() Main.lblErrorStatus.Text) = Message))
        Assert.Empty(GridRows())
    End Sub

    <Fact>
    Public Sub Scan_ClickDuringScan_EndsIt()
        SetTags()
        OpenOnline()
        Act(AddressOf Main.btnScan.PerformClick)
        ' While scanning, the button shows the prompt, and a second click ends the scan.
        Assert.True(WaitFor(Function() UI(Function() Main.btnScan.Text) = "ROLL A TAG"))

        Act(AddressOf Main.btnScan.PerformClick)
        Assert.True(WaitFor(Function() UI(Function() Main.btnScan.Text) = "Scan Orders"))

        ' A tag put in the field now is not read: the scan has ended.
        SetTags("A001")
        ' Two seconds would be long enough for a running scan to pick up the new tag.
        Thread.Sleep(2000)
        Assert.Equal("", UI(Function() Main.lblTagId.Text))
        Assert.Equal("", UI(Function() Main.lblErrorStatus.Text))
    End Sub

    <Fact>
    Public Sub Options_RightPasscode_SavesAndAppliesTheOptions()
        ' A second reader whose serial number is encrypted the same way, for the options to switch
        ' to.
        Dim other = StartReader(OtherReaderPort)
        Try
            Open()
            Assert.True(WaitFor(Function() UI(Function() Main.lblRFIDStatus.BackColor) = Color.Green))

            EnterOptions("2580")
            Dim dlg = OpenForm(Of frmOptions)()
            Act(Sub()
                    dlg.txtReaderAddress.Text = "localhost:" & OtherReaderPort
                    ' 25 dBm is expected back at the reader as 2500 centi-dBm.
                    dlg.numReadPower.Value = 25
                    dlg.btnOK.PerformClick()
                End Sub)

            ' The reader is reconnected at the new address and runs at the new power.
            Assert.True(WaitFor(Function() UI(Function() Main.lblRFIDStatus.Text = "RFID localhost:" & OtherReaderPort AndAlso Main.lblRFIDStatus.BackColor = Color.Green)))
            Assert.True(WaitFor(Function() ReadPowerAt(OtherReaderPort) = 2500))
            ' Reloads the file to confirm the options were saved, not only applied.
            AppConfigControl.Load()
            Assert.Equal("localhost:" & OtherReaderPort, AppConfigControl.ApplicationOptions.ReaderAddress)
            Assert.Equal(25.0, AppConfigControl.ApplicationOptions.ReadPower)
        Finally
            other.Stop()
        End Try
    End Sub

    <Theory>
    <InlineData("1111", True)>
    <InlineData(Nothing, False)>
    Public Sub Options_WithoutThePasscode_OpenNothing(Passcode As String, Warned As Boolean)
        Open()

        EnterOptions(Passcode)

        If Warned Then
            Dim box = OpenForm(Of Form)(Function(f) f.Text = "Invalid Passcode")
            ' The message text is found by reading the box's private string fields through
            ' reflection.
            Dim texts = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Select(Function(f) TryCast(f.GetValue(box), String))
            Assert.Contains("The passcode entered is not valid.", texts)
            Act(AddressOf box.Close)
        End If
        ' A second's wait gives any wrongly opened dialog time to appear before the list of open
        ' forms is checked.
        Thread.Sleep(1000)
        Assert.Equal({"frmMain"}, UI(Function() Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Name).ToArray()))
    End Sub

    <Fact>
    Public Sub Exit_ClosesLogsOffAndReleasesTheReader()
        OpenOnline()

        Act(Sub()
                Main.btnMenu.PerformClick()
                Main.mnuExit.PerformClick()
            End Sub)

        Assert.True(UiThread.Join(10000))
        ' Exit must log off from the Core exactly once.
        Assert.Single(Core.LogOffs)
        ' The program released the reader, so this Instantiate builds a fresh, unconnected
        ' instance.
        Dim reader1 = MXeControl.Instantiate()
        Try
            Assert.False(reader1.IsConnected)
        Finally
            MXeControl.ReleaseInstance(reader1)
        End Try
    End Sub

    <Fact>
    Public Sub Logging_OptionsGiveDebug_CommandLineWins()
        AppConfigControl.ApplicationOptions.EnableDebugLogging = True
        AppConfigControl.Save()
        Open()
        ' The options file alone decides the level when no command line overrides it.
        Assert.Equal(Logger.LogLevel.Debug, Logger.Level)
        Act(AddressOf Main.Close)
        Assert.True(UiThread.Join(10000))

        ' The program started with /LogLevel:Warn logs nothing below Warn, though its options ask for
        ' Debug; the error of its first Core setup (the serial number is not this program's) shows it ran.
        Dim lines As New ConcurrentQueue(Of String)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalaxyTrackRalnovioSleeveScan.exe")
        ' The program runs under mono with standard error redirected. Lines are collected
        ' asynchronously until an Error line shows up or 30 s pass, and then the process is
        ' killed.
        Using program = Process.Start(New ProcessStartInfo("mono", """" & exe & """ /LogLevel:Warn") With {.UseShellExecute = False, .RedirectStandardError = True})
            AddHandler program.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then lines.Enqueue(e.Data)
            program.BeginErrorReadLine()
            Dim ran = WaitFor(Function() lines.Any(Function(l) l.Contains(" Error ")), 30)
            program.Kill()
            Assert.True(ran, String.Join(vbLf, lines))
        End Using
        Assert.DoesNotContain(lines, Function(l) l.Contains(" Information ") OrElse l.Contains(" Debug "))
    End Sub

End Class
