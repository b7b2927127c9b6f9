Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The program's options, kept as XML in ApplicationOptions.xml beside the program. frmMain loads
''' them at start and frmOptions saves them.
''' </summary>
Public Class AppConfigControl

    Private Shared ReadOnly OptionsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ApplicationOptions.xml")

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(AppOptions))

    Public Shared Property ApplicationOptions As New AppOptions

    ''' <summary>
    ''' Reads the options file; without one the options in memory stay.
    ''' </summary>
    Public Shared Sub Load()
        If Not File.Exists(OptionsFile) Then Return
        Using reader As New StreamReader(OptionsFile)
            ApplicationOptions = CType(Serializer.Deserialize(reader), AppOptions)
        End Using
    End Sub

    Public Shared Sub Save()
        Using writer As New StreamWriter(OptionsFile)
            Serializer.Serialize(writer, ApplicationOptions)
        End Using
    End Sub

End Class

Public Class AppOptions
    Public Property EnableDebugLogging As Boolean

    ''' <summary>"host:port" of a networked reader, else the name of its serial port.</summary>
    Public Property ReaderAddress As String = ""

    ''' <summary>Read power in dBm.</summary>
    Public Property ReadPower As Double

    ''' <summary>The name of the Core client endpoint in the program's configuration.</summary>
    Public Property CoreUrl As String = ""

    Public Property MaxLogSize As Integer

    ''' <summary>The admin passcode, encrypted as frmMain.CheckPasswordEntry compares it.</summary>
    Public Property AdminPassword As String = ""
End Class
