' Defines serializable order records and PalletGroup, which sorts scanned tag observations against
' a single RalnovioOrder. AddTag checks each tag's UPC against the order's item list. A matching
' tag goes into the good list and raises that item's PickQty. Any other tag goes into the bad
' list. The completeness, shortage and overage properties read the order's item state rather than
' the tag lists, so they reflect every PickQty change made through that order. BadTagLineItem
' pairs a tag id, rewritten as its parsed EPC text where parsing succeeds, with an error message.
Imports System.Runtime.Serialization
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal
Imports RenleTro

<Serializable>
<DataContract>
Public Class RalnovioOrder
    <DataMember> Public OrderNumber As String
    <DataMember> Public PickListNumber As String
    <DataMember> Public PickDate As Int32
    <DataMember> Public CustomerNumber As String
    <DataMember> Public CustomerName As String
    <DataMember> Public RalnovioTransferDate As Date
    <DataMember> Public ShipId As String
    <DataMember> Public ItemList As New List(Of RalnovioItem)
    ''' <summary>
    ''' Linear scan of ItemList by UPC; a Nothing list counts as no match.
    ''' </summary>
    Public Function ContainsItem(UPC As UInt64) As Boolean
        If ItemList Is Nothing Then Return False
        For Each item In ItemList
            If item.UPC = UPC Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first item whose UPC matches, or Nothing when the list is Nothing or has no
    ''' match.
    ''' </summary>
    Public Function GetItem(UPC As UInt64) As RalnovioItem
        If ItemList Is Nothing Then Return Nothing
        For Each item In ItemList
            If CULng(item.UPC) = UPC Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sums ShortQty over every item, so an empty list gives 0.
    ''' </summary>
    Public Function ShortCount() As Integer
        ShortCount = 0
        For Each item In ItemList
            ShortCount += item.ShortQty
        Next
    End Function

    ''' <summary>
    ''' An empty item list counts as complete because the loop never runs and the preset True is
    ''' returned.
    ''' </summary>
    Public Function IsComplete() As Boolean
        IsComplete = True
        For Each item In ItemList
            If Not item.IsCompleteItem Then Return False
        Next
    End Function

    Public Function IsShort() As Boolean
        Return Not IsComplete()
    End Function

    Public Function HasOverShip() As Boolean
        HasOverShip = False
        For Each item In ItemList
            If item.IsOverShipped Then Return True
        Next
    End Function

    ''' <summary>
    ''' The clone gets a new list holding the same entries, so later adds or removes on either list
    ''' do not change the other.
    ''' </summary>
    Public Function Clone() As RalnovioOrder
        Clone = New RalnovioOrder
        Clone.OrderNumber = OrderNumber
        Clone.PickListNumber = PickListNumber
        Clone.PickDate = PickDate
        Clone.CustomerNumber = CustomerNumber
        Clone.CustomerName = CustomerName
        Clone.RalnovioTransferDate = RalnovioTransferDate
        Clone.ShipId = ShipId
        If ItemList IsNot Nothing Then
            Clone.ItemList.AddRange(ItemList)
        End If
    End Function

    Public Sub ClearScanQty()
        For Each item In ItemList
            item.PickQty = 0
        Next
    End Sub

    ''' <summary>
    ''' Appends the item count on a new line, or " No item list" when ItemList is Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = String.Format("{0} / {1} | {2} | {3} | {4} / {5} - {6}",
               OrderNumber, PickListNumber, PickDate, CustomerNumber, CustomerName, RalnovioTransferDate, ShipId)
        If ItemList IsNot Nothing Then
            ToString &= String.Format(vbCrLf & "{0} items", ItemList.Count)
        Else
            ToString &= " No item list"
        End If
    End Function

End Class

<Serializable>
<DataContract>
<CLSCompliant(False)>
<DebuggerDisplay("{ToString(),nq}")>
Public Class GalaxyOrder
    <DataMember> Public CustOrderNumber As String
    <DataMember> Public PickListNumber As String
    <DataMember> Public PickDate As Int32
    <DataMember> Public CustomerNumber As String
    <DataMember> Public CustomerName As String
    <DataMember> Public UserId As String
    <DataMember> Public ShipId As String
    <DataMember> Public RalnovioTransferDate As Date
    <DataMember> Public ItemList As New List(Of TagObservation)
    Public Overrides Function ToString() As String
        Return String.Format("{0}/{1}", CustOrderNumber, PickListNumber)
    End Function
End Class

