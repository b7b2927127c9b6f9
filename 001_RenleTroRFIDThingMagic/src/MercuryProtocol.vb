''' <summary>
''' Sends and receives the frames of the reader module's serial protocol over a serial port, a TCP
''' connection or a ByteStreamIO the caller hands in. The host side receives replies; made with
''' ReceivesCommands = True it is the reader's side and receives commands.
''' </summary>
Public Class MercuryProtocol
    Implements IDisposable

    Private mStream As ByteStreamIO
    Private ReadOnly mReceivesCommands As Boolean
    Private ReadOnly mReceived As New List(Of Byte)

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(ByVal ReceivesCommands As Boolean)
        mReceivesCommands = ReceivesCommands
    End Sub

    Public Sub Open(ByVal Stream As ByteStreamIO)
        Close()
        mReceived.Clear()
        mStream = Stream
    End Sub

    Public Sub Open(ByVal PortName As String, ByVal Baud As Integer, ByVal Parity As IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As IO.Ports.StopBits, Optional ByVal HandShake As IO.Ports.Handshake = IO.Ports.Handshake.None)
        Dim Port As New IO.Ports.SerialPort(PortName, Baud, Parity, DataBits, StopBits) With {.Handshake = HandShake}
        Port.Open()
        Open(New SerialStreamIO(Port))
    End Sub

    Public Sub OpenEthernet(ByVal Host As String, ByVal Port As Integer)
        Dim Client As New Net.Sockets.TcpClient(Host, Port) With {.NoDelay = True}
        Open(New ByteStreamIO(Client.GetStream(), 0))
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mStream IsNot Nothing AndAlso mStream.IsOpen
        End Get
    End Property

    Public Property BaudRate As Integer
        Get
            Return If(mStream Is Nothing, 0, mStream.BaudRate)
        End Get
        Set(ByVal Value As Integer)
            If mStream IsNot Nothing Then mStream.BaudRate = Value
        End Set
    End Property

    Public Function SendMsg(ByVal Frame As MercuryFrame) As Boolean
        If Not IsOpen Then Return False
        ' A command starts a new exchange: what is left of an earlier reply is dropped.
        If Not mReceivesCommands Then mReceived.Clear()
        Try
            mStream.Write(Frame.ToBytes())
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The next whole frame with a good CRC that arrives within Timeout_ms, else Nothing. Bytes before
    ''' a start byte and frames with a bad CRC are dropped.
    ''' </summary>
    Public Function RcvMsg(ByVal Timeout_ms As Integer) As MercuryFrame
        Dim Deadline As Long = Environment.TickCount + CLng(Timeout_ms)
        Do
            Dim Frame As MercuryFrame = TakeFrame()
            If Frame IsNot Nothing Then Return Frame
            Dim Left As Long = Deadline - Environment.TickCount
            If Left <= 0 OrElse Not IsOpen Then Return Nothing
            Dim Bytes() As Byte = mStream.Read(CInt(Left))
            If Bytes IsNot Nothing Then mReceived.AddRange(Bytes)
        Loop
    End Function

    Private Function TakeFrame() As MercuryFrame
        Dim HeaderLength As Integer = If(mReceivesCommands, 3, 5)
        Do
            Dim Start As Integer = mReceived.IndexOf(MercuryFrame.SOH)
            If Start < 0 Then
                mReceived.Clear()
                Return Nothing
            End If
            mReceived.RemoveRange(0, Start)
            If mReceived.Count < 2 Then Return Nothing
            Dim Total As Integer = HeaderLength + mReceived(1) + 2
            If mReceived.Count < Total Then Return Nothing
            Dim Bytes() As Byte = mReceived.GetRange(0, Total).ToArray()
            If MercuryFrame.CalcCRC(Bytes, 1, Total - 3) = (CInt(Bytes(Total - 2)) << 8 Or Bytes(Total - 1)) Then
                mReceived.RemoveRange(0, Total)
                Dim Payload() As Byte = ArrayEx.GetSubset(Bytes, HeaderLength, Total - HeaderLength - 2)
                If mReceivesCommands Then
                    Return New MercuryCmdFrame(CType(Bytes(2), MercuryCmds)) With {.Payload = Payload}
                End If
                Return New MercuryRspFrame(Bytes(2), CUShort(CInt(Bytes(3)) << 8 Or Bytes(4)), Payload)
            End If
            ' Not a frame after all: look for the next start byte.
            mReceived.RemoveAt(0)
        Loop
    End Function

    Public Sub Close()
        If mStream IsNot Nothing Then mStream.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' A serial port as a ByteStreamIO: a new baud rate is applied to the port.
    ''' </summary>
    Private Class SerialStreamIO
        Inherits ByteStreamIO

        Private ReadOnly mPort As IO.Ports.SerialPort

        Public Sub New(ByVal Port As IO.Ports.SerialPort)
            MyBase.New(Port.BaseStream, Port.BaudRate)
            mPort = Port
        End Sub

        Public Overrides Property BaudRate As Integer
            Get
                Return mPort.BaudRate
            End Get
            Set(ByVal Value As Integer)
                mPort.BaudRate = Value
            End Set
        End Property

        Public Overrides Sub Close()
            MyBase.Close()
            mPort.Close()
        End Sub
    End Class
End Class
