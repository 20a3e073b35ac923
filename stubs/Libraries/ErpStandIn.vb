' Plain in-process stand-in for the ERP system behind the SAP connector. It answers the tag-logging function and
' ZPP_GET_PACK_LIST_P2 (a shipping label, or a pack list by its number: the delivery) from erp-data.csv beside
' the program, and remembers which shipping labels were scanned.
Imports System.Globalization
Imports SAP.Middleware.Connector

Friend Module ErpStandIn

    Private Const TagLogging As String = "Z_RFID_TAG_LOGGING"
    Private Const PackList As String = "ZPP_GET_PACK_LIST_P2"

    Private ReadOnly Records As String()() =
        IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "erp-data.csv")).
            Where(Function(line) line <> "" AndAlso Not line.StartsWith("#")).Select(Function(line) line.Split(";"c)).ToArray()
    Private ReadOnly Scanned As New HashSet(Of String)

    Friend Function Knows(name As String) As Boolean
        Return name = TagLogging OrElse name = PackList
    End Function

    Friend Sub Answer(rfc As RfcFunction)
        SyncLock Scanned
            If rfc.Name = PackList Then AnswerPackList(rfc) Else AnswerTagLogging(rfc)
        End SyncLock
    End Sub

    Private Function Find(kind As String, key As String) As String()
        Return Records.FirstOrDefault(Function(record) record(0) = kind AndAlso record(1) = key)
    End Function

    ''' <summary>
    ''' One order by IP_SEQ_ID into EP_ITEM_INFO, EP_OUTCOME and EP_MESSAGE, and each row of IT_STAGE into
    ''' ET_ITEM_INFO (known orders only) and ET_MESSAGES.
    ''' </summary>
    Private Sub AnswerTagLogging(rfc As RfcFunction)
        Dim seqNo = rfc.GetString("IP_SEQ_ID")
        Dim order = Find("ORDER", seqNo)
        If order IsNot Nothing Then FillItem(rfc.GetStructure("EP_ITEM_INFO"), order)
        rfc.SetValue("EP_OUTCOME", If(order Is Nothing, "ERROR", "OK"))
        rfc.SetValue("EP_MESSAGE", "Sequence " & seqNo & If(order Is Nothing, " not found", " found"))

        Dim stage = rfc.GetTable("IT_STAGE")
        For row = 0 To stage.Count - 1
            seqNo = stage(row).GetString("SEQ_NO")
            order = Find("ORDER", seqNo)
            If order IsNot Nothing Then
                Dim item As New RfcStructure()
                FillItem(item, order)
                rfc.GetTable("ET_ITEM_INFO").Append(item)
            End If
            Dim message As New RfcStructure()
            message.SetValue("SEQ_NO", seqNo)
            message.SetValue("OUTCOME", If(order Is Nothing, "ERROR", "OK"))
            message.SetValue("MESSAGE", "Sequence " & seqNo & If(order Is Nothing, " not found", " found"))
            rfc.GetTable("ET_MESSAGES").Append(message)
        Next
    End Sub

    Private Sub FillItem(item As IRfcStructure, order As String())
        item.SetValue("SEQ_NO", order(1))
        item.SetValue("BDTER", Date.Parse(order(2), CultureInfo.InvariantCulture))
        item.SetValue("FINISHN", order(3))
        item.SetValue("MATNR", order(4))
        item.SetValue("AUFNR", order(5))
    End Sub

    ''' <summary>
    ''' The shipping label IP_TAG: its item data and SUBRC 0, and in WA_RESULTS_LIST the labels of its truck not
    ''' scanned yet; an unknown label gives SUBRC 4 and no data.
    ''' </summary>
    Private Sub AnswerPackList(rfc As RfcFunction)
        If rfc.GetValue("IP_LIST_NUM") IsNot Nothing Then
            AnswerListNumber(rfc)
            Return
        End If
        Dim labelNum = rfc.GetString("IP_TAG")
        Dim label = Find("LABEL", labelNum)
        If label Is Nothing Then
            rfc.SetValue("SUBRC", "4")
            rfc.SetValue("EP_P2_MESSAGE", "Label " & labelNum & " not found")
            Return
        End If
        Scanned.Add(labelNum)
        rfc.SetValue("SUBRC", "0")
        rfc.SetValue("EP_P2_MESSAGE", "Label " & labelNum & " on truck " & label(2))
        rfc.SetValue("EP_P2_ITEM_TRUCK", label(2))
        rfc.SetValue("EP_P2_ITEM_BELAD", label(3))
        rfc.SetValue("EP_P2_ITEM_WELLMADE", label(7))
        rfc.SetValue("EP_P2_ITEM_KARMAN", label(8))
        rfc.SetValue("EP_P2_ITEM_CONSUMPTION", label(9))
        rfc.SetValue("EP_P2_ITEM_SPCL_SHP", label(10))
        rfc.SetValue("EP_P2_ITEM_SKU", label(11))
        rfc.SetValue("EP_P2_ITEM_BAY", label(12))
        rfc.SetValue("EP_P2_ITEM_BOXES", Integer.Parse(label(13), CultureInfo.InvariantCulture))
        rfc.SetValue("EP_P2_ITEM_CUBES", Double.Parse(label(14), CultureInfo.InvariantCulture))

        For Each other In Records.Where(Function(record) record(0) = "LABEL" AndAlso record(2) = label(2) AndAlso Not Scanned.Contains(record(1)))
            Dim row As New RfcStructure()
            row.SetValue("TSNUM", other(2))
            row.SetValue("BELAD", other(3))
            row.SetValue("VBELN", other(4))
            row.SetValue("KUNNZ", other(5))
            row.SetValue("LABEL_NUM", other(1))
            row.SetValue("MATNR", other(6))
            row.SetValue("PARENT", other(15))
            row.SetValue("CABINET", other(16))
            row.SetValue("ACCESSORY", other(17))
            row.SetValue("MOULDING", other(18))
            rfc.GetTable("WA_RESULTS_LIST").Append(row)
        Next
    End Sub

    ''' <summary>
    ''' The pack list IP_LIST_NUM (a delivery): its labels in WA_RESULTS_LIST, or SUBRC 4 when it has none.
    ''' </summary>
    Private Sub AnswerListNumber(rfc As RfcFunction)
        Dim listNum = rfc.GetString("IP_LIST_NUM")
        Dim labels = Records.Where(Function(record) record(0) = "LABEL" AndAlso record(4) = listNum).ToList()
        For Each label In labels
            Dim row As New RfcStructure()
            row.SetValue("LABEL_NUM", label(1))
            rfc.GetTable("WA_RESULTS_LIST").Append(row)
        Next
        rfc.SetValue("SUBRC", If(labels.Count = 0, "4", "0"))
        rfc.SetValue("EP_P2_MESSAGE", "List " & listNum & If(labels.Count = 0, " not found", " has " & labels.Count & " labels"))
    End Sub

End Module
