Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Contains the logic to keep track of pallet statuses
''' </summary>
Public Class PalletGroup

    Public StartTime As Date
    ''' <summary>
    ''' The order is held by reference and never copied. Clear resets its scanned quantities,
    ''' and clones share it, so every group built on this order sees the same QtyScanned counts.
    ''' </summary>
    Private mCurOrder As RalnovioOrder
    ''' <summary>
    ''' Both lists are keyed by tag TID. SortedList.Add throws on a duplicate key, which is why
    ''' AddTag checks ContainsTag first.
    ''' </summary>
    Protected mBadTagList As SortedList(Of String, TagObservation) = New SortedList(Of String, TagObservation)
    Protected mPalletLineItems As SortedList(Of String, TagObservation) = New SortedList(Of String, TagObservation)

    Public Sub New(ByVal CurOrder As RalnovioOrder)
        mCurOrder = CurOrder
    End Sub

    ''' <summary>
    ''' Returns Nothing when the order has no item with this GTIN.
    ''' </summary>
    Public Function GetLineItem(ByVal UPC As ULong) As RalnovioItem
        Return mCurOrder.GetItem(UPC)
    End Function

    Public ReadOnly Property BadTagList() As SortedList(Of String, TagObservation)
        Get
            Return mBadTagList
        End Get
    End Property

    Public ReadOnly Property PalletLineItems() As SortedList(Of String, TagObservation)
        Get
            Return mPalletLineItems
        End Get
    End Property

    Public ReadOnly Property GoodTagCount() As Integer
        Get
            Return mPalletLineItems.Count
        End Get
    End Property

    Public ReadOnly Property BadTagCount() As Integer
        Get
            Return mBadTagList.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts scanned tags, not the quantities ordered on the pick list.
    ''' </summary>
    Public ReadOnly Property TotalQty() As Integer
        Get
            Return Me.GoodTagCount + Me.BadTagCount
        End Get
    End Property

    ''' <summary>
    ''' True exactly when IsValid is false.
    ''' </summary>
    Public ReadOnly Property HasChanged() As Boolean
        Get
            Return (Me.BadTagCount > 0)
        End Get
    End Property

    Public ReadOnly Property IsComplete() As Boolean
        Get
            Return mCurOrder.IsComplete()
        End Get
    End Property

    ''' <summary>
    ''' Exactly the negation of the order's IsComplete.
    ''' </summary>
    Public ReadOnly Property IsShort() As Boolean
        Get
            Return mCurOrder.IsShort()
        End Get
    End Property

    Public ReadOnly Property HasOverage() As Boolean
        Get
            Return mCurOrder.HasOverShip()
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return Me.BadTagCount = 0
        End Get
    End Property

    Public Function ContainsTag(ByVal TagTIdStr As String) As Boolean
        Return ((mPalletLineItems.ContainsKey(TagTIdStr)) OrElse (mBadTagList.ContainsKey(TagTIdStr)))
    End Function

    Public Function IsBadTag(ByVal TagTIdStr As String) As Boolean
        Return (mBadTagList.ContainsKey(TagTIdStr))
    End Function

    Public Function IsGoodTag(ByVal TagTIdstr As String) As Boolean
        Return (mPalletLineItems.ContainsKey(TagTIdstr))
    End Function

    ''' <summary>
    ''' Adds a pallet tag to the list. This does NOT take below min count into account,
    ''' which should be done in the view model layer.
    ''' </summary>
    ''' <param name="TagObs">The pallet tag to add to list</param>
    ''' <returns>0=success, 1=Duplicate Tag, 2=Bad Tag, 3=Overage</returns>
    Public Function AddTag(ByVal TagObs As TagObservation, ByRef ItemNumber As String) As Integer
        Dim RetVal As Integer = 2

        ' A TID already present in either list returns 1 and changes neither list nor any
        ' count.
        If Not Me.ContainsTag(TagObs.TagTID) Then

            ' A tag without a GTIN never touches the order's scanned quantities.
            If TagObs.GTINVal <> 0 Then
                ' Look at ItemList to make sure the GTIN is in there.
                If (mCurOrder.ContainsItem(TagObs.GTINVal)) Then

                    mPalletLineItems.Add(TagObs.TagTID, TagObs)
                    Dim CurItem = mCurOrder.GetItem(TagObs.GTINVal)
                    ' Each accepted tag adds exactly one, so an item's QtyScanned equals the
                    ' accepted tags for its GTIN since the last Clear.
                    CurItem.QtyScanned += 1
                    ItemNumber = mCurOrder.GetItem(TagObs.GTINVal).ItemNumber
                    ' Writes onto the caller's TagObservation object, not a copy.
                    TagObs.PickListNumber = mCurOrder.PickListNumber
                    TagObs.ItemNumber = ItemNumber
                    RetVal = If(CurItem.IsOver, 3, 0)
                End If
            End If

            If (RetVal = 2) Then
                TagObs.PickListNumber = mCurOrder.PickListNumber
                mBadTagList.Add(TagObs.TagTID, TagObs)
            End If
        Else
            RetVal = 1
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Clears the group so that it can be used again
    ''' </summary>
    Public Sub Clear()
        mBadTagList.Clear()
        mPalletLineItems.Clear()
        ' This also resets counts seen by every other group or clone sharing this order.
        mCurOrder.ClearScanQty()
    End Sub

    Public Function Clone() As PalletGroup
        Dim NewOne As PalletGroup

        ' The clone gets new lists holding the same TagObservation objects and the same order.
        ' Adding tags to the clone still raises the original's QtyScanned.
        NewOne = New PalletGroup(Me.mCurOrder)
        NewOne.StartTime = Me.StartTime

        ' Copy all of the bad tag list
        NewOne.mBadTagList = New SortedList(Of String, TagObservation)
        For Each CurTagObsKV In Me.mBadTagList
            NewOne.mBadTagList.Add(CurTagObsKV.Key, CurTagObsKV.Value)
        Next

        ' Copy all of the Tag list
        NewOne.mPalletLineItems = New SortedList(Of String, TagObservation)
        For Each CurTagObsKV In Me.mPalletLineItems
            NewOne.mPalletLineItems.Add(CurTagObsKV.Key, CurTagObsKV.Value)
        Next

        Return NewOne
    End Function
End Class
