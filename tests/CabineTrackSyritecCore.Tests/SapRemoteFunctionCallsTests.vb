''' <summary>
''' Each test first points the settings at this machine, then builds a new SAP_RemoteFunctionCalls
''' and requires it to report a connection. Each call returns True even when the lookup fails, so
''' the outcome, message or return code carries the result: sequence 1001 gives material CAB-W3012
''' and outcome OK, while 999 gives ERROR. A tag list of 1002 and 998 returns an item only for 1002
''' but one message for each submitted tag, in order. Logging label 500002 on truck T100 returns its
''' cubes and a list of what is left on the truck without that label, and the unknown label 999999
''' gives SUBRC 4 and an empty list.
''' </summary>
Public Class SapRemoteFunctionCallsTests

    Private Function Connect() As SAP_RemoteFunctionCalls
        TestSettings.UseThisMachine()
        Dim rfcs As New SAP_RemoteFunctionCalls()
        Assert.True(rfcs.SAPConnected)
        Return rfcs
    End Function

    <Fact>
    Public Sub OneTagGivesItsOrder()
        Dim reply As New SAP_RemoteFunctionCalls.Outbound_Parms
        Assert.True(Connect().SubmitRFCTag("SCANNER1", 1001, "A1", reply))
        Assert.Equal("OK", reply.EP_Outcome)
        Assert.Equal("CAB-W3012", reply.EP_Item_Info.MATNR)
        Assert.Equal(#12/1/2026#, reply.EP_Item_Info.BDTER)
    End Sub

    <Fact>
    Public Sub UnknownTagGivesAnErrorOutcome()
        Dim reply As New SAP_RemoteFunctionCalls.Outbound_Parms
        Assert.True(Connect().SubmitRFCTag("SCANNER1", 999, "A1", reply))
        Assert.Equal("ERROR", reply.EP_Outcome)
    End Sub

    <Fact>
    Public Sub TagListGivesItemsOfKnownTagsAndAMessageEach()
        Dim stage = {1002, 998}.Select(Function(seq) New SAP_RemoteFunctionCalls.ZPP_RFID_Stage With {.Location = "PORTAL1", .Printer = "A1", .SEQ_NO = seq}).ToList()
        Dim items As List(Of SAP_RemoteFunctionCalls.ZPP_Buggy_Slot) = Nothing
        Dim messages As List(Of SAP_RemoteFunctionCalls.ZPPS_RFID_MESSAGE) = Nothing
        Assert.True(Connect().SubmitRFCTagList(stage, items, messages))
        Assert.Equal(1002, items.Single().SEQ_NO)
        Assert.Equal("4000002", items.Single().AUFNR)
        Assert.Equal({"OK", "ERROR"}, messages.Select(Function(m) m.OUTCOME))
    End Sub

    <Fact>
    Public Sub ShippingLabelGivesItsItemAndWhatIsLeftOnTheTruck()
        Dim reply As New SAP_RemoteFunctionCalls.Outbound_Parms
        Assert.True(Connect().RFIDTagLoggingP2("SHIP1", "500002", "SHIPPING_STATION", "P"c, " "c, "T100", "", reply))
        Assert.Equal(0, reply.SUBRC)
        Assert.Equal("T100", reply.EP_P2_Item_Info.TRUCK)
        Assert.Equal(0.75, reply.EP_P2_Item_Info.CUBES)
        Assert.DoesNotContain(reply.WA_RESULTS_LIST, Function(left) left.LABEL_NUM = "500002")
        Assert.Contains(reply.WA_RESULTS_LIST, Function(left) left.LABEL_NUM = "500003" AndAlso left.VBELN = "80002" AndAlso left.KUNNZ = "C2002")
    End Sub

    <Fact>
    Public Sub UnknownLabelGivesANonZeroReturnCode()
        Dim reply As New SAP_RemoteFunctionCalls.Outbound_Parms
        Assert.True(Connect().RFIDTagLoggingP2("SHIP1", "999999", "SHIPPING_STATION", " "c, " "c, "T100", "", reply))
        Assert.Equal(4, reply.SUBRC)
        Assert.Empty(reply.WA_RESULTS_LIST)
    End Sub

End Class
