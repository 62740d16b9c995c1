Imports System.Configuration
Imports SAP.Middleware.Connector
Imports VelriNor
Imports Xunit

''' <summary>
''' Calls the web methods on Service1 against the stand-in SAP system's data. Each test that posts
''' uses rows no other test reads, or compares before with after, so the order does not matter.
''' </summary>
Public Class ServiceTests
    Private ReadOnly service As New Service1()

    <Fact>
    Public Sub GetOrderListsOutboundItemsStillToPick()
        Dim rows = service.GetOrder().Rows.Cast(Of DataRow)().ToList()

        ' 0080000003 has goods movement status B and 0080000004 sales org 5000, both inside the selection.
        Assert.Equal({"0080000001|000010", "0080000002|000010", "0080000003|000010", "0080000004|000010"}, rows.Select(Function(r) r("Delivery_No") & "|" & r("Batch")).OrderBy(Function(k) k))
        ' Pick_Qty 0 and Pending_Qty 4 agree with SyncOrderItemRejectsShortStockAndUnknownItems,
        ' whose failed sync leaves this delivery as it is.
        Dim visco = rows.Single(Function(r) r("Delivery_No") = "0080000002")
        Assert.Equal({"VIS-050", "VISCO", "VIS-050", "4", "0", "4"},
                     {visco("Product_Code"), visco("Product_Description"), visco("Diopter"), visco("Total_Qty"), visco("Pick_Qty"), visco("Pending_Qty")})
    End Sub

    <Fact>
    Public Sub SyncOrderItemPostsScansAndLowersPendingQuantity()
        ' Read before the call, so the check holds whatever earlier tests in the process have
        ' already posted to this delivery.
        Dim before = PendingQuantity("0080000001")
        Dim rdt = NewTable("Rdt")

        Dim result = service.SyncOrderItem(Scans({"0080000001", "000010", "IOL-215", "B2601", "1", "SN-A"},
                                                 {"0080000001", "000010", "IOL-215", "B2601", "1", "SN-B"}), rdt)

        ' Success is "S~" with no message and no row in rdt.
        Assert.Equal("S~", result)
        Assert.Equal(0, rdt.Rows.Count)
        ' Two scan rows of Qty 1 each lower Pending_Qty by 2.
        Assert.Equal(before - 2, PendingQuantity("0080000001"))
    End Sub

    <Fact>
    Public Sub SyncOrderItemRejectsShortStockAndUnknownItems()
        Dim rdt = NewTable("Rdt")
        Dim result = service.SyncOrderItem(Scans({"0080000002", "000010", "VIS-050", "B2602", "1", ""},
                                                 {"0080000002", "000010", "VIS-050", "B2602", "1", ""},
                                                 {"0080000002", "000010", "VIS-050", "NO-BATCH", "1", ""}), rdt)

        ' rdt gets one row per material and batch, not one per scan: the two B2602 scans give a
        ' single row, and the batch shows in its SerialNo column.
        Assert.Equal("E~Validation Error.", result)
        Assert.Equal({"VIS-050|B2602|Stock not Available", "VIS-050|NO-BATCH|Stock not Available"},
                     rdt.Rows.Cast(Of DataRow)().Select(Function(r) r("Mcode") & "|" & r("SerialNo") & "|" & r("Error")))
        ' A failed validation posts nothing, so the pending quantity stays at 4.
        Assert.Equal(4D, PendingQuantity("0080000002"))

        ' Stock is there, but the delivery has no such item: the delivery change answers in RETURN.
        Assert.Equal("E~Entry not Update in SAP.", service.SyncOrderItem(Scans({"0080000001", "000090", "IOL-215", "B2601", "1", ""}), NewTable("Rdt")))
    End Sub

    <Fact>
    Public Sub SyncOrderItemsalesreturnPostsTheReturnDelivery()
        Dim before = PickQuantity("0084000001", "000010")

        Dim result = service.SyncOrderItemsalesreturn(Scans({"0084000001", "000010", "IOL-215", "B2601", "1", "SN-R"}), NewTable("Rdt"))

        Assert.Equal("S~", result)
        Assert.Equal(before - 1, PickQuantity("0084000001", "000010"))

        ' The delivery has no item 000090: the delivery change answers in RETURN and changes nothing.
        Assert.Equal("E~Entry not Update in SAP.", service.SyncOrderItemsalesreturn(Scans({"0084000001", "000090", "IOL-215", "B2601", "1", ""}), NewTable("Rdt")))
        ' ChangeDelivery checks every line before it changes any, so the rejected item leaves
        ' KOMNG as the first call left it.
        Assert.Equal(before - 1, PickQuantity("0084000001", "000010"))
    End Sub

    <Fact>
    Public Sub GetSalesReturnListsReturnDeliveryItems()
        Dim rows = service.GetSalesReturn().Rows.Cast(Of DataRow)().ToList()

        ' 0084000002 has goods movement status B and 0084000003 sales org 6000, both inside the selection.
        Assert.Equal({"0084000001", "0084000002", "0084000003"}, rows.Select(Function(r) CStr(r("Delivery_No"))).OrderBy(Function(k) k))
        Dim item = rows.Single(Function(r) r("Delivery_No") = "0084000001")
        Assert.Equal({"0084000001", "IOL-215", "2", "1"}, {item("Delivery_No"), item("Product_Code"), item("Total_Qty"), item("Pending_Qty")})
    End Sub

    <Fact>
    Public Sub GetIPODetailsFindsLinesOpenForReceiptOfEachDocumentType()
        ' A call answers "S~" when it finds lines for the document type, and "E~Data Not Found."
        ' when it finds none.
        Assert.Equal("S~", service.GetIPODetails("4000", "4100", "X", "ZPIT"))
        Assert.Equal("S~", service.GetIPODetails("4000", "4100", "X", "ZTLR"))
        Assert.Equal("S~", service.GetIPODetails("4000", "4100", "X", "NB"))
        ' 4500000004's only inbound delivery item is received in full.
        Assert.Equal("E~Data Not Found.", service.GetIPODetails("4000", "4200", "", "ZPIT"))
    End Sub

    <Fact>
    Public Sub SyncPOPostsReceiptSeenByLaterGetIPODetails()
        Assert.Equal("S~", service.GetIPODetails("4000", "4300", "", "ZPIT"))
        Dim rdt = NewTable("Rdt")
        ' A culture with another calendar (Umm al-Qura here) must not change how EXPIRY is read.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ar-SA")

        ' Receipt adds material IOL-220, batch B2701, plant 4300 and SCANQTY 1, so these two rows
        ' receive 2 units against PO 4500000005 item 00010, with EXPIRY given as year-month.
        Dim result = service.SyncPO("ZPIT", Receipt({"4500000005", "00010", "0180000005", "000010", "2027-02", "Y", "SN50001"},
                                                    {"4500000005", "00010", "0180000005", "000010", "2027-02", "Y", "SN50002"}), rdt)
        Threading.Thread.CurrentThread.CurrentCulture = culture

        Assert.Equal("S~", result)
        Assert.Equal("E~Data Not Found.", service.GetIPODetails("4000", "4300", "X", "ZPIT"))
        Assert.Equal("E~Data Not Found.", service.GetIPODetails("4000", "4300", "", "ZPIT"))
    End Sub

    <Fact>
    Public Sub SyncPOReturnsSapMessagesForUnknownPOItems()
        Dim rdt = NewTable("Rdt")

        Dim result = service.SyncPO("NB", Receipt({"4500000003", "00030", "4500000003", "00030", "31/12/2027", "N", ""}), rdt)

        Assert.Equal("E~Entry not Update in SAP.", result)
        ' The Error column of the single rdt row carries the text of the RETURN message.
        Assert.Contains("4500000003 has no item 00030", Assert.Single(rdt.Rows.Cast(Of DataRow)())("Error"))
    End Sub

    <Fact>
    Public Sub PhysicalRecordsCountedQuantity()
        Dim rdt = NewTable("Rdt")

        Dim result = service.Physical(Counts({"IOL-220", "B2603", "7"}), rdt)

        Assert.Equal("S~", result)
        Assert.Equal("7", SapCall("BAPI_MATERIAL_AVAILABILITY", "PLANT", "4100", "STGE_LOC", "TK01", "MATERIAL", "IOL-220", "BATCH", "B2603").GetTable("WMDVEX")(0).GetValue("COM_QTY"))
    End Sub

    <Fact>
    Public Sub PhysicalReportsEachUnknownMaterial()
        Dim rdt = NewTable("Rdt")

        ' ZBAPI_PI takes one material and batch per call, so each count is sent on its own. The
        ' unknown material and the unknown batch each get TYPE E in RETURN and a row in rdt.
        Dim result = service.Physical(Counts({"NO-SUCH", "B2603", "1"}, {"IOL-215", "NO-BATCH", "1"}), rdt)

        Assert.Equal("E~Problem Data Insert in SAP.", result)
        Assert.Equal(2, rdt.Rows.Count)
    End Sub

    ''' <summary>
    ''' Single throws when GetOrder lists the delivery on no row or on more than one.
    ''' </summary>
    Private Function PendingQuantity(delivery As String) As Decimal
        Return CDec(service.GetOrder().Rows.Cast(Of DataRow)().Single(Function(r) r("Delivery_No") = delivery)("Pending_Qty"))
    End Function

    Private Shared Function PickQuantity(delivery As String, item As String) As Decimal
        Return CDec(SapCall("ZRV_DELIVERY_PICK_VIEW", "VBELN", delivery, "IF_POSNR", item, "WERKS", "4100").GetTable("VBLKP_TAB")(0).GetValue("KOMNG"))
    End Function

    ''' <summary>Calls a function module through the destination that QueryBroker.ConnectSAP sets up.</summary>
    Private Shared Function SapCall(name As String, ParamArray importValues As String()) As IRfcFunction
        ' Registers the destination configuration first, since GetDestination throws while the
        ' name from app settings is not configured.
        Call New QueryBroker().ConnectSAP()
        Dim destination = RfcDestinationManager.GetDestination(ConfigurationManager.AppSettings("DestinationName"))
        Dim f = destination.Repository.CreateFunction(name)
        For i = 0 To importValues.Length - 1 Step 2
            f.SetValue(importValues(i), importValues(i + 1))
        Next
        ' Runs outside any session context, which these reads do not need.
        f.Invoke(destination)
        Return f
    End Function

    Private Shared Function Scans(ParamArray rows As String()()) As DataTable
        Return NewTable("Scans", {"Del_Num", "Del_Item", "Material", "Batch", "Qty", "SerailNo"}, rows)
    End Function

    Private Shared Function Receipt(ParamArray rows As String()()) As DataTable
        ' The seven values from each caller row plus these four fixed ones fill the eleven
        ' columns.
        Dim table = NewTable("Receipt", {"PO_NO", "POITEM", "DELIVERYNO", "DELITEMNO", "EXPIRY", "Flag", "SERIALNO", "MCODE", "BATCH", "PLANT", "SCANQTY"})
        For Each row In rows
            table.Rows.Add(row.Concat({"IOL-220", "B2701", "4300", "1"}).ToArray())
        Next
        Return table
    End Function

    Private Shared Function Counts(ParamArray rows As String()()) As DataTable
        ' An empty SerailNo is appended to each three-value count row.
        Return NewTable("Counts", {"MCode", "BatchNo", "Qty", "SerailNo"}, rows.Select(Function(r) r.Concat({""}).ToArray()).ToArray())
    End Function

    ''' <summary>
    ''' Without columns the table serves as rdt, so the service must add the Mcode, SerialNo and
    ''' Error columns that the tests read.
    ''' </summary>
    Private Shared Function NewTable(name As String, Optional columns As String() = Nothing, Optional rows As String()() = Nothing) As DataTable
        Dim table As New DataTable(name)
        For Each column In If(columns, New String() {})
            table.Columns.Add(column)
        Next
        For Each row In If(rows, New String()() {})
            ' Values fill the columns in order; a row with more values than columns makes Rows.Add
            ' throw.
            table.Rows.Add(row)
        Next
        Return table
    End Function
End Class
