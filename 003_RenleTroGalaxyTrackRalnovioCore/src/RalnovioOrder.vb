' Holds one pick list order: header fields plus a list of items found by UPC with a linear scan.
' Status queries combine each item's ShortCount, IsPickedComplete and IsOver. Scanned quantities
' live on the items themselves, so ClearScanQty and Clone act on item objects that other holders
' share.
Imports System.Runtime.Serialization

<Serializable()>
<DataContract()>
Public Class RalnovioOrder
    <DataMember()> Public OrderNumber As String
    <DataMember()> Public PickListNumber As Integer
    <DataMember()> Public PickDate As Date
    <DataMember()> Public CustomerNumber As Integer
    <DataMember()> Public CustomerName As String
    <DataMember()> Public ItemList As List(Of RalnovioItem) = New List(Of RalnovioItem)

    Public Function ContainsItem(ByVal UPC As ULong) As Boolean
        ' A Nothing list counts as not containing the UPC; with duplicate UPCs the first match
        ' decides.
        If (Me.ItemList Is Nothing) Then Return False

        For Each CurItem In Me.ItemList
            If (CurItem.ItemUPC = UPC) Then Return True
        Next CurItem

        Return False
    End Function

    Public Function GetItem(ByVal UPC As ULong) As RalnovioItem
        ' Returns the first item whose ItemUPC equals UPC, or Nothing when none matches, so
        ' checking ContainsItem first avoids a Nothing result.
        If (Me.ItemList Is Nothing) Then Return Nothing

        For Each CurItem In Me.ItemList
            If (CurItem.ItemUPC = UPC) Then Return CurItem
        Next CurItem

        Return Nothing
    End Function

    ''' <summary>
    ''' Counts the number of items that are still needed
    ''' </summary>
    Public Function ShortCount() As Integer
        ' Sums each item's ShortCount; for example, items short 2 and 3 give 5, and an empty list
        ' gives 0.
        ShortCount = 0
        For Each CurItem In Me.ItemList
            ShortCount = ShortCount + CurItem.ShortCount
        Next CurItem
    End Function

    ''' <summary>
    ''' Returns true if order is complete
    ''' </summary>
    Public Function IsComplete() As Boolean
        ' An empty list counts as complete, since no item fails IsPickedComplete.
        For Each CurItem In Me.ItemList
            If (Not CurItem.IsPickedComplete) Then Return False
        Next CurItem

        Return True
    End Function

    ''' <summary>
    ''' Returns true if order is short
    ''' </summary>
    Public Function IsShort() As Boolean
        ' Short simply means not complete, so an empty order is never short.
        Return (IsComplete() = False)
    End Function

    Public Function HasOverShip() As Boolean
        ' True as soon as any item reports IsOver; an empty list gives False.
        For Each CurItem In Me.ItemList
            If (CurItem.IsOver) Then Return True
        Next CurItem

        Return False
    End Function

    ''' <summary>
    ''' Shallow copy. The new list holds the same RalnovioItem objects, so QtyScanned changes
    ''' show in both orders. A Nothing ItemList yields an empty list.
    ''' </summary>
    Public Function Clone() As RalnovioOrder
        Dim NewOne As New RalnovioOrder

        NewOne.OrderNumber = Me.OrderNumber
        NewOne.PickListNumber = Me.PickListNumber
        NewOne.PickDate = Me.PickDate
        NewOne.CustomerNumber = Me.CustomerNumber
        NewOne.CustomerName = Me.CustomerName
        If (Me.ItemList IsNot Nothing) Then
            NewOne.ItemList.AddRange(Me.ItemList)
        End If

        Return NewOne
    End Function

    ''' <summary>
    ''' Sets all items QtyScanned to 0
    ''' </summary>
    Public Sub ClearScanQty()
        ' Counts are reset on the shared item objects, so clones and any PalletGroup holding this
        ' order also see zero.
        For Each CurItem In Me.ItemList
            CurItem.QtyScanned = 0
        Next CurItem
    End Sub

    Public Overrides Function ToString() As String
        Dim RetVal As String

        RetVal = String.Format("Order {0}, plist={1}, PickDate={2}, CustomerNumber={3}, CustomerName={4}", _
                               Me.OrderNumber, Me.PickListNumber, Me.PickDate, Me.CustomerNumber, Me.CustomerName)

        ' Only the item count is reported, not the items themselves.
        If (Me.ItemList IsNot Nothing) Then
            RetVal = RetVal + String.Format(" list={0}", Me.ItemList.Count)
        Else
            RetVal = RetVal & " list=nothing"
        End If

        Return RetVal
    End Function

End Class
