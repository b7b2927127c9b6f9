''' <summary>
''' Core reply texts (through 003's resource strings) and the bad-tag line.
''' </summary>
Public Class CoreMessageTests

    <Fact>
    Public Sub ReplyTexts_UseTheResourceStrings()
        ' A reply built from a token alone is a successful login and prints that token.
        Assert.Equal("Core login, token T-1", New CoreAuthResponse("T-1").ToString())
        Assert.Equal("Core NOT_SUBSCRIBED: unpaid", New CoreAuthResponse(ErrorCode.NOT_SUBSCRIBED, "unpaid").ToString())
        Assert.Equal("Core reply OK: kept", New CoreResponse(ErrorCode.OK, "kept").ToString())

        Dim order = CorePalletTests.NewOrder()
        ' ErrMsg is empty here, so "OK:" is followed by its own space and then the " | "
        ' separator, which leaves two spaces before "|".
        Assert.Equal("Core OK:  | Order " & order.ToString(), New CoreOrderResponse(order).ToString())
        Assert.Equal("Core ORDER_VERIFY_FAILURE: none", New CoreOrderResponse(ErrorCode.ORDER_VERIFY_FAILURE, "none").ToString())

        Dim tags As New TagInfoResponse(ErrorCode.OK, "") With {.TagList = New List(Of TagInfo) From {New TagInfo, New TagInfo}}
        Dim tag = New TagInfo().ToString()
        ' Each entry in TagList adds " | Tag " and that tag's text after the header, in list
        ' order.
        Assert.Equal("Core OK:  | Tag " & tag & " | Tag " & tag, tags.ToString())
        Assert.Equal("Core ERROR_SENTINEL: unknown", New TagInfoResponse(ErrorCode.ERROR_SENTINEL, "unknown").ToString())
    End Sub

    <Theory>
    <InlineData(ErrorCode.OK, False, False)>
    <InlineData(ErrorCode.TX_ERROR, True, True)>
    <InlineData(ErrorCode.NOT_SUBSCRIBED, True, False)>
    Public Sub ErrorFlags_FollowTheCode(Code As ErrorCode, IsError As Boolean, IsTxError As Boolean)
        ' IsError is True for any code other than OK, and Success is always its opposite. Of these
        ' three codes, only TX_ERROR sets IsTxError.
        Dim reply As New CoreResponse(Code, "")
        Assert.Equal(IsError, reply.IsError)
        Assert.Equal(Not IsError, reply.Success)
        Assert.Equal(IsTxError, reply.IsTxError)
    End Sub

    <Theory>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.812345.6789", "3074257BF7194E4000001A85")>
    <InlineData("E25AA27E591B811CF8079B2F", "E25AA27E591B811CF8079B2F")>
    <InlineData("no tag", "no tag")>
    Public Sub BadTagLineItem_ShowsHexOfAnEpcElseTheId(TagId As String, Shown As String)
        ' An EPC given as a tag URI is shown as its hex. A TID or plain text is shown unchanged.
        Dim line As New BadTagLineItem(TagId, "GTIN not on order")
        Assert.Equal(Shown, line.TagId)
        Assert.Equal("GTIN not on order", line.ErrorMessage)
    End Sub

End Class
