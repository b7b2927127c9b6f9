Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The reader stand-in on a port of its own (18100-18199) with its own copy of the default tag
''' file, and a MercuryComm connected to it over ConnectEthernet, optionally through a ReaderRelay.
''' </summary>
Public Class ReaderRig
    Implements IDisposable

    Private Shared LastPort As Integer = 18099

    Public ReadOnly Reader As ReaderModule
    Public ReadOnly Comm As New MercuryComm
    Public ReadOnly TagFile As String = IO.Path.GetTempFileName()
    Public ReadOnly Relay As ReaderRelay

    Public Shared Function TakePort() As Integer
        Return Threading.Interlocked.Increment(LastPort)
    End Function

    Public Sub New(Optional Connect As Boolean = True, Optional Relayed As Boolean = False)
        IO.File.Copy(ReaderModule.DefaultTagFile, TagFile, True)
        Reader = New ReaderModule(TakePort(), TagFile)
        Reader.Start()
        If Relayed Then Relay = New ReaderRelay(Reader.Port)
        If Connect Then Comm.ConnectEthernet("127.0.0.1", If(Relayed, Relay.Port, Reader.Port))
    End Sub

    ''' <summary>Puts in the field only the default tags whose TID ends in one of the given endings.</summary>
    Public Sub KeepTags(ParamArray TidEndings() As String)
        IO.File.WriteAllLines(TagFile, IO.File.ReadAllLines(ReaderModule.DefaultTagFile).Where(Function(L) L.StartsWith("#") OrElse TidEndings.Any(Function(E) L.Split(" "c)(1).EndsWith(E))))
    End Sub

    ''' <summary>The EPCs a fresh search finds.</summary>
    Public Function SearchEPCs() As List(Of String)
        Dim Count As Byte
        Dim Tags As List(Of RFIDTag) = Nothing
        Comm.ClearTagBuffer()
        Comm.ReadTagMultiple(20, Count)
        Comm.GetTagsInBuffer(MetaDataFlags.SearchFlag_None, Tags)
        Return Tags.Select(Function(T) T.EPCData).ToList()
    End Function

    Public Shared Function HexBytes(ByVal Hex As String) As Byte()
        Return Enumerable.Range(0, Hex.Length \ 2).Select(Function(I) Convert.ToByte(Hex.Substring(I * 2, 2), 16)).ToArray()
    End Function

    Public Shared Function HexWords(ByVal Hex As String) As UInt16()
        Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(I) Convert.ToUInt16(Hex.Substring(I * 4, 4), 16)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Comm.Disconnect()
        If Relay IsNot Nothing Then Relay.Dispose()
        Reader.Stop()
        IO.File.Delete(TagFile)
    End Sub
End Class

''' <summary>
''' Passes the host's commands to the reader stand-in unchanged and each reply frame through Tamper,
''' which gives the bytes the host gets instead (Nothing: no reply).
''' </summary>
Public Class ReaderRelay
    Implements IDisposable

    Public ReadOnly Port As Integer = ReaderRig.TakePort()
    Public Property Tamper As Func(Of MercuryRspFrame, Byte()) = Function(F) F.ToBytes()
    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, Port)
    Private ReadOnly mReader As TcpClient

    Public Sub New(ByVal ReaderPort As Integer)
        mReader = New TcpClient("127.0.0.1", ReaderPort)
        mListener.Start()
        Dim Pump As New Threading.Thread(AddressOf Run) With {.IsBackground = True}
        Pump.Start()
    End Sub

    Private Sub Run()
        Try
            Dim Host As NetworkStream = mListener.AcceptTcpClient().GetStream()
            Dim Commands As Task = Host.CopyToAsync(mReader.GetStream())
            Dim Replies As New MercuryProtocol()
            Replies.Open(New RenleTro.Communications.ByteStreamIO(mReader.GetStream(), 0))
            Do While Replies.IsOpen
                Dim Reply As MercuryRspFrame = CType(Replies.RcvMsg(1000), MercuryRspFrame)
                Dim Bytes() As Byte = If(Reply Is Nothing, Nothing, Tamper(Reply))
                If Bytes IsNot Nothing Then Host.Write(Bytes, 0, Bytes.Length)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
        mReader.Close()
    End Sub
End Class