''' <summary>
''' Every PalletGroup built from the same RalnovioOrder, clones included, works on that one order
''' object and its items.
''' </summary>
Public Class PalletGroup
    Public StartTime As Date
    Private mOrder As RalnovioOrder
    ''' <summary>
    ''' Both lists are keyed by the tag's TagTID string, so a tag id can appear at most once per
    ''' list.
    ''' </summary>
    Protected mBadTagList As New SortedList(Of String, TagObservation)
    Protected mPalletLineItems As New SortedList(Of String, TagObservation)
    Public Sub New(CurOrder As RalnovioOrder)
        mOrder = CurOrder
    End Sub
    Public Function GetLineItem(UPC As UInt64) As RalnovioItem
        Return mOrder.GetItem(UPC)
    End Function
    Public ReadOnly Property BadTagList As SortedList(Of String, TagObservation)
        Get
            Return mBadTagList
        End Get
    End Property
    Public ReadOnly Property PalletLineItems As SortedList(Of String, TagObservation)
        Get
            Return mPalletLineItems
        End Get
    End Property
    Public ReadOnly Property GoodTagCount As Integer
        Get
            Return mPalletLineItems.Count
        End Get
    End Property
    Public ReadOnly Property BadTagCount As Integer
        Get
            Return mBadTagList.Count
        End Get
    End Property
    Public ReadOnly Property TotalQty As Integer
        Get
            Return GoodTagCount + BadTagCount
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any tag, good or bad, has been recorded.
    ''' </summary>
    Public ReadOnly Property HasChanged As Boolean
        Get
            Return TotalQty > 0
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the order, so the result depends on item quantities, not on the size of the tag
    ''' lists here.
    ''' </summary>
    Public ReadOnly Property IsComplete As Boolean
        Get
            Return mOrder.IsComplete()
        End Get
    End Property
    Public ReadOnly Property IsShort As Boolean
        Get
            Return mOrder.IsShort()
        End Get
    End Property
    Public ReadOnly Property HasOverage As Boolean
        Get
            Return mOrder.HasOverShip()
        End Get
    End Property
    ''' <summary>
    ''' Valid only while no bad tags have been recorded.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return BadTagCount = 0
        End Get
    End Property

    Public Function ContainsTag(TagTIdStr As String) As Boolean
        If mPalletLineItems.ContainsKey(TagTIdStr) Then Return True
        Return mBadTagList.ContainsKey(TagTIdStr)
    End Function
    Public Function IsBadTag(TagTIdStr As String) As Boolean
        Return mBadTagList.ContainsKey(TagTIdStr)
    End Function
    Public Function IsGoodTag(TagTIdstr As String) As Boolean
        Return mPalletLineItems.ContainsKey(TagTIdstr)
    End Function
    ''' <summary>
    ''' Returns 1 for a tag already held in either list, 2 for a tag whose UPC is on the order, and
    ''' 0 for any other tag. For example, a first scan of a tag with an ordered UPC returns 2,
    ''' raises that item's PickQty from 0 to 1 and fills ItemNumber. A rescan returns 1 and changes
    ''' nothing.
    ''' </summary>
    Public Function AddTag(TagObs As TagObservation, ByRef ItemNumber As String) As Integer
        AddTag = 0
        ' This duplicate check runs before the SortedList.Add calls below, which would throw on a
        ' repeated key.
        If ContainsTag(TagObs.TagTID) Then Return 1
        If TagObs IsNot Nothing Then
            If mOrder.ContainsItem(TagObs.UPC) Then
                mPalletLineItems.Add(TagObs.TagTID, TagObs)
                Dim sitem = mOrder.GetItem(TagObs.UPC)
                sitem.PickQty += 1
                ItemNumber = mOrder.GetItem(TagObs.UPC).ItemNumber
                TagObs.PickListNumber = mOrder.PickListNumber
                TagObs.ItemNumber = ItemNumber
                Return 2
            End If
        End If
        ' Tags whose UPC is not on the order are still stamped with the pick list number before
        ' they go into the bad list.
        TagObs.PickListNumber = mOrder.PickListNumber
        mBadTagList.Add(TagObs.TagTID, TagObs)
    End Function
    ''' <summary>
    ''' Also zeroes every item's PickQty on the shared order, which affects any other group holding
    ''' that order.
    ''' </summary>
    Public Sub Clear()
        mBadTagList.Clear()
        mPalletLineItems.Clear()
        mOrder.ClearScanQty()
    End Sub

    ''' <summary>
    ''' The new SortedLists hold the same TagObservation objects and reference the same order, so
    ''' only list membership is independent.
    ''' </summary>
    Public Function Clone() As PalletGroup
        Clone = New PalletGroup(mOrder)
        Clone.StartTime = Me.StartTime
        Clone.mBadTagList = New SortedList(Of String, TagObservation)
        For Each sline In mBadTagList
            Clone.mBadTagList.Add(sline.Key, sline.Value)
        Next
        Clone.mPalletLineItems = New SortedList(Of String, TagObservation)
        For Each sline In mPalletLineItems
            Clone.mPalletLineItems.Add(sline.Key, sline.Value)
        Next
    End Function
End Class

''' <summary>
''' Holds a tag id with an error message for reporting a rejected tag.
''' </summary>
Public Class BadTagLineItem
    Private mtagid As String, mErrMsg As String
    Public Sub New(TagId As String, ErrMsg As String)
        mtagid = TagId
        Dim oTagEpc As EPCEncoding = Nothing
        ' When ParseEPC yields an encoding object, the stored id becomes that object's text form.
        ' Otherwise the raw TagId passed in is kept.
        Dim Ret As Boolean = EPCUtils.ParseEPC(TagId, oTagEpc)
        If oTagEpc IsNot Nothing Then
            If TypeOf oTagEpc Is SGTIN96 Then
                mtagid = TryCast(oTagEpc, SGTIN96).ToString
            Else
                mtagid = oTagEpc.ToString
            End If
        End If
        mErrMsg = ErrMsg
    End Sub
    Public Property TagId As String
        Get
            Return mtagid
        End Get
        Set(value As String)
            mtagid = value
        End Set
    End Property
    Public Property ErrorMessage As String
        Get
            Return mErrMsg
        End Get
        Set(value As String)
            mErrMsg = value
        End Set
    End Property
End Class
