' Carries RFID tag reads and service status between a service layer and its callers, marked for
' both data-contract and XML serialization. TagObservation keeps a tag's identity in two forms, a
' parsed EPCEncoding and a text string, and the EPCData and TagId setters keep the two in step. If
' the text cannot be parsed, only the raw string is kept. The URI text, SGTIN-96 view and GTIN
' number are worked out each time they are read. ServiceStatus pairs a service name with an open,
' closed or unknown state and an error message.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' These objects are returned from and while interfacing with the service layer.
''' </summary>
''' <remarks>
''' These objects are taylored for the specific requiremens of the service layer
''' and should not be used elsewhere.
''' </remarks>

<DataContract, CLSCompliant(False), Serializable, DebuggerDisplay("{ToString(),nq}")>
Public Class TagObservation

    ' Identity key
    <XmlIgnore>Public IdentKey As Long

    ' The data in the tag
    Protected mEPCData As String
    ''' <summary>
    ''' Parsed form of the tag; whenever it is set through TagId, mEPCData holds its hex encoding.
    ''' </summary>
    Protected mTagId As EPCEncoding

    ' The time that the tag was seen
    <DataMember> Public Timestamp As Date

    ' The TID of the tag
    <DataMember> Public TagTID As String

    ' What station?
    <DataMember> Public StationName As String

    <Serializable>
    Enum ObservationType As Integer
        Unknown = 0
        Initialize
        FailedTag
        Visibility
        Kill
    End Enum
    ' This holds the reader that saw it
    <DataMember> Public ReaderId As Int32

    ' Antenna number of that particular reader
    <DataMember> Public Antenna As Int32

    <DataMember> Public ObsType As ObservationType

    <DataMember> Public PickListNumber As String
    <DataMember> Public ItemNumber As String
    <DataMember> Public ItemDescription As String

    ''' <summary>
    ''' This needs to be here for Serialization!!!
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Goes through the EPCData setter, so the string is parsed and, on success, also fills TagId;
    ''' ItemDescription is left unset by both constructors.
    ''' </summary>
    Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String, ByVal TagTID As String, ByVal StationName As String, ByVal ReaderId As Int32, ByVal Antenna As Int32, ByVal PickListNumber As String, ByVal ItemNumber As String, ByVal ObsType As ObservationType)
        Me.Timestamp = Timestamp
        Me.EPCData = EPCData
        Me.TagTID = TagTID
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.PickListNumber = PickListNumber
        Me.ItemNumber = ItemNumber
        Me.ObsType = ObsType
    End Sub

    ''' <summary>
    ''' Goes through the TagId setter, so mEPCData is filled with the hex encoding of the given tag.
    ''' </summary>
    Public Sub New(ByVal Timestamp As Date, ByVal TagId As EPCEncoding, ByVal TagTID As String, ByVal StationName As String, ByVal ReaderId As Int32, ByVal Antenna As Int32, ByVal PickListNumber As String, ByVal ItemNumber As String, ByVal ObsType As ObservationType)
        Me.Timestamp = Timestamp
        Me.TagId = TagId
        Me.TagTID = TagTID
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.PickListNumber = PickListNumber
        Me.ItemNumber = ItemNumber
        Me.ObsType = ObsType
    End Sub

    ' The data in the tag
    <DataMember(IsRequired:=True)>
    Public Property EPCData() As String
        Get
            Return mEPCData
        End Get
        Set(ByVal value As String)
            If (Not value Is Nothing) Then
                ' Convert to tagid
                TagId = Nothing
                ' Passing the TagId property ByRef makes VB write the parse result back through
                ' the TagId setter, which on success replaces mEPCData with the hex encoding; only
                ' on failure is the raw text stored.
                If (Not EPCEncoding.TryParse(value, TagId)) Then
                    mEPCData = value
                End If
            Else
                ' Nothing clears both forms, so the two never disagree after a null assignment.
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property
    <XmlIgnore>
    Public Property TagId() As EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal value As EPCEncoding)
            If (value IsNot Nothing) Then
                mTagId = value
                ' The hex string is derived from the tag, so any text given earlier is replaced by
                ' this encoding.
                mEPCData = EPCCodec.EncodeAsHexString(mTagId)
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property SGTIN96Tag() As SGTIN96
        Get
            ' Nothing whenever there is no parsed tag or it is not an SGTIN-96.
            Return (TryCast(TagId, SGTIN96))
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property GTINVal() As UInt64
        Get
            If (Me.SGTIN96Tag IsNot Nothing) Then
                ' Rebuilds the GTIN from the tag's GTIN and company prefix fields, then
                ' disassembles it and converts it to a number, so the value is recomputed on every
                ' read.
                Return (RenleTro.GS1.GlobalTradeItemNumber.toULONG( _
                      RenleTro.GS1.GlobalTradeItemNumber.DisassembleGTIN( _
                      RenleTro.GS1.GlobalTradeItemNumber.AssembleGTIN( _
                      Me.SGTIN96Tag.GTIN, Me.SGTIN96Tag.CompanyPrefix, True)))) ' throws exception if not valid and True below
            Else
                ' Tags that are not SGTIN-96, and unparsed text, give 0.
                Return (0)
            End If
        End Get
    End Property



    ''' <summary>
    ''' The XML form stores only the parsed tag as hex; its setter writes mTagId directly, bypassing
    ''' the TagId setter, so mEPCData is not changed here.
    ''' </summary>
    <XmlElement("TagId")>
    Protected Property XmlTagId() As String
        Get
            Return (EPCCodec.EncodeAsHexString(mTagId))
        End Get
        Set(ByVal value As String)
            mTagId = Nothing
            EPCEncoding.TryParse(value, mTagId)
        End Set
    End Property

    ''' <summary>
    ''' Prefers the URI form of a parsed tag and falls back to the raw text, which may be Nothing.
    ''' </summary>
    Public ReadOnly Property TagAsString() As String
        Get
            If (mTagId IsNot Nothing) Then
                Return (EPCCodec.EncodeAsURI(mTagId))
            Else
                Return (mEPCData)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unknown and any value outside the enum both give "Unknown".
    ''' </summary>
    Public Shared Function ObservationTypeToString(ByVal ObsType As ObservationType) As String
        Select Case (ObsType)
            Case TagObservation.ObservationType.Initialize
                Return ("Initialize")
            Case TagObservation.ObservationType.FailedTag
                Return ("FailedTag")
            Case TagObservation.ObservationType.Visibility
                Return ("Visibility")
            Case TagObservation.ObservationType.Kill
                Return ("Kill")
            Case Else
                Return ("Unknown")
        End Select
    End Function

    Public ReadOnly Property ObsTypeAsString() As String
        Get
            Return (ObservationTypeToString(ObsType))
        End Get
    End Property

    ''' <summary>
    ''' Reverses ObservationTypeToString; any other text, for example "Kill " with a trailing space,
    ''' sets Unknown.
    ''' </summary>
    Public Sub SetObsType(ByVal value As String)
        Select Case (value)
            Case "Initialize"
                Me.ObsType = TagObservation.ObservationType.Initialize
            Case "FailedTag"
                Me.ObsType = TagObservation.ObservationType.FailedTag
            Case "Visibility"
                Me.ObsType = TagObservation.ObservationType.Visibility
            Case "Kill"
                Me.ObsType = TagObservation.ObservationType.Kill
            Case Else
                Me.ObsType = TagObservation.ObservationType.Unknown
        End Select
    End Sub

    ''' <summary>
    ''' Copies the fields directly instead of using the setters, so nothing is parsed again; the
    ''' copy shares the same mTagId object.
    ''' </summary>
    Function Clone() As TagObservation
        Dim copy = New TagObservation()
        copy.IdentKey = IdentKey
        copy.Timestamp = Timestamp
        copy.mEPCData = mEPCData
        copy.mTagId = mTagId
        copy.TagTID = TagTID
        copy.StationName = StationName
        copy.ReaderId = ReaderId
        copy.Antenna = Antenna
        copy.ObsType = ObsType
        copy.PickListNumber = PickListNumber
        copy.ItemNumber = ItemNumber
        copy.ItemDescription = ItemDescription
        Return (copy)
    End Function

    Public Overrides Function ToString() As String
        ' For example, reader 3 on antenna 2 shows as "3/2" before the observation type name.
        Return (String.Format("{0} {1} {2} {3} {4}/{5} {6}", Timestamp, Me.TagAsString(), TagTID, StationName, ReaderId, Antenna, ObsTypeAsString))
    End Function

End Class


''' <summary>
''' Reports whether a named service is open or closed, with any error text.
''' </summary>
<DataContract, Global.System.Serializable()> Public Class ServiceStatus

    <DataMember> Public ServiceName As String

    Public Enum ServiceState As Integer
        Unknown = 0
        Open = 1
        Closed = 2
    End Enum
    <DataMember> Public State As ServiceState

    <DataMember> Public ErrMsg As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal ServiceName As String)
        ' A new status starts as Unknown with no error message.
        Me.New(ServiceName, ServiceState.Unknown, Nothing)
    End Sub
    Public Sub New(ByVal ServiceName As String, ByVal State As ServiceState, ByVal ErrMsg As String)
        Me.ServiceName = ServiceName
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub
    ''' <summary>
    ''' Replaces the state and message together, so passing Nothing clears the previous error.
    ''' </summary>
    Public Sub SetState(ByVal State As ServiceState, ByVal ErrMsg As String)
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub
End Class
