Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Tag observations, and the EPC Tag Data Standard and GS1 rules they rest on.
''' </summary>
Public Class CoreTagTests

    <Fact>
    Public Sub EpcData_SgtinGivesTagUriAndGtin()
        ' Setting EPCData to a valid hex EPC decodes it into an SGTIN96. The tag URI and the GTIN
        ' come from that decoded value, and EPCData keeps the hex. Clone keeps the decoded GTIN.
        Dim obs As New TagObservation With {.EPCData = CorePalletTests.EpcItemA}
        Assert.IsType(Of SGTIN96)(obs.TagId)
        Assert.Equal("urn:epc:tag:sgtin-96:3.0614141.812345.6789", obs.TagAsString)
        Assert.Equal(80614141123458UL, obs.GTINVal)
        Assert.Equal(CorePalletTests.EpcItemA, obs.EPCData)
        Assert.Equal(80614141123458UL, obs.Clone().GTINVal)
    End Sub

    ''' <summary>Text, a short hex and a TID (header E2) stay as given.</summary>
    <Theory>
    <InlineData("not an EPC")>
    <InlineData("3074257BF7194E4000001A8")>
    <InlineData("E2801105200074A10000A001")>
    Public Sub EpcData_NoEpcStaysAsGiven(Text As String)
        ' When decoding fails, TagId is Nothing, the text stays in both EPCData and TagAsString,
        ' and GTINVal is 0.
        Dim obs As New TagObservation With {.EPCData = Text}
        Assert.Null(obs.TagId)
        Assert.Equal(Text, obs.EPCData)
        Assert.Equal(Text, obs.TagAsString)
        Assert.Equal(0UL, obs.GTINVal)
    End Sub

    <Theory>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.812345.6789", "30F02912AEB8B6FC1F459882")>
    <InlineData("3074257bf7194e4000001a85", "30F02912AEB8B6FC1F459882")>
    <InlineData("urn:epc:id:sgtin:0614141.812345.6789", "3014257BF7194E4000001A85")>
    Public Sub EpcData_UriAndHexFormsGiveTheHex(Text As String, Hex As String)
        ' A tag URI and lowercase hex both end up as uppercase hex. An identity URI has no filter
        ' value, so it encodes filter 0. Its hex differs from the tag URI form only in the second
        ' byte, 14 rather than 74, which are the three filter bits.
        Assert.Equal(Hex, New TagObservation With {.EPCData = Text}.EPCData)
    End Sub

    <Fact>
    Public Sub GalaxyOrder_SurvivesDataContractRoundTrip()
        Dim order As New GalaxyOrder With {.CustOrderNumber = 5001, .PickListNumber = 77}
        order.ItemList.Add(CorePalletTests.Obs(CorePalletTests.EpcItemB, "E2801105200074A10000A002"))
        order.ItemList.Add(CorePalletTests.Obs("not an EPC", "T2"))
        ' The first item must decode again from its EPC after the round trip. GTIN 00614141123469
        ' comes back as the number 614141123469. The text that is not an EPC comes back unchanged.
        Dim dcs As New DataContractSerializer(GetType(GalaxyOrder))
        Dim back As GalaxyOrder
        Using ms As New MemoryStream
            dcs.WriteObject(ms, order)
            ms.Position = 0
            back = CType(dcs.ReadObject(ms), GalaxyOrder)
        End Using
        Assert.Equal(77, back.PickListNumber)
        Assert.Equal(2, back.ItemList.Count)
        Assert.Equal("urn:epc:tag:sgtin-96:3.0614141.012346.1001", back.ItemList(0).TagAsString)
        Assert.Equal(614141123469UL, back.ItemList(0).GTINVal)
        Assert.Equal("E2801105200074A10000A002", back.ItemList(0).TagTID)
        Assert.Equal("not an EPC", back.ItemList(1).EPCData)
    End Sub

    <Fact>
    Public Sub TagObservation_SurvivesXmlRoundTrip()
        Dim obs = CorePalletTests.Obs(CorePalletTests.EpcItemA, "E2801105200074A10000A001")
        obs.ItemNumber = "A-100"
        Dim xs As New XmlSerializer(GetType(TagObservation))
        Dim sw As New StringWriter
        xs.Serialize(sw, obs)
        ' The Timestamp must come back equal after the trip through XML text.
        Dim back = CType(xs.Deserialize(New StringReader(sw.ToString())), TagObservation)
        Assert.Equal(obs.TagAsString, back.TagAsString)
        Assert.Equal(obs.GTINVal, back.GTINVal)
        Assert.Equal(obs.Timestamp, back.Timestamp)
        Assert.Equal("A-100", back.ItemNumber)
        Assert.Equal(TagObservation.ObservationType.Visibility, back.ObsType)
    End Sub

    <Theory>
    <InlineData(TagObservation.ObservationType.Unknown, "Unknow")>
    <InlineData(TagObservation.ObservationType.Initialize, "Initialize")>
    <InlineData(TagObservation.ObservationType.FailedTag, "FailedTag")>
    <InlineData(TagObservation.ObservationType.Visibility, "Visibility")>
    <InlineData(TagObservation.ObservationType.Kill, "Kill")>
    Public Sub ObservationTypeNames_BothWays(Type As TagObservation.ObservationType, Name As String)
        ' Each name must map to its value and back, spelled exactly as given.
        Assert.Equal(Name, TagObservation.ObservationTypeToString(Type))
        Dim obs As New TagObservation With {.ObsType = TagObservation.ObservationType.Kill}
        ' The observation starts with a type different from the one under test, so SetObsType has
        ' to actually change the value for the assert to prove anything.
        If Type = TagObservation.ObservationType.Kill Then obs.ObsType = TagObservation.ObservationType.Initialize
        obs.SetObsType(Name)
        Assert.Equal(Type, obs.ObsType)
        Assert.Equal(Name, obs.ObsTypeAsString)
    End Sub

    ''' <summary>Each partition splits the 44 bits between company prefix and item reference its own way.</summary>
    <Theory>
    <InlineData("urn:epc:tag:sgtin-96:1.123456789012.0.1", "302072FA6468500000000001")>
    <InlineData("urn:epc:tag:sgtin-96:0.123456.1234567.274877906943", "3018789004B5A1FFFFFFFFFF")>
    Public Sub Sgtin96_EncodesAndDecodesEachPartition(Uri As String, Hex As String)
        ' The first URI field is the filter. The partition follows from the length of the company
        ' prefix. A 12-digit prefix gives partition 0, with 40 bits of prefix and 4 of item
        ' reference. A 6-digit prefix gives partition 6, with 20 and 24 bits. The serial
        ' 274877906943 is 2^38 − 1, the largest 38-bit value.
        Dim tag As EPCEncoding = Nothing
        Assert.True(SerializationHelper.CreateTag(Uri, tag))
        Assert.Equal(Hex, SerializationHelper.WriteTag(tag))
        Dim back As EPCEncoding = Nothing
        Assert.True(SerializationHelper.CreateTag(Hex, back))
        Assert.Equal(Uri, back.ToEpcTagString())
    End Sub

    ''' <summary>Filter past 7, prefix and reference not 13 digits, serial past 38 bits or missing or with a leading zero,
    ''' partition 7, and a prefix wider than its digits.</summary>
    <Theory>
    <InlineData("urn:epc:tag:sgtin-96:8.0614141.812345.6789")>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.81234.6789")>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.812345.274877906944")>
    <InlineData("urn:epc:id:sgtin:0614141.812345")>
    <InlineData("urn:epc:tag:sgtin-96:3.0614141.812345.06789")>
    <InlineData("301C00000000000000000000")>
    <InlineData("3003FFFFFFFFFC0000000000")>
    Public Sub Sgtin96_RejectsWhatTheStandardForbids(Text As String)
        Dim tag As EPCEncoding = Nothing
        ' A rejected text must return False and leave tag as Nothing. In the rows above,
        ' 274877906944 is 2^38, and prefix 0614141 with item reference 81234 gives only 12 digits.
        Assert.False(SerializationHelper.CreateTag(Text, tag))
        Assert.Null(tag)
    End Sub

    <Theory>
    <InlineData("0614141", "812345", True, "80614141123458")>
    <InlineData("0614141", "100004", True, "10614141000040")>
    <InlineData("0614141", "812345", False, "8061414112345")>
    Public Sub Gtin_IndicatorFirstAndMod10CheckDigit(Prefix As String, ItemRef As String, Check As Boolean, Gtin As String)
        ' The first digit of the item reference goes in front, then the prefix, then the rest of
        ' the reference: 8061414112345. Its mod-10 check weights digits 3, 1, 3, … from the right
        ' and sums to 102, so the check digit is 8. The second row sums to 60, which gives check
        ' digit 0.
        Assert.Equal(Gtin, RenleTro.GS1.Conversion.ToFullGTIN(Prefix, ItemRef, Check))
    End Sub

    <Fact>
    Public Sub Gtin_RejectsOtherThan13Digits()
        ' 0614141 and 81234 make only 12 digits, and that throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() RenleTro.GS1.Conversion.ToFullGTIN("0614141", "81234", True))
    End Sub

End Class
