Namespace Utility

    ''' <summary>
    ''' Builds a byte array from numbers, in big-endian order unless made with BigEndian = False.
    ''' </summary>
    Public Class ByteWriter
        ''' <summary>
        ''' Collects the written bytes in the order written. ToArray copies out everything written
        ''' so far, so it can be called more than once while writing continues.
        ''' </summary>
        Private ReadOnly mStream As New IO.MemoryStream
        Private ReadOnly mBigEndian As Boolean

        ''' <summary>
        ''' BigEndianMode is True, so a writer made this way writes most significant byte first.
        ''' </summary>
        Public Sub New()
            Me.New(BigEndianMode)
        End Sub

        Public Sub New(ByVal BigEndian As Boolean)
            mBigEndian = BigEndian
        End Sub

        ''' <summary>
        ''' Bytes are reversed only when the wanted order differs from the machine's. For example,
        ''' WriteU16(&amp;H1234) on a little-endian machine gets 34 12 from BitConverter; a
        ''' big-endian writer reverses that to 12 34, and a little-endian writer keeps it.
        ''' BitConverter.GetBytes returns a new array each time, so reversing it in place touches no
        ''' caller data.
        ''' </summary>
        Private Sub WriteOrdered(ByVal Bytes() As Byte)
            ' BitConverter gives the machine's order (little-endian here).
            If mBigEndian = BitConverter.IsLittleEndian Then Array.Reverse(Bytes)
            mStream.Write(Bytes, 0, Bytes.Length)
        End Sub

        Public Sub WriteByte(ByVal Value As Byte)
            mStream.WriteByte(Value)
        End Sub

        ''' <summary>
        ''' Writes exactly one byte. ByteReader.ReadBool treats any non-zero byte as True, so only 0
        ''' and 1 round-trip unchanged.
        ''' </summary>
        Public Sub WriteBool(ByVal Value As Boolean)
            mStream.WriteByte(If(Value, CByte(1), CByte(0)))
        End Sub

        Public Sub WriteU16(ByVal Value As UInt16)
            WriteOrdered(BitConverter.GetBytes(Value))
        End Sub

        Public Sub WriteInt16(ByVal Value As Int16)
            WriteOrdered(BitConverter.GetBytes(Value))
        End Sub

        Public Sub WriteDWord(ByVal Value As UInt32)
            WriteOrdered(BitConverter.GetBytes(Value))
        End Sub

        Public Sub WriteInt32(ByVal Value As Int32)
            WriteOrdered(BitConverter.GetBytes(Value))
        End Sub

        ''' <summary>
        ''' Writes the bytes as they are, with no length in front. The reader must already know the
        ''' count to pass to ReadBArray.
        ''' </summary>
        Public Sub WriteBArray(ByVal Values() As Byte)
            mStream.Write(Values, 0, Values.Length)
        End Sub

        ''' <summary>
        ''' No element count is written. Each element is ordered on its own, so an array of two
        ''' values 1 and 2 becomes 00 01 00 02 in big-endian mode.
        ''' </summary>
        Public Sub WriteU16Array(ByVal Values() As UInt16)
            For Each Value As UInt16 In Values
                WriteU16(Value)
            Next
        End Sub

        Public Sub WriteU32Array(ByVal Values() As UInt32)
            For Each Value As UInt32 In Values
                WriteDWord(Value)
            Next
        End Sub

        Public Function ToArray() As Byte()
            Return mStream.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Reads numbers from a byte array, in big-endian order unless made with BigEndian = False.
    ''' Reading past the end throws IO.EndOfStreamException.
    ''' </summary>
    Public Class ByteReader
        ''' <summary>
        ''' Never Nothing: the constructor turns a Nothing array into an empty one. On an empty
        ''' array EOF is True and every read throws IO.EndOfStreamException.
        ''' </summary>
        Private ReadOnly mBytes() As Byte
        Private ReadOnly mBigEndian As Boolean
        ''' <summary>
        ''' Index of the next unread byte. It moves only after a read succeeds; a read that throws
        ''' leaves it where it was.
        ''' </summary>
        Private mPos As Integer

        Public Sub New(ByVal Bytes() As Byte)
            Me.New(Bytes, BigEndianMode)
        End Sub

        Public Sub New(ByVal Bytes() As Byte, ByVal BigEndian As Boolean)
            mBytes = If(Bytes, New Byte() {})
            mBigEndian = BigEndian
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= mBytes.Length
            End Get
        End Property

        Public ReadOnly Property Remaining As Integer
            Get
                Return mBytes.Length - mPos
            End Get
        End Property

        Public Function ReadBArray(ByVal Count As Integer) As Byte()
            ' Checked before anything is copied. A short read therefore consumes nothing, and a
            ' Count of 0 gives an empty array.
            If Count > Remaining Then Throw New IO.EndOfStreamException()
            Dim Result() As Byte = ArrayEx.GetSubset(mBytes, mPos, Count)
            mPos += Count
            Return Result
        End Function

        ' The bytes of one number, in the machine's order for BitConverter.
        Private Function ReadOrdered(ByVal Count As Integer) As Byte()
            Dim Bytes() As Byte = ReadBArray(Count)
            ' Uses the same rule as ByteWriter.WriteOrdered, so a writer and a reader with the
            ' same BigEndian setting read back what was written.
            If mBigEndian = BitConverter.IsLittleEndian Then Array.Reverse(Bytes)
            Return Bytes
        End Function

        Public Function ReadByte() As Byte
            Return ReadBArray(1)(0)
        End Function

        ''' <summary>
        ''' Two's complement by hand, for example 0xFF gives 255 - 256 = -1, and 0x80 gives -128.
        ''' </summary>
        Public Function ReadSByte() As SByte
            Dim Value As Integer = ReadByte()
            Return CSByte(If(Value > 127, Value - 256, Value))
        End Function

        Public Function ReadBool() As Boolean
            Return ReadByte() <> 0
        End Function

        Public Function ReadU16() As UInt16
            Return BitConverter.ToUInt16(ReadOrdered(2), 0)
        End Function

        Public Function ReadInt16() As Int16
            Return BitConverter.ToInt16(ReadOrdered(2), 0)
        End Function

        Public Function ReadU32() As UInt32
            Return BitConverter.ToUInt32(ReadOrdered(4), 0)
        End Function

        Public Function ReadInt32() As Int32
            Return BitConverter.ToInt32(ReadOrdered(4), 0)
        End Function

        ''' <summary>
        ''' A Count of 0 gives an empty array. If the bytes run out partway, the exception comes
        ''' after the earlier elements have already been consumed, so mPos has moved past them.
        ''' </summary>
        Public Function ReadU16Array(ByVal Count As Integer) As UInt16()
            Dim Result(Count - 1) As UInt16
            For I As Integer = 0 To Count - 1
                Result(I) = ReadU16()
            Next
            Return Result
        End Function

        Public Function ReadU32Array(ByVal Count As Integer) As UInt32()
            Dim Result(Count - 1) As UInt32
            For I As Integer = 0 To Count - 1
                Result(I) = ReadU32()
            Next
            Return Result
        End Function
    End Class

End Namespace
