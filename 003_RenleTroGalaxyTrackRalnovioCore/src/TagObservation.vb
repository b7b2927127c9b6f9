Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Imports System
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports RenleTro.GS1
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS


'''<summary>Stores a tag observation, i.e. a tag observed at a particular time by a particular reader.</summary>
''' <remarks>
''' <p>The TagObservation class may be serialized to XML using the XmlSerializer class.  The XmlSerializer class requires that the 
''' element (class) being serialized provided an NoArg constructor, which is provided in this class.</p>
''' </remarks>
<Serializable(), CLSCompliant(False), DataContract(), DebuggerDisplay("{ToString(),nq}")> Public Class TagObservation

    ''' <summary>
    ''' IdentKey is neither a data member nor written to XML. Clone does copy it.
    ''' </summary>
    <XmlIgnore()> Public IdentKey As Long
    Protected mEPCData As String
    Protected mTagId As EPCEncoding

    <DataMember(IsRequired:=True)> Public Timestamp As DateTime
    <DataMember(IsRequired:=True)> Public TagTID As String ' holds the serialized tag tid
    <DataMember(IsRequired:=True)> Public StationName As String
    <DataMember(IsRequired:=True)> Public ReaderId As Integer
    <DataMember(IsRequired:=True)> Public Antenna As Integer
    <DataMember(IsRequired:=True)> Public ObsType As ObservationType
    <DataMember(IsRequired:=True)> Public PickListNumber As Integer
    <DataMember(IsRequired:=True)> Public ItemNumber As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The EPC text goes through the EPCData setter, so it is parsed into TagId when possible.
    ''' </summary>
    Public Sub New(Timestamp As DateTime, EPCData As String, TagTID As String, StationName As String, ReaderId As Integer, Antenna As Integer, PickListNumber As Integer, ItemNumber As String, ObsType As ObservationType)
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
    Public Sub New(Timestamp As DateTime, TagId As EPCEncoding, TagTID As String, StationName As String, ReaderId As Integer, Antenna As Integer, PickListNumber As Integer, ItemNumber As String, ObsType As ObservationType)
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

    ''' <summary>
    ''' Setting EPCData clears TagId first and tries to parse the value. If parsing fails, the
    ''' raw text is kept in mEPCData so it is not lost. Setting Nothing clears both the text and
    ''' the tag.
    ''' </summary>
    <DataMember(IsRequired:=True)> Public Property EPCData As String
        Get
            Return mEPCData
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                TagId = Nothing
                ' parse the value into the TagId; if it cannot be parsed keep the raw value
                If Not SerializationHelper.CreateTag(value, TagId) Then
                    mEPCData = value
                End If
            Else
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property

    <XmlIgnore()> Property TagId As EPCEncoding
        Get
            Return mTagId
        End Get
        Set(value As EPCEncoding)
            ' TagId and mEPCData are kept in step: assigning a tag also rewrites the EPC text,
            ' and assigning Nothing clears both.
            If value IsNot Nothing Then
                mTagId = value
                mEPCData = SerializationHelper.WriteTag(mTagId)
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    <XmlIgnore()> ReadOnly Property SGTIN96Tag As SGTIN96
        Get
            Return TryCast(TagId, SGTIN96)
        End Get
    End Property

    '''<summary>Unique GTIN Value from SGTIN96 tag</summary>
    <XmlIgnore()> ReadOnly Property GTINVal As ULong
        Get
            Dim g = SGTIN96Tag
            If g IsNot Nothing Then
                ' The full GTIN's digits are read as an unsigned 64-bit number.
                ' CULng throws if that text is not a whole number in range.
                Return CULng(Conversion.ToFullGTIN(g.CompanyPrefix, g.ItemRef, True))
            Else
                ' Zero means there is no tag or the tag is not an SGTIN-96.
                Return 0
            End If
        End Get
    End Property

#Region "Serialization Methods"
    ''' <summary>Xml Serialization Method</summary>
    <XmlElement("TagId")> Protected Property XmlTagId As String
        Get
            ' Carries the tag as its EPC URI string under the XML element name TagId. The
            ' setter parses that string back into mTagId.
            Return mTagId.ToEpcUriString
        End Get
        Set(value As String)
            mTagId = Nothing
            SerializationHelper.CreateTag(value, mTagId)
        End Set
    End Property
#End Region

    'return the Tag as the EPC tag string, or the raw EPC data if there is no parsed tag.
    Public ReadOnly Property TagAsString As String
        Get
            ' Falls back to the raw EPC text, so reads that could not be parsed still show
            ' something.
            If mTagId IsNot Nothing Then
                Return mTagId.ToEpcTagString
            Else
                Return mEPCData
            End If
        End Get
    End Property

    Public Shared Function ObservationTypeToString(ObsType As ObservationType) As String
        Select Case ObsType
            Case ObservationType.Initialize : Return "Initialize"
            Case ObservationType.FailedTag : Return "FailedTag"
            Case ObservationType.Visibility : Return "Visibility"
            Case ObservationType.Kill : Return "Kill"
            Case Else : Return "Unknow"
        End Select
    End Function
    Public ReadOnly Property ObsTypeAsString() As String
        Get
            Return ObservationTypeToString(ObsType)
        End Get
    End Property
    ' convert a string to an ObservationType
    Public Sub SetObsType(value As String)
        ' The accepted names must match those returned by ObservationTypeToString. Any other
        ' text sets Unknown.
        Select Case value
            Case "Initialize" : ObsType = TagObservation.ObservationType.Initialize
            Case "FailedTag" : ObsType = TagObservation.ObservationType.FailedTag
            Case "Visibility" : ObsType = TagObservation.ObservationType.Visibility
            Case "Kill" : ObsType = TagObservation.ObservationType.Kill
            Case Else : ObsType = TagObservation.ObservationType.Unknown
        End Select
    End Sub

    Public Function Clone() As TagObservation
        ' Fields are copied directly without going through the EPCData setter, so the raw EPC
        ' text is not parsed again; the clone shares the parsed tag.
        Dim X As TagObservation = New TagObservation
        X.IdentKey = Me.IdentKey
        X.Timestamp = Me.Timestamp
        X.mEPCData = Me.mEPCData
        X.mTagId = Me.mTagId
        X.TagTID = Me.TagTID
        X.StationName = Me.StationName
        X.ReaderId = Me.ReaderId
        X.Antenna = Me.Antenna
        X.ObsType = Me.ObsType
        X.PickListNumber = Me.PickListNumber
        X.ItemNumber = Me.ItemNumber
        Return X
    End Function

    ''' <summary>
    ''' ObsType.ToString gives the enum member name, not the text from ObsTypeAsString.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return String.Format("Observation Timestamp={0}, EPCData={1}, TagTID={2}, Station={3}, ReaderId={4}, Antenna={5}, ObsType={6}", _
                             Timestamp, TagAsString, TagTID, StationName, ReaderId.ToString, Antenna.ToString, ObsType.ToString)
    End Function

#Region "Enumerations"

    ''' <summary>
    ''' Unknown is zero, so a defaulted observation reads as Unknown. The values are implicit,
    ''' so inserting a member would shift the numbers of every member after it.
    ''' </summary>
    <Serializable()> Public Enum ObservationType
        Unknown = 0
        Initialize ' 1
        FailedTag ' 2
        Visibility ' 3
        Kill ' 4
    End Enum
#End Region

End Class
