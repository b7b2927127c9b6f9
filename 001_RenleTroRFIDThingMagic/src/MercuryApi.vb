''' <summary>
''' Fixed values of the reader module's command set.
''' </summary>
Public NotInheritable Class MercuryApi
    Private Sub New()
    End Sub

    ' Time allowed for a reply on top of the time a command itself runs on the reader.
    Public Const DEFAULT_MERCURY_RSP_TIMEOUT_ms As Integer = 2500

    ' Tag count byte before a search, and the count a failed search leaves.
    Public Const TAG_SEARCH_NONE As Byte = &H0
    Public Const TAG_SEARCH_ERROR As Byte = &HFF

    ' Select option of a tag operation without a filter.
    Public Const OPTION_BYTE_TAGDATA_SELECT As Byte = &H0
    ' Option 1: asks for extended data (power limits, hop time), and counts one embedded command.
    Public Const OPTION_BYTE_READ_TAG_DATA As Byte = &H1
    ' The option the reader echoes when its reply carries the power limits.
    Public Const OPTION_BYTE_TXTEST As Byte = &H1
    ' Bytes of an embedded read after its opcode: timeout, option, bank, word pointer, word count.
    Public Const READ_DATASTRUCTURE_BYTE_COUNT As Byte = 9
    ' The timeout field of an embedded read (the search's own timeout governs).
    Public Const OPTIONAL_DATA_START_BYTE As UInt16 = 0

    Public Const POWER_CENTIDBM_INVALID As Int16 = Int16.MinValue
End Class
