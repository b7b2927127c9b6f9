''' <summary>
''' Pallet tracking: PalletGroup over a RalnovioOrder of RalnovioItems (tag data of TAGS.md).
''' </summary>
Public Class CorePalletTests

    ''' <summary>
    ''' These GTINs are the values the order below and the assertions use. EpcUnknown's GTIN is on
    ''' no item of order 5001, so AddTag treats it as a bad tag.
    ''' </summary>
    Friend Const EpcItemA = "3074257BF7194E4000001A85"   ' GTIN 80614141123458
    Friend Const EpcItemB = "3074257BF40C0E80000003E9"   ' GTIN 00614141123469
    Friend Const EpcUnknown = "3074257BF40C0F0000000BB9" ' GTIN 00614141123483, on no order

    ''' <summary>Order 5001: item A (pick 2) and item B (pick 1).</summary>
    Friend Shared Function NewOrder() As RalnovioOrder
        ' PickListNumber 77 is what AddTag copies onto each accepted observation.
        Dim order As New RalnovioOrder With {.OrderNumber = "5001", .PickListNumber = 77}
        order.ItemList.Add(New RalnovioItem With {.ItemNumber = "A-100", .ItemUPC = 80614141123458UL, .PickQty = 2})
        order.ItemList.Add(New RalnovioItem With {.ItemNumber = "B-200", .ItemUPC = 614141123469UL, .PickQty = 1})
        Return order
    End Function

    Friend Shared Function Obs(Epc As String, Tid As String) As TagObservation
        ' The pick list number 0 and the Nothing item number let the tests see AddTag fill both
        ' in.
        Return New TagObservation(Date.Now, Epc, Tid, "STN1", 1, 1, 0, Nothing, TagObservation.ObservationType.Visibility)
    End Function

    Private Shared Function Add(Group As PalletGroup, Epc As String, Tid As String) As Integer
        Dim itemNumber As String = Nothing
        ' The item number AddTag returns is discarded, so tests that only need the return code can
        ' use this helper.
        Return Group.AddTag(Obs(Epc, Tid), itemNumber)
    End Function

    <Fact>
    Public Sub AddTag_GoodDuplicateAndForeignTags()
        Dim order = NewOrder()
        Dim group As New PalletGroup(order)
        Dim good = Obs(EpcItemA, "E2801105200074A10000A001")
        Dim itemNumber As String = Nothing

        ' The return codes seen in these tests are: 0 for a good new tag, 1 for a TID already
        ' held, 2 for a bad tag, and 3 for a tag beyond the pick quantity.
        Assert.Equal(0, group.AddTag(good, itemNumber))
        Assert.Equal("A-100", itemNumber)
        Assert.Equal("A-100", good.ItemNumber)
        Assert.Equal(77, good.PickListNumber)
        Assert.True(group.IsGoodTag(good.TagTID))
        Assert.False(group.IsBadTag(good.TagTID))
        Assert.Equal(1, order.ItemList(0).QtyScanned)

        ' Duplicates are detected by TID. The repeat returns 1 and neither the good count nor
        ' QtyScanned goes up.
        Assert.Equal(1, group.AddTag(Obs(EpcItemA, good.TagTID), itemNumber))
        Assert.Equal(1, group.GoodTagCount)
        Assert.Equal(0, group.BadTagCount)
        Assert.Equal(1, order.ItemList(0).QtyScanned)

        ' In this case, one bad tag is enough to make the group invalid, even though a good tag is
        ' held.
        Assert.Equal(2, Add(group, EpcUnknown, "E2801105200074A10000A0FF"))
        Assert.True(group.IsBadTag("E2801105200074A10000A0FF"))
        Assert.Equal(1, group.GoodTagCount)
        Assert.False(group.IsValid)
    End Sub

    <Theory>
    <InlineData("not an EPC")>
    <InlineData("E2801105200074A10000A001")>
    Public Sub AddTag_TagWithoutSgtinIsBad(Epc As String)
        Dim order = NewOrder()
        Dim group As New PalletGroup(order)
        ' An EPC that does not decode to an SGTIN has no GTIN to match, so nothing is counted
        ' against any item.
        Assert.Equal(2, Add(group, Epc, "T1"))
        Assert.Equal(1, group.BadTagCount)
        Assert.Equal(0, group.GoodTagCount)
        Assert.All(order.ItemList, Sub(i) Assert.Equal(0, i.QtyScanned))
    End Sub

    ''' <summary>Item A is picked 2, item B 1: the states follow the scans against PickQty; a tag past it is an overage (3).</summary>
    <Theory>
    <InlineData(0, 0, False, False, 3)>
    <InlineData(1, 1, False, False, 1)>
    <InlineData(2, 1, True, False, 0)>
    <InlineData(3, 1, False, True, 0)>
    <InlineData(3, 0, False, True, 1)>
    Public Sub States_FollowScansAgainstPickQty(ScansA As Integer, ScansB As Integer, Complete As Boolean, Overage As Boolean, ShortCount As Integer)
        Dim order = NewOrder()
        Dim group As New PalletGroup(order)
        For i = 1 To ScansA
            ' Each scan uses its own TID, so none counts as a duplicate. With PickQty 2, scans 1
            ' and 2 of item A return 0 and scan 3 returns 3.
            Assert.Equal(If(i > 2, 3, 0), Add(group, EpcItemA, "A" & i))
        Next
        For i = 1 To ScansB
            Assert.Equal(0, Add(group, EpcItemB, "B" & i))
        Next
        Assert.Equal(Complete, group.IsComplete)
        Assert.Equal(Not Complete, group.IsShort)
        Assert.Equal(Overage, group.HasOverage)
        ' ShortCount counts missing units, not items. In the row with no scans, 2 + 1 gives 3. In
        ' the row (3, 0), only B's one unit is missing. An overage makes IsComplete False even
        ' when every item has reached its pick quantity.
        Assert.Equal(ShortCount, order.ShortCount())
    End Sub

    <Fact>
    Public Sub CloneKeepsOwnListsOverSameOrder_ClearResets()
        Dim order = NewOrder()
        Dim group As New PalletGroup(order)
        Add(group, EpcItemA, "A1")
        Add(group, EpcUnknown, "X1")

        ' The clone has its own good and bad tag lists but shares the order's items. After A2 is
        ' added to the copy, only the copy's count is 2, while the shared item A shows QtyScanned
        ' 2.
        Dim copy = group.Clone()
        Assert.Equal(0, Add(copy, EpcItemA, "A2"))
        Assert.Equal(2, copy.GoodTagCount)
        Assert.Equal(1, group.GoodTagCount)
        Assert.True(copy.IsBadTag("X1"))
        Assert.Equal(2, order.ItemList(0).QtyScanned)

        ' Clear empties the group and sets QtyScanned on the order's items back to zero. A1 is
        ' then accepted as new again, returning 0 rather than 1.
        group.Clear()
        Assert.Equal(0, group.TotalQty)
        Assert.All(order.ItemList, Sub(i) Assert.Equal(0, i.QtyScanned))
        Assert.Equal(0, Add(group, EpcItemA, "A1"))
    End Sub

End Class
