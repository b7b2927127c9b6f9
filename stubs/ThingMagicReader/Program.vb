' Stands in for the reader module (ThingMagic M6e) that MercuryComm drives over its serial command
' set: a console program that serves that protocol on a loopback TCP port.
'   mono ThingMagicReader.exe [port (18001)] [tag file (ReaderTags.txt beside the program)]
Module Program

    Sub Main(ByVal Args() As String)
        Dim Port As Integer = If(Args.Length > 0, CInt(Args(0)), 18001)
        Dim TagFile As String = If(Args.Length > 1, IO.Path.GetFullPath(Args(1)), ReaderModule.DefaultTagFile)
        Dim Reader As New ReaderModule(Port, TagFile)
        Reader.Start()
        Console.WriteLine("Reader stand-in on localhost:{0}, serial {1}, tags from {2}", Port, Reader.SerialNumber, TagFile)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
