' Defines the serializable reply messages of a core service and the per-tag record that one of
' them carries. Each reply inherits CoreMessage: the constructor that takes an error code and
' message builds the failure form, and the other constructors build success forms. Each ToString
' builds text from shared format strings, adding the token, the order or one segment per tag when
' present, and DebuggerDisplay shows that text. TagInfo holds one scanned tag's data and is sent
' as the elements of TagInfoResponse.TagList.
Imports System.Runtime.Serialization

<Serializable>
<DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class CoreAuthResponse
    Inherits CoreMessage

    ''' <summary>
    ''' IsRequired makes data-contract deserialization throw when the token is missing from the
    ''' incoming data, even in an error reply.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public AuthToken As String

    ''' <summary>
    ''' Optional and set by no constructor, so the caller fills it after construction or it stays
    ''' Nothing.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=1)>
    Public StationName As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Sub New(ByVal AuthToken As String)
        ' Chaining to the parameterless constructor runs the base initialization before the token
        ' is assigned.
        Me.New()
        Me.AuthToken = AuthToken
    End Sub

    Public Overrides Function ToString() As String
        ' An error reply shows only the code and message, never the token; a success reply shows
        ' only the token.
        If MyBase.IsError() Then
            Return String.Format(Core.Error_Message, Me.ErrCode, Me.ErrMsg)
        Else
            Return String.Format(Login_Message, Me.AuthToken)
        End If
    End Function

End Class

<Serializable>
<DataContract>
<DebuggerDisplay("{ToString(),nq}")>
<CLSCompliant(False)>
Public Class CoreResponse
    Inherits CoreMessage

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Overrides Function ToString() As String
        ' The text is the same whether or not the code means an error.
        Return String.Format(Standard_Message, Me.ErrCode.ToString(), Me.ErrMsg)
    End Function
End Class

<Serializable>
<DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class CoreOrderResponse
    Inherits CoreMessage

    <DataMember()>
    Public Order As RalnovioOrder

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Sub New(ByVal Order As RalnovioOrder)
        Me.New()
        Me.Order = Order
    End Sub

    Public Overrides Function ToString() As String
        ' The code and message line comes first even on success, and order details follow only
        ' when Order is set.
        Dim str As String = String.Format(Core.Error_Message, Me.ErrCode, Me.ErrMsg)

        If Not Order Is Nothing Then
            str = String.Concat(str, String.Format(Core.Order_Info, Me.Order.ToString()))
        End If

        Return str
    End Function
End Class

<Serializable>
<DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class TagInfoResponse
    Inherits CoreMessage

    <DataMember>
    Public TagList As List(Of TagInfo)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Overrides Function ToString() As String
        Dim str As String = String.Format(Core.Error_Message, Me.ErrCode, Me.ErrMsg)

        ' A Nothing list yields only the code and message line; with two tags the text is that
        ' line followed by two Tag_Info segments in list order.
        If Not TagList Is Nothing Then
            For Each t As TagInfo In TagList
                str = String.Concat(str, String.Format(Core.Tag_Info, t.ToString()))
            Next
        End If

        Return str
    End Function

End Class

#Region "OBJECTS"

''' <summary>
''' Only members marked DataMember are serialized by the data contract, so the private fields below
''' travel through their properties, not by their own names.
''' </summary>
<Serializable>
<DataContract>
Public Class TagInfo

    Private _TagTID As String

    Private _ScanDate As DateTime

    Private _CustOrderNumber As Integer

    Private _PickListNumber As Integer

    Private _ItemNumber As String

    Private _ItemDescription As String

    Private _EPCData As String

    Private _StationName As String



    <DataMember>
    Public Property TagTID As String
        Get
            Return Me._TagTID
        End Get
        Set(value As String)
            Me._TagTID = value
        End Set
    End Property

    <DataMember>
    Public Property ScanDate As DateTime
        Get
            Return Me._ScanDate
        End Get
        Set(value As DateTime)
            Me._ScanDate = value
        End Set
    End Property

    <DataMember>
    Public Property CustOrderNumber As Integer
        Get
            Return Me._CustOrderNumber
        End Get
        Set(value As Integer)
            Me._CustOrderNumber = value
        End Set
    End Property

    <DataMember>
    Public Property PickListNumber As Integer
        Get
            Return Me._PickListNumber
        End Get
        Set(value As Integer)
            Me._PickListNumber = value
        End Set
    End Property

    <DataMember>
    Public Property ItemNumber As String
        Get
            Return Me._ItemNumber
        End Get
        Set(value As String)
            Me._ItemNumber = value
        End Set
    End Property

    <DataMember>
    Public Property ItemDescription As String
        Get
            Return Me._ItemDescription
        End Get
        Set(value As String)
            Me._ItemDescription = value
        End Set
    End Property

    <DataMember>
    Public Property EPCData As String
        Get
            Return Me._EPCData
        End Get
        Set(value As String)
            Me._EPCData = value
        End Set
    End Property

    <DataMember>
    Public Property StationName As String
        Get
            Return Me._StationName
        End Get
        Set(value As String)
            Me._StationName = value
        End Set
    End Property

    ''' <summary>
    ''' These auto-properties keep their own hidden backing fields; value-typed ones that are never
    ''' assigned serialize as their type defaults, such as 0 or a zero character.
    ''' </summary>
    <DataMember>
    Public Property RFITMSEQ As Double

    <DataMember>
    Public Property RFPCKLST As String

    <DataMember>
    Public Property RFPCKDTE As Date

    <DataMember>
    Public Property RFPCKQTY As String

    <DataMember>
    Public Property RFCUSNO As Integer

    <DataMember>
    Public Property RFCUSNM As String

    <DataMember>
    Public Property RFUSERID As String

    <DataMember>
    Public Property RFIDFLAG As Char

    <DataMember>
    Public Property RFSTATUS As Char

    <DataMember>
    Public Property RFUPC As String

End Class

#End Region
