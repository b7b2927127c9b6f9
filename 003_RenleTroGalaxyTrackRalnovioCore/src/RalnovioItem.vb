' Holds one pick line: the item's identity, the quantity to pick and the count scanned so far,
' with read-only properties comparing those two counts to report complete, short or over.
Imports System.Runtime.Serialization

<Serializable(), DataContract()>
Public Class RalnovioItem
	Private _ItemNumber As String
	Private _Description As String
	Private _ItemUPC As ULong
	Private _SequenceNumber As Integer
	Private _PickQty As Double
	Private _UserID As String
	Private _RFIDFlag As Char
	Private _RFStatus As Char
	Private _QtyScanned As Integer

	<DataMember()>
	Public Property ItemNumber() As String
		Get
			Return _ItemNumber
		End Get
		Set(value As String)
			_ItemNumber = value
		End Set
	End Property

	<DataMember()>
	Public Property Description() As String
		Get
			Return _Description
		End Get
		Set(value As String)
			_Description = value
		End Set
	End Property

	<DataMember()>
	Public Property ItemUPC() As ULong
		Get
			Return _ItemUPC
		End Get
		Set(value As ULong)
			_ItemUPC = value
		End Set
	End Property

	<DataMember()>
	Public Property SequenceNumber() As Integer
		Get
			Return _SequenceNumber
		End Get
		Set(value As Integer)
			_SequenceNumber = value
		End Set
	End Property

	<DataMember()>
	Public Property PickQty() As Double
		Get
			Return _PickQty
		End Get
		Set(value As Double)
			_PickQty = value
		End Set
	End Property

	<DataMember()>
	Public Property UserID() As String
		Get
			Return _UserID
		End Get
		Set(value As String)
			_UserID = value
		End Set
	End Property

	<DataMember()>
	Public Property RFIDFlag() As Char
		Get
			Return _RFIDFlag
		End Get
		Set(value As Char)
			_RFIDFlag = value
		End Set
	End Property

	<DataMember()>
	Public Property RFStatus() As Char
		Get
			Return _RFStatus
		End Get
		Set(value As Char)
			_RFStatus = value
		End Set
	End Property

	''' <summary>
	''' Not marked DataMember, so data-contract serialization does not carry the scanned count.
	''' </summary>
	Public Property QtyScanned() As Integer
		Get
			Return _QtyScanned
		End Get
		Set(value As Integer)
			_QtyScanned = value
		End Set
	End Property

	Public ReadOnly Property IsPickedComplete() As Boolean
		Get
			' Compares an Integer to a Double exactly, so a fractional PickQty such as 2.5 never
			' equals any scan count.
			Return QtyScanned = PickQty
		End Get
	End Property

	Public ReadOnly Property IsShort() As Boolean
		Get
			Return PickQty > QtyScanned
		End Get
	End Property

	Public ReadOnly Property IsOver() As Boolean
		Get
			Return QtyScanned > PickQty
		End Get
	End Property

	Public ReadOnly Property ShortCount() As Integer
		Get
			' Clamped at zero so over-scans report no shortage; CInt rounds half to even, so
			' PickQty 2.5 with 2 scanned gives 0.5, which becomes 0 while IsShort is true.
			Return CInt(Math.Max(PickQty - QtyScanned, 0))
		End Get
	End Property

	Public Function IsRFID() As Boolean
		' Only an uppercase Y counts; any other character, including an unset Char, means not
		' RFID.
		Return RFIDFlag = "Y"c
	End Function

	Public Overrides Function ToString() As String
		' PickQty is printed with no decimal places, and QtyScanned is left out.
		Return String.Format("RalnovioItem: {0} {1} {2} {3} {4:f0} {5} {6} {7}",
					  ItemNumber, Description, ItemUPC, SequenceNumber, PickQty, UserID, RFIDFlag, RFStatus)
	End Function

End Class
