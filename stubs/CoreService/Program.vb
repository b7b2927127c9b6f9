' Stands in for the Core WCF service as a program: listens at the address of its App.config.
Imports System.Configuration
Imports System.Threading

Module Program

    Sub Main()
        Dim address = If(ConfigurationManager.AppSettings("Address"), "net.tcp://localhost:18002/CoreService")
        Dim service As New CoreService()
        service.Start(address)
        Console.WriteLine("Core stand-in listening at {0}. Enter stops it.", address)
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        service.Stop()
    End Sub

End Module
