' Abstract base for serializable data-contract messages that carry a timestamp, an error code and
' an error text in a fixed member order. The default constructor stamps the current local time and
' sets OK with an empty message. The error constructor chains to it first, so the timestamp is
' still set before the code and text are overwritten. IsError, Success and IsTxError are all
' derived from ErrCode alone.
Imports System.Runtime.Serialization

<Serializable()>
<DataContract()>
Public MustInherit Class CoreMessage

    <DataMember(IsRequired:=True, Order:=0)>
    Public CurrentTime As Date

    <DataMember(IsRequired:=True, Order:=1)>
    Public ErrCode As ErrorCode

    <DataMember(IsRequired:=True, Order:=2)>
    Public ErrMsg As String

    Public Sub New()
        CurrentTime = Date.Now
        ErrCode = ErrorCode.OK
        ErrMsg = ""
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        Me.New()
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' Copies the source's original timestamp instead of taking Date.Now, so a copied message keeps
    ''' the time it was first created.
    ''' </summary>
    Public sub New(Msg as CoreMessage)
        CurrentTime = Msg.CurrentTime
        ErrCode = Msg.ErrCode
        ErrMsg = Msg.ErrMsg
    End sub

    ''' <summary>
    ''' Leaves CurrentTime unchanged, unlike ClearError, which also restamps the time.
    ''' </summary>
    Public Sub SetError(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    Public Sub ClearError()
        CurrentTime = Date.Now
        ErrCode = ErrorCode.OK
        ErrMsg = ""
    End Sub

    Public ReadOnly Property IsError() As Boolean
        Get
            Return (ErrCode <> ErrorCode.OK)
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean
        Get
            Return Not IsError
        End Get
    End Property

    Public ReadOnly Property IsTxError() As Boolean
        Get
            Return (ErrCode = ErrorCode.TX_ERROR)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("CoreMsg: {0} {1}", ErrCode.ToString, ErrMsg)
    End Function

End Class
