Namespace Communications

    ''' <summary>
    ''' A two-way byte stream (serial port, TCP connection or any other IO.Stream) with the baud rate
    ''' the link runs at. Reads wait at most a given time; bytes that arrive after a wait ended are
    ''' kept for the next read.
    ''' </summary>
    Public Class ByteStreamIO
        Implements IDisposable

        Private ReadOnly mStream As IO.Stream
        Private ReadOnly mBuffer(1023) As Byte
        Private mPending As Task(Of Integer)
        Private mBaudRate As Integer
        Private mIsOpen As Boolean = True

        Public Sub New(ByVal Stream As IO.Stream, ByVal BaudRate As Integer)
            mStream = Stream
            mBaudRate = BaudRate
        End Sub

        ''' <summary>
        ''' The link's rate. A stream whose rate can change overrides this to apply it.
        ''' </summary>
        Public Overridable Property BaudRate As Integer
            Get
                Return mBaudRate
            End Get
            Set(ByVal Value As Integer)
                mBaudRate = Value
            End Set
        End Property

        ''' <summary>
        ''' False once closed, or once the other end has closed the stream.
        ''' </summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return mIsOpen
            End Get
        End Property

        Public Sub Write(ByVal Data() As Byte)
            mStream.Write(Data, 0, Data.Length)
            mStream.Flush()
        End Sub

        ''' <summary>
        ''' The bytes that arrive within Timeout_ms, or Nothing when none came or the stream ended.
        ''' </summary>
        Public Function Read(ByVal Timeout_ms As Integer) As Byte()
            If Not mIsOpen Then Return Nothing
            If mPending Is Nothing Then mPending = mStream.ReadAsync(mBuffer, 0, mBuffer.Length)
            Try
                If Not mPending.Wait(Math.Max(Timeout_ms, 0)) Then Return Nothing
            Catch ex As AggregateException
                mIsOpen = False
                Return Nothing
            End Try
            Dim Count As Integer = mPending.Result
            mPending = Nothing
            If Count <= 0 Then
                mIsOpen = False
                Return Nothing
            End If
            Return Utility.ArrayEx.GetSubset(mBuffer, 0, Count)
        End Function

        Public Overridable Sub Close()
            mIsOpen = False
            mStream.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
