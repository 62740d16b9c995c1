' Reads open outbound deliveries, sales returns and purchase orders from an SAP system over RFC,
' and writes picked deliveries, goods receipts and physical counts back to it. Every public method
' first calls ConnectSAP, which fills the shared _ecc destination that all later CreateFunction
' and Invoke calls use. The readers fill DataTables from BAPI result tables. The writers take a
' caller's DataTable, group and sum its rows, load the grouped data into RFC import tables and
' invoke the function. The writers report through a string that starts with "S~" for success or
' "E~" followed by a message, and they add one row per problem to the ByRef Rdt table they are
' given.
Imports System.Security.Cryptography.X509Certificates
Imports System.Configuration
Imports System.Net.Security
Imports System.IO.FileInfo
Imports SAP
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports SAP.Middleware.Connector

''' <summary>
''' Holds the SAP destination and a few fixed defaults shared by every method, so one instance keeps
''' its connection between calls.
''' </summary>
Public Class QueryBroker
    ''' <summary>
    ''' The destination every RFC call in the class runs against; ConnectSAP sets it and it stays
    ''' set for the instance's lifetime.
    ''' </summary>
    Dim _ecc As RfcDestination
    ''' <summary>
    ''' Result of the latest TryGetDestination lookup in ConnectSAP; when it is not Nothing it is
    ''' copied into _ecc.
    ''' </summary>
    Dim prd As RfcDestination
    Private Const Deliminitor As String = "|"
    ''' <summary>
    ''' Reads the "DestinationName" key from the application's appSettings, which names the SAP
    ''' destination.
    ''' </summary>
    Dim ar As New System.Configuration.AppSettingsReader()
    ''' <summary>
    ''' Unit of measure sent as UNIT in the stock check and as SALES_UNIT on every delivery item
    ''' line.
    ''' </summary>
    Dim Unit As String = "NOS"
    ''' <summary>
    ''' The plant that GetOrder and GetSalesReturn select and the stock check in SyncOrderItem uses.
    ''' GetIPODetails has a parameter with the same name, which hides this field there.
    ''' </summary>
    Dim Plant As String = "4100"

    ''' <summary>
    ''' Makes sure _ecc points at the configured destination before any RFC work; it is called again
    ''' at the start of every public method.
    ''' </summary>
    Sub ConnectSAP()
        ' TryGetDestination returns Nothing instead of throwing when no configuration can supply
        ' the named destination yet.
        prd = RfcDestinationManager.TryGetDestination(ar.GetValue("DestinationName", GetType(String)))
        If prd Is Nothing Then
            ' With no destination found, the SAPSystemConnect configuration is registered so that
            ' GetDestination below can resolve the name.
            RfcDestinationManager.RegisterDestinationConfiguration(New SAPSystemConnect())
            ' GetDestination is only called when _ecc is still empty, so a destination already
            ' held by this instance is kept.
            If _ecc Is Nothing Then
                _ecc = RfcDestinationManager.GetDestination(ar.GetValue("DestinationName", GetType(String)))
            End If
        Else
            ' The destination already resolves, so it is used directly and no configuration is
            ' registered.
            _ecc = prd
        End If

    End Sub

    ''' <summary>
    ''' Lists the delivery items at the plant held in the Plant field that still have a quantity to
    ''' pick, and returns them as an "OrderDetails" table with Pick_Qty starting at 0.
    ''' </summary>
    Public Function GetOrder() As DataTable
        ' The method has no error handling, so a connection or RFC failure here or below reaches
        ' the caller as an exception.
        ConnectSAP()
        Dim FunctionPickView As IRfcFunction
        Dim Itamtab As IRfcTable
        Dim Hdrtab As IRfcStructure
        Dim VbTypTab As IRfcTable
        Dim WbstkTab As IRfcTable
        Dim WerksTab As IRfcTable
        Dim VkOrgTab As IRfcTable
        Dim Min_Scan As Decimal = 0.0

        Dim FunctionDeliveryList As IRfcFunction
        ' One BAPI_DELIVERY_GETLIST call fetches the items, filtered by the four range tables
        ' filled below; each filter is a single range row whose SIGN is "I".
        FunctionDeliveryList = _ecc.Repository.CreateFunction("BAPI_DELIVERY_GETLIST")
        Hdrtab = FunctionDeliveryList.GetStructure("IS_DLV_DATA_CONTROL")
        VbTypTab = FunctionDeliveryList.GetTable("IT_VBTYP")
        WbstkTab = FunctionDeliveryList.GetTable("IT_WBSTK")
        WerksTab = FunctionDeliveryList.GetTable("IT_WERKS")
        VkOrgTab = FunctionDeliveryList.GetTable("IT_VKORG")
        Itamtab = FunctionDeliveryList.GetTable("ET_DELIVERY_ITEM")

        Dim dt As New DataTable()
        dt.Columns.Add("Delivery_No")
        dt.Columns.Add("Product_Code")
        dt.Columns.Add("Product_Description")
        dt.Columns.Add("Diopter")
        dt.Columns.Add("Flag")
        dt.Columns.Add("Batch")
        dt.Columns.Add("Total_Qty")
        dt.Columns.Add("Pick_Qty")
        dt.Columns.Add("Pending_Qty")
        dt.TableName = "OrderDetails"
        Dim dr As DataRow
        ' Document category range: a single value, "J", compared with EQ.
        VbTypTab.Insert()
        With VbTypTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "EQ")
            .SetValue("SD_DOC_CAT_LOW", "J")
        End With
        ' Overall goods-movement status range from "A" to "B" (OPTION BT), which limits the list
        ' to deliveries in those two statuses.
        WbstkTab.Insert()
        With WbstkTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "BT")
            .SetValue("OVERALL_STATUS_GOODS_MOVEM_LOW", "A")
            .SetValue("OVERALL_STATUS_GOODS_MOVE_HIGH", "B")
        End With
        ' Sales organisations "4000" through "8000" inclusive.
        VkOrgTab.Insert()
        With VkOrgTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "BT")
            .SetValue("SALESORG_LOW", "4000")
            .SetValue("SALESORG_HIGH", "8000")
        End With
        ' Plant filter uses the class-level Plant field, not a parameter.
        WerksTab.Insert()
        With WerksTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "EQ")
            .SetValue("PLANT_LOW", Plant)
        End With

        ' Sets every field of the IS_DLV_DATA_CONTROL structure to "X", asking the BAPI to fill
        ' all of its optional result blocks, including ET_DELIVERY_ITEM.
        For i As Integer = 0 To Hdrtab.ElementCount - 1
            Hdrtab(i).SetValue("X")
        Next

        ' After this call Itamtab, taken from the function before the call, holds the returned
        ' delivery items.
        FunctionDeliveryList.Invoke(_ecc)
        If Itamtab.RowCount > 0 Then
            For a As Integer = 0 To Itamtab.RowCount - 1

                ' Reset for each item, so an item whose pick view returns no rows keeps 0 and is
                ' skipped by the check below.
                Min_Scan = 0
                ' A new ZRV_DELIVERY_PICK_VIEW function object is created for each item, so no
                ' table rows carry over from the previous item.
                FunctionPickView = _ecc.Repository.CreateFunction("ZRV_DELIVERY_PICK_VIEW")

                Dim PickTab As IRfcTable = FunctionPickView.GetTable("VBLKP_TAB")
                With FunctionPickView
                    .SetValue("VBELN", Itamtab(a).GetValue("VBELN"))
                    .SetValue("IF_POSNR", Itamtab(a).GetValue("POSNR"))
                    .SetValue("WERKS", Itamtab(a).GetValue("WERKS"))
                End With
                ' Delivery number, item number and plant of the current item are the keys of the
                ' pick lookup.
                FunctionPickView.Invoke(_ecc)
                If PickTab.RowCount > 0 Then
                    ' Only the first row's KOMNG is read and becomes Pending_Qty; for example a
                    ' row with KOMNG 3 gives Pending_Qty 3.
                    Min_Scan = CDec(PickTab(0).GetValue("KOMNG").ToString())
                End If
                ' An item is listed only when both its delivery quantity LFIMG and the pick
                ' quantity are above zero; LFIMG 5 with KOMNG 0 is left out.
                If CDec(Itamtab(a).GetValue("LFIMG")) > 0 AndAlso Min_Scan > 0 Then
                    dt.Rows.Add()
                    dr = dt.Rows(dt.Rows.Count - 1)
                    dr("Delivery_No") = Itamtab(a).GetValue("VBELN")
                    dr("Product_Code") = Itamtab(a).GetValue("MATNR")
                    dr("Product_Description") = Itamtab(a).GetValue("MATKL")
                    ' Diopter gets the same MATNR value as Product_Code, and Product_Description
                    ' gets MATKL.
                    dr("Diopter") = Itamtab(a).GetValue("MATNR")
                    dr("Flag") = Itamtab(a).GetValue("SERAIL")
                    dr("Total_Qty") = Itamtab(a).GetValue("LFIMG")
                    dr("Pick_Qty") = 0
                    ' The Batch column carries the delivery item number POSNR; SyncOrderItem's
                    ' caller supplies the real batch separately.
                    dr("Batch") = Itamtab(a).GetValue("POSNR")
                    dr("Pending_Qty") = Min_Scan
                    dr = Nothing
                End If

            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Checks stock for the scanned items of a delivery and, if all are covered, sends the grouped
    ''' quantities and serial numbers to ZBAPI_OUTB_DELIVERY_CHANGE_SR. Rdt receives one row per
    ''' material and batch that lacks stock.
    ''' </summary>
    Public Function SyncOrderItem(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim RfcFunc As IRfcFunction
        Try

            ' Any exception from here on, including a failed connection, ends in the Catch and is
            ' returned as "E~" plus the exception message.
            ConnectSAP()

            ' Rdt must arrive without these three columns: adding a column that already exists
            ' throws, and the method then returns "E~" with that message.
            Rdt.Columns.Add("Mcode")
            Rdt.Columns.Add("SerialNo")
            Rdt.Columns.Add("Error")

            Dim I As Integer = 0
            Dim sr_no As String = ""
            Dim itm As String = ""

            'For Stock Availability

            Dim Index As Integer = 0

            ' Input rows need the columns Del_Num, Del_Item, Material, Batch and Qty; a missing
            ' column throws and is reported as "E~".
            Dim DisOrd = (From DR As DataRow In dt.Rows _
                   Select Order = DR("Del_Num").ToString(), Item = DR("Del_Item").ToString(), Material = DR("Material").ToString(), _
                   Batch = DR("Batch").ToString(), Qty = DR("Qty").ToString()).ToList()

            ' Rows with the same Order, Item, Material and Batch become one group whose Qty is the
            ' sum of the rows' Qty as Integer; scans of 2 and 3 for one batch give a single line
            ' with Qty 5. A Qty that is not a whole number makes CInt fail or round.
            Dim OrderDetails = (From row In DisOrd _
            Group row By row.Order, row.Item, row.Material, row.Batch Into Group _
            Select Order, Item, Material, Batch, Qty = Group.Sum(Function(x) CInt(x.Qty)) _
             Order By Order Ascending, Item Ascending).ToList()

            'End Of Order Details

            Dim FunctionAvailability As IRfcFunction

            ' Each grouped line is checked on its own before anything is written, so one short
            ' line blocks the whole delivery update.
            For Each spot In OrderDetails

                ' A new BAPI_MATERIAL_AVAILABILITY function is created per line so that its WMDVEX
                ' table starts empty.
                FunctionAvailability = _ecc.Repository.CreateFunction("BAPI_MATERIAL_AVAILABILITY")
                Dim StockTab As IRfcTable = FunctionAvailability.GetTable("WMDVEX")
                With FunctionAvailability
                    .SetValue("PLANT", Plant)
                    .SetValue("MATERIAL", spot.Material)
                    .SetValue("UNIT", Unit)
                    ' Stock is checked in storage location "TK01" of the Plant field, in the Unit
                    ' field's unit, for the exact batch.
                    .SetValue("STGE_LOC", "TK01")
                    .SetValue("BATCH", spot.Batch)
                End With
                FunctionAvailability.Invoke(_ecc)

                ' Only the first WMDVEX row's COM_QTY is compared; a line needing 5 with COM_QTY 4
                ' gets a "Stock not Available" row, and a line with no WMDVEX rows at all gets the
                ' same error.
                If StockTab.RowCount > 0 Then
                    'Compare Total_QTY With Avl_Stock
                    If CDec(StockTab(0).GetValue("COM_QTY").ToString()) < spot.Qty Then
                        Rdt.Rows.Add()
                        With Rdt.Rows(Rdt.Rows.Count - 1)
                            .Item("Mcode") = spot.Material
                            .Item("SerialNo") = spot.Batch
                            .Item("Error") = "Stock not Available"
                        End With
                    End If
                Else
                    Rdt.Rows.Add()
                    With Rdt.Rows(Rdt.Rows.Count - 1)
                        .Item("Mcode") = spot.Material
                        .Item("SerialNo") = spot.Batch
                        .Item("Error") = "Stock not Available"
                    End With
                End If
            Next

            ' Any stock error stops the method here, before the change function is created, so SAP
            ' is not touched.
            If Rdt.Rows.Count > 0 Then
                Return "E~Validation Error."
            End If
            'For ORDER SYNC
            RfcFunc = _ecc.Repository.CreateFunction("ZBAPI_OUTB_DELIVERY_CHANGE_SR")

            ' Everything below fills one ZBAPI_OUTB_DELIVERY_CHANGE_SR call; its tables are only
            ' sent by the single Invoke at the end.
            With RfcFunc
                'Mapping Document data

                Dim HdrTab As IRfcStructure = .GetStructure("HEADER_DATA")

                Dim ItmTab As IRfcTable = .GetTable("ITEM_DATA")
                Dim CtrlTab As IRfcTable = .GetTable("ITEM_CONTROL")
                Dim SrilTab As IRfcTable = .GetTable("ITEM_SERIAL_NO")
                Dim RetTab As IRfcTable = .GetTable("RETURN")

                ' The header and the DELIVERY import take the first group's order after sorting,
                ' so the input is expected to hold a single delivery; an empty input table makes
                ' OrderDetails(0) throw, and the Catch returns "E~".
                .SetValue("DELIVERY", OrderDetails(0).Order)
                HdrTab("DELIV_NUMB").SetValue(OrderDetails(0).Order)

                ' The sorted groups are walked from last to first, and each pass fills row 0 of
                ' the table right after its Insert call.
                For j As Integer = OrderDetails.Count - 1 To 0 Step -1

                    ' One ITEM_DATA line per group carries the summed quantity as DLV_QTY with a
                    ' unit factor of 1/1.
                    ItmTab.Insert()
                    With ItmTab(0)

                        sr_no = I.ToString().PadLeft(6, "0")
                        .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                        .SetValue("DELIV_ITEM", OrderDetails(j).Item)
                        .SetValue("MATERIAL", OrderDetails(j).Material)
                        .SetValue("BATCH", OrderDetails(j).Batch)
                        .SetValue("DLV_QTY", OrderDetails(j).Qty)
                        .SetValue("HIERARITEM", sr_no)
                        .SetValue("FACT_UNIT_NOM", "1")
                        .SetValue("FACT_UNIT_DENOM", "1")
                        .SetValue("SALES_UNIT", Unit)

                    End With
                    ' A control line asking for a quantity change (CHG_DELQTY "X") is added only
                    ' when the item number differs from the previous group's; since groups are
                    ' sorted by item, two batches of item 10 share one control line.
                    If Not OrderDetails(j).Item = itm Then
                        CtrlTab.Insert()
                        With CtrlTab(0)
                            .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                            .SetValue("DELIV_ITEM", OrderDetails(j).Item)
                            .SetValue("CHG_DELQTY", "X")
                        End With
                        itm = OrderDetails(j).Item
                    End If
                    ' The matching below uses Index rather than j inside the query.
                    Index = j
                    'Batch No
                    Dim SerList As List(Of String)

                    ' Serial numbers are collected from every input row with the same item,
                    ' material and batch and a non-blank SerailNo; the delivery number is not part
                    ' of this match.
                    SerList = (From DR As DataRow In dt.Rows _
                           Where DR("Del_Item").ToString() = OrderDetails(Index).Item _
                               And DR("Material").ToString() = OrderDetails(Index).Material _
                               And DR("Batch").ToString() = OrderDetails(Index).Batch _
                               And Not DR("SerailNo").ToString().Trim() = "" _
                           Select DR("SerailNo").ToString().Trim()).ToList()

                    ' Each serial becomes an ITEM_SERIAL_NO line, with the batch sent in the UII
                    ' field.
                    If Not SerList Is Nothing AndAlso SerList.Count > 0 Then
                        For i2 As Integer = SerList.Count - 1 To 0 Step -1

                            If Not SerList(i2) = "" Then
                                SrilTab.Insert()
                                With SrilTab(0)
                                    .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                                    .SetValue("ITM_NUMBER", OrderDetails(j).Item)
                                    .SetValue("SERIALNO", SerList(i2))
                                    .SetValue("UII", OrderDetails(j).Batch)
                                End With

                            End If
                        Next
                    End If

                Next

                'End Of Order Details

                .Invoke(_ecc)
                ' Any row in RETURN, whatever its TYPE, makes the method report "E~Entry not
                ' Update in SAP."; "S~" is returned only when RETURN comes back empty.
                If RetTab.RowCount > 0 Then
                    If RetTab(0).GetValue("TYPE").ToString() = "E" Then
                        Return "E~Entry not Update in SAP."
                    Else
                        Return "E~Entry not Update in SAP."
                    End If

                End If
            End With
            Return "S~"

        Catch ex As Exception
            ' Exceptions from the RFC library, from missing input columns or from conversions all
            ' end here with their message after "E~".
            Return "E~" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Sends a scanned sales return to the same delivery change function as SyncOrderItem, with the
    ''' same grouping and serial handling but without any stock check.
    ''' </summary>
    Public Function SyncOrderItemsalesreturn(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim RfcFunc As IRfcFunction
        Try

            ' Failures anywhere in the body, including this connection, are returned as "E~" plus
            ' the exception message.
            ConnectSAP()

            Rdt.Columns.Add("Mcode")
            Rdt.Columns.Add("SerialNo")
            Rdt.Columns.Add("Error")

            Dim I As Integer = 0
            Dim sr_no As String = ""
            Dim itm As String = ""

            Dim Index As Integer = 0

            ' Same input columns as SyncOrderItem: Del_Num, Del_Item, Material, Batch, Qty and,
            ' further down, SerailNo.
            Dim DisOrd = (From DR As DataRow In dt.Rows _
                   Select Order = DR("Del_Num").ToString(), Item = DR("Del_Item").ToString(), Material = DR("Material").ToString(), _
                   Batch = DR("Batch").ToString(), Qty = DR("Qty").ToString()).ToList()

            ' Rows are summed per Order, Item, Material and Batch and sorted by order then item,
            ' exactly as in SyncOrderItem.
            Dim OrderDetails = (From row In DisOrd _
            Group row By row.Order, row.Item, row.Material, row.Batch Into Group _
            Select Order, Item, Material, Batch, Qty = Group.Sum(Function(x) CInt(x.Qty)) _
             Order By Order Ascending, Item Ascending).ToList()

            ' No stock check runs here, so this branch is taken only if Rdt already held rows when
            ' it was passed in.
            If Rdt.Rows.Count > 0 Then
                Return "E~Validation Error."
            End If
            'For ORDER SYNC
            RfcFunc = _ecc.Repository.CreateFunction("ZBAPI_OUTB_DELIVERY_CHANGE_SR")

            ' The call is filled as in SyncOrderItem: one header, item lines written at row 0 from
            ' the last group backwards, one control line per new item number, and one serial line
            ' per non-blank serial.
            With RfcFunc
                'Mapping Document data

                Dim HdrTab As IRfcStructure = .GetStructure("HEADER_DATA")

                Dim ItmTab As IRfcTable = .GetTable("ITEM_DATA")
                Dim CtrlTab As IRfcTable = .GetTable("ITEM_CONTROL")
                Dim SrilTab As IRfcTable = .GetTable("ITEM_SERIAL_NO")

                Dim RetTab As IRfcTable = .GetTable("RETURN")

                ' The delivery number of the first sorted group fills both the DELIVERY import and
                ' the header; an empty input throws here and becomes "E~".
                .SetValue("DELIVERY", OrderDetails(0).Order)
                HdrTab("DELIV_NUMB").SetValue(OrderDetails(0).Order)

                ' Walks the groups from last to first, as the order-item path does.
                For j As Integer = OrderDetails.Count - 1 To 0 Step -1

                    ItmTab.Insert()
                    With ItmTab(0)

                        sr_no = I.ToString().PadLeft(6, "0")
                        .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                        .SetValue("DELIV_ITEM", OrderDetails(j).Item)
                        .SetValue("MATERIAL", OrderDetails(j).Material)
                        .SetValue("BATCH", OrderDetails(j).Batch)
                        .SetValue("DLV_QTY", OrderDetails(j).Qty)
                        .SetValue("HIERARITEM", sr_no)
                        .SetValue("FACT_UNIT_NOM", "1")
                        .SetValue("FACT_UNIT_DENOM", "1")
                        .SetValue("SALES_UNIT", Unit)

                    End With
                    If Not OrderDetails(j).Item = itm Then
                        CtrlTab.Insert()
                        With CtrlTab(0)
                            .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                            .SetValue("DELIV_ITEM", OrderDetails(j).Item)
                            .SetValue("CHG_DELQTY", "X")
                        End With
                        itm = OrderDetails(j).Item
                    End If
                    Index = j
                    'Batch No
                    Dim SerList As List(Of String)

                    ' Serials match on item, material and batch only, and blank values are dropped
                    ' in the Where clause.
                    SerList = (From DR As DataRow In dt.Rows _
                           Where DR("Del_Item").ToString() = OrderDetails(Index).Item _
                               And DR("Material").ToString() = OrderDetails(Index).Material _
                               And DR("Batch").ToString() = OrderDetails(Index).Batch _
                               And Not DR("SerailNo").ToString().Trim() = "" _
                           Select DR("SerailNo").ToString().Trim()).ToList()

                    If Not SerList Is Nothing AndAlso SerList.Count > 0 Then
                        For i2 As Integer = SerList.Count - 1 To 0 Step -1

                            If Not SerList(i2) = "" Then
                                SrilTab.Insert()
                                With SrilTab(0)
                                    .SetValue("DELIV_NUMB", OrderDetails(j).Order)
                                    .SetValue("ITM_NUMBER", OrderDetails(j).Item)
                                    .SetValue("SERIALNO", SerList(i2))
                                    .SetValue("UII", OrderDetails(j).Batch)
                                End With

                            End If
                        Next
                    End If

                Next

                'End Of Order Details

                .Invoke(_ecc)
                ' An error row in RETURN means the delivery was not changed.
                If RetTab.Any(Function(r) r.GetValue("TYPE").ToString() = "E") Then
                    ' Unlike SyncOrderItem, RETURN rows with other TYPE values, such as warnings,
                    ' do not stop a "S~" result; only a row of TYPE "E" does.
                    Return "E~Entry not Update in SAP."
                End If
                Return "S~"

            End With

        Catch ex As Exception
            ' The exception message is passed back after the "E~" marker.
            Return "E~" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Builds a "PODetails" table of purchase order items still to be received and reports only
    ''' whether any row was found. DOC_TYPE picks how quantities are worked out: "ZPIT" and "ZTLR"
    ''' go through each PO item's confirmations and their deliveries, with one row per usable serial
    ''' number; any other type gives one row per item, whose open quantity is the ordered quantity
    ''' less what has been delivered. The Plant parameter hides the class field inside this method.
    ''' </summary>
    Public Function GetIPODetails(ByVal PURCH_ORG As String, ByVal Plant As String, ByVal ITEMS_OPEN_FOR_RECEIPT As String, ByVal DOC_TYPE As String) As String

        Dim FunctionPOList As IRfcFunction
        Dim FuncPoHistorty As IRfcFunction
        Dim FunctionSAPEQUIPMENT As IRfcFunction
        Dim PoItmTab As IRfcTable
        Dim PoConfTab As IRfcTable
        Dim SystemStatusTab As IRfcTable

        Dim dt As New DataTable()
        ' Unlike the writers, this method has no outer Try, so a connection or RFC failure is
        ' thrown to the caller.
        ConnectSAP()

        dt.Columns.Add("PO_NUMBER")
        dt.Columns.Add("ItemNo")
        dt.Columns.Add("Material_Code")
        dt.Columns.Add("Material_Description")
        dt.Columns.Add("plant")
        dt.Columns.Add("Order_Quanity")
        dt.Columns.Add("Unit of Measure")
        dt.Columns.Add("Delivery_No")
        dt.Columns.Add("SerialNumber")
        dt.Columns.Add("Flag")
        dt.Columns.Add("DelItemNo")

        dt.TableName = "PODetails"
        Dim ScanQty As Integer = 0
        ' BAPI_PO_GETITEMS returns the candidate items filtered by document type, purchasing
        ' organisation, plant and the open-for-receipt flag.
        FunctionPOList = _ecc.Repository.CreateFunction("BAPI_PO_GETITEMS")

        PoItmTab = FunctionPOList.GetTable("PO_ITEMS")

        With FunctionPOList
            .SetValue("DOC_TYPE", DOC_TYPE)
            .SetValue("PURCH_ORG", PURCH_ORG)
            .SetValue("PLANT", Plant)
            .SetValue("ITEMS_OPEN_FOR_RECEIPT", ITEMS_OPEN_FOR_RECEIPT)
        End With

        FunctionPOList.Invoke(_ecc)
        ' The detail and equipment-status functions are created once and reused for every item, so
        ' their result tables are the ones read after each new Invoke.
        FuncPoHistorty = _ecc.Repository.CreateFunction("BAPI_PO_GETDETAIL")
        PoConfTab = FuncPoHistorty.GetTable("PO_ITEM_CONFIRMATIONS")
        Dim PoHisTab As IRfcTable = FuncPoHistorty.GetTable("PO_ITEM_HISTORY_TOTALS")

        FunctionSAPEQUIPMENT = _ecc.Repository.CreateFunction("BAPI_EQUI_GETSTATUS")
        SystemStatusTab = FunctionSAPEQUIPMENT.GetTable("SYSTEM_STATUS")
        ' Holds the PO number whose details were fetched last; it starts as Nothing, which VB
        ' compares as equal to an empty string, so the first non-blank PO always triggers a fetch.
        Dim poNumr As String

        If PoItmTab.RowCount > 0 Then

            For POItemIndex As Integer = 0 To PoItmTab.RowCount - 1
                ' The "ZPIT" and "ZTLR" branches below run identical code.
                If DOC_TYPE = "ZPIT" Then
                    If Not PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() = "" Then

                        ' Details are fetched only when the PO number changes, so consecutive
                        ' items of one PO reuse the confirmation table already loaded; a PO that
                        ' comes back later in the list is fetched again.
                        If Not poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() Then

                            With FuncPoHistorty
                                .SetValue("PURCHASEORDER", PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString())
                                .SetValue("Items", "X")
                                .SetValue("History", "X")
                                .SetValue("Confirmations", "X")
                            End With
                            ' After this call PoConfTab and PoHisTab hold the confirmations and
                            ' history totals of the PO just requested.
                            FuncPoHistorty.Invoke(_ecc)

                            poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim()

                        End If

                        If PoConfTab.RowCount > 0 Then

                            ' Keeps only confirmations with a positive QUANTITY that belong to the
                            ' current PO item, taking the delivery number and delivery item of
                            ' each.
                            Dim Confirmations = (From R As IRfcStructure In PoConfTab Where CInt(R.GetValue("QUANTITY")) > 0 And R.GetValue("PO_ITEM") = PoItmTab(POItemIndex).GetValue("PO_ITEM") Select New With {
                            .DELIV_NUMB = R.GetValue("DELIV_NUMB").ToString().Trim(),
                            .DELIV_ITEM = R.GetValue("DELIV_ITEM").ToString().Trim(),
                            .QUANTITY = R.GetValue("QUANTITY").ToString()
                        }).ToList()
                            For Each p In Confirmations

                                ' For each confirmed delivery line, ZBAPI_EKES is called to get
                                ' ordered and already reduced quantities.
                                Dim FunctionEkes As IRfcFunction = _ecc.Repository.CreateFunction("ZBAPI_EKES")
                                Dim EkesTab As IRfcTable = FunctionEkes.GetTable("ZBAPI_EKES")

                                With FunctionEkes
                                    .SetValue("VBELN", p.DELIV_NUMB)
                                    .SetValue("VBELP", p.DELIV_ITEM)
                                End With

                                FunctionEkes.Invoke(_ecc)
                                ScanQty = 0
                                ' The open quantity is MENGE minus DABMG from the first returned
                                ' row; MENGE 10 with DABMG 4 gives 6. If the call returns no rows,
                                ' indexing row 0 throws and nothing here catches it.
                                ScanQty = EkesTab(0).GetValue("MENGE") - EkesTab(0).GetValue("DABMG")
                                ' Fully received lines (difference 0 or less) add no rows at all.
                                If ScanQty > 0 Then

                                    Dim KEY_DATA As IRfcStructure
                                    Dim SERNOS As IRfcTable
                                    Dim iSERNOs As IRfcFunction
                                    ' Reads the serial numbers recorded against the delivery item
                                    ' (TASER "SER01", delivery number and item number).
                                    iSERNOs = _ecc.Repository.CreateFunction("GET_SERNOS_OF_DOCUMENT")
                                    SERNOS = iSERNOs.GetTable("SERNOS")
                                    KEY_DATA = iSERNOs.GetStructure("KEY_DATA")
                                    With KEY_DATA
                                        .SetValue("TASER", "SER01")
                                        .SetValue("LIEF_NR", p.DELIV_NUMB)
                                        .SetValue("POSNR", p.DELIV_ITEM)
                                    End With
                                    ' Any failure while reading serials or their status is caught
                                    ' below and turned into one row without a serial, so the
                                    ' listing goes on with the next confirmation.
                                    Try
                                        iSERNOs.Invoke(_ecc)
                                        ' With serials present, each one becomes its own row
                                        ' carrying the whole open quantity and Flag "Y".
                                        If SERNOS.RowCount > 0 Then
                                            For j As Integer = 0 To SERNOS.RowCount - 1
                                                ' The equipment number of the serial is looked up,
                                                ' and the status texts come back in the reused
                                                ' SystemStatusTab.
                                                With FunctionSAPEQUIPMENT
                                                    .SetValue("EQUIPMENT", SERNOS(j).GetValue("EQUNR"))
                                                    .SetValue("LANGUAGE", "EN")
                                                End With

                                                FunctionSAPEQUIPMENT.Invoke(_ecc)

                                                ' Only the first status row is read: a serial whose
                                                ' first status TEXT is "ESTO" is left out, and any
                                                ' other value adds a row.
                                                If SystemStatusTab(0).GetValue("TEXT") <> "ESTO" Then
                                                    dt.Rows.Add()
                                                    With dt.Rows(dt.Rows.Count - 1)
                                                        .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                                        .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                                        .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                                        .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                                        .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                                        .Item("Order_Quanity") = ScanQty
                                                        .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                                        .Item("Delivery_No") = p.DELIV_NUMB
                                                        .Item("SerialNumber") = SERNOS(j).GetValue("SERNR")
                                                        .Item("Flag") = "Y"
                                                        .Item("DelItemNo") = p.DELIV_ITEM

                                                    End With

                                                End If
                                            Next

                                        Else
                                            ' No serials for the delivery item: a single row with
                                            ' an empty SerialNumber and Flag "N" stands for the
                                            ' open quantity.
                                            dt.Rows.Add()
                                            With dt.Rows(dt.Rows.Count - 1)
                                                .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                                .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                                .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                                .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                                .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                                .Item("Order_Quanity") = ScanQty
                                                .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                                .Item("Delivery_No") = p.DELIV_NUMB
                                                .Item("SerialNumber") = ""
                                                .Item("Flag") = "N"
                                                .Item("DelItemNo") = p.DELIV_ITEM

                                            End With
                                        End If
                                    Catch ex As Exception
                                        ' Rows already added for earlier serials of this delivery
                                        ' item stay; this adds one more serial-less "N" row for
                                        ' the failed lookup.
                                        dt.Rows.Add()
                                        With dt.Rows(dt.Rows.Count - 1)
                                            .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                            .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                            .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                            .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                            .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                            .Item("Order_Quanity") = ScanQty
                                            .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                            .Item("Delivery_No") = p.DELIV_NUMB
                                            .Item("SerialNumber") = ""
                                            .Item("Flag") = "N"
                                            .Item("DelItemNo") = p.DELIV_ITEM

                                        End With

                                    End Try

                                End If

                            Next

                        End If

                    End If
                ElseIf DOC_TYPE = "ZTLR" Then
                    ' Same steps as the "ZPIT" branch: PO details when the PO number changes, then
                    ' confirmations, ZBAPI_EKES quantities and serials.
                    If Not PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() = "" Then

                        ' Reuses the details loaded for the previous item when the PO number is
                        ' the same.
                        If Not poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() Then

                            With FuncPoHistorty
                                .SetValue("PURCHASEORDER", PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString())
                                .SetValue("Items", "X")
                                .SetValue("History", "X")
                                .SetValue("Confirmations", "X")
                            End With
                            FuncPoHistorty.Invoke(_ecc)

                            poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim()

                        End If

                        ' PoConfTab here is the confirmation table of the PO fetched last, which
                        ' is the current PO after the check above.
                        If PoConfTab.RowCount > 0 Then

                            ' Positive-quantity confirmations of the current PO item only.
                            Dim Confirmations = (From R As IRfcStructure In PoConfTab Where CInt(R.GetValue("QUANTITY")) > 0 And R.GetValue("PO_ITEM") = PoItmTab(POItemIndex).GetValue("PO_ITEM") Select New With {
                            .DELIV_NUMB = R.GetValue("DELIV_NUMB").ToString().Trim(),
                            .DELIV_ITEM = R.GetValue("DELIV_ITEM").ToString().Trim(),
                            .QUANTITY = R.GetValue("QUANTITY").ToString()
                        }).ToList()
                            For Each p In Confirmations

                                Dim FunctionEkes As IRfcFunction = _ecc.Repository.CreateFunction("ZBAPI_EKES")
                                Dim EkesTab As IRfcTable = FunctionEkes.GetTable("ZBAPI_EKES")

                                With FunctionEkes
                                    .SetValue("VBELN", p.DELIV_NUMB)
                                    .SetValue("VBELP", p.DELIV_ITEM)
                                End With

                                ' Open quantity is again MENGE minus DABMG of the first ZBAPI_EKES
                                ' row.
                                FunctionEkes.Invoke(_ecc)
                                ScanQty = 0
                                ' A result of 0 or less skips this delivery item.
                                ScanQty = EkesTab(0).GetValue("MENGE") - EkesTab(0).GetValue("DABMG")
                                If ScanQty > 0 Then

                                    Dim KEY_DATA As IRfcStructure
                                    Dim SERNOS As IRfcTable
                                    Dim iSERNOs As IRfcFunction
                                    iSERNOs = _ecc.Repository.CreateFunction("GET_SERNOS_OF_DOCUMENT")
                                    SERNOS = iSERNOs.GetTable("SERNOS")
                                    KEY_DATA = iSERNOs.GetStructure("KEY_DATA")
                                    With KEY_DATA
                                        .SetValue("TASER", "SER01")
                                        .SetValue("LIEF_NR", p.DELIV_NUMB)
                                        .SetValue("POSNR", p.DELIV_ITEM)
                                    End With
                                    Try
                                        iSERNOs.Invoke(_ecc)
                                        If SERNOS.RowCount > 0 Then
                                            For j As Integer = 0 To SERNOS.RowCount - 1
                                                With FunctionSAPEQUIPMENT
                                                    .SetValue("EQUIPMENT", SERNOS(j).GetValue("EQUNR"))
                                                    .SetValue("LANGUAGE", "EN")
                                                End With

                                                FunctionSAPEQUIPMENT.Invoke(_ecc)

                                                If SystemStatusTab(0).GetValue("TEXT") <> "ESTO" Then
                                                    dt.Rows.Add()
                                                    With dt.Rows(dt.Rows.Count - 1)
                                                        .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                                        .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                                        .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                                        .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                                        .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                                        .Item("Order_Quanity") = ScanQty
                                                        .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                                        .Item("Delivery_No") = p.DELIV_NUMB
                                                        .Item("SerialNumber") = SERNOS(j).GetValue("SERNR")
                                                        .Item("Flag") = "Y"
                                                        .Item("DelItemNo") = p.DELIV_ITEM

                                                    End With

                                                End If
                                            Next

                                        Else
                                            dt.Rows.Add()
                                            With dt.Rows(dt.Rows.Count - 1)
                                                .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                                .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                                .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                                .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                                .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                                .Item("Order_Quanity") = ScanQty
                                                .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                                .Item("Delivery_No") = p.DELIV_NUMB
                                                .Item("SerialNumber") = ""
                                                .Item("Flag") = "N"
                                                .Item("DelItemNo") = p.DELIV_ITEM

                                            End With
                                        End If
                                    Catch ex As Exception
                                        dt.Rows.Add()
                                        With dt.Rows(dt.Rows.Count - 1)
                                            .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                                            .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                                            .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                                            .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                                            .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                                            .Item("Order_Quanity") = ScanQty
                                            .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                                            .Item("Delivery_No") = p.DELIV_NUMB
                                            .Item("SerialNumber") = ""
                                            .Item("Flag") = "N"
                                            .Item("DelItemNo") = p.DELIV_ITEM

                                        End With

                                    End Try

                                End If

                            Next

                        End If

                    End If
                Else

                    ' Any other document type: one row per PO item, with no deliveries or serials
                    ' involved.
                    If Not PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() = "" Then

                        ' Confirmations are not requested for these types; only items and history
                        ' are fetched, and only when the PO number changes.
                        If Not poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim() Then

                            With FuncPoHistorty
                                .SetValue("PURCHASEORDER", PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString())
                                .SetValue("Items", "X")
                                .SetValue("History", "X")
                            End With
                            FuncPoHistorty.Invoke(_ecc)

                            poNumr = PoItmTab(POItemIndex).GetValue("PO_NUMBER").ToString().Trim()

                        End If
                        ' Reset for each item so an item with no history entries counts as nothing
                        ' delivered yet.
                        ScanQty = 0
                        If PoHisTab.RowCount > 0 Then

                            ' Adds up DELIV_QTY over every history-total row of this PO item.
                            ScanQty = (From R As IRfcStructure In PoHisTab Where R.GetValue("PO_ITEM") = PoItmTab(POItemIndex).GetValue("PO_ITEM") Select CInt(R.GetValue("DELIV_QTY"))).Sum

                        End If

                        dt.Rows.Add()
                        With dt.Rows(dt.Rows.Count - 1)
                            .Item("PO_NUMBER") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                            .Item("ItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")
                            .Item("Material_Code") = PoItmTab(POItemIndex).GetValue("PUR_MAT")
                            .Item("Material_Description") = PoItmTab(POItemIndex).GetValue("SHORT_TEXT")
                            .Item("Plant") = PoItmTab(POItemIndex).GetValue("Plant")
                            ' Open quantity is DISP_QUAN minus delivered; DISP_QUAN 20 with
                            ' history rows of 5 and 3 gives 12.
                            .Item("Order_Quanity") = CInt(PoItmTab(POItemIndex).GetValue("DISP_QUAN")) - ScanQty
                            .Item("Unit of Measure") = PoItmTab(POItemIndex).GetValue("Unit")
                            ' With no delivery for these types, Delivery_No and DelItemNo repeat
                            ' the PO number and PO item.
                            .Item("Delivery_No") = PoItmTab(POItemIndex).GetValue("PO_NUMBER")
                            .Item("SerialNumber") = ""
                            .Item("Flag") = "N"
                            .Item("DelItemNo") = PoItmTab(POItemIndex).GetValue("PO_ITEM")

                        End With

                    End If

                End If

            Next

        End If
        ' The caller gets only a status string: "E~Data Not Found." when no row was built and "S~"
        ' otherwise.
        If dt.Rows.Count = 0 Then
            Return "E~Data Not Found."
        Else
            Return "S~"
        End If

    End Function

    ''' <summary>
    ''' Posts a goods receipt against purchase orders with BAPI_GOODSMVT_CREATE and commits it in
    ''' the same SAP session. Input rows are grouped into one movement item per PO item, batch,
    ''' expiry and delivery, with serial numbers attached for "ZPIT" groups flagged "Y". Rdt
    ''' receives one row per RETURN message, and any such message makes the result "E~".
    ''' </summary>
    Public Function SyncPO(ByVal DOC_TYPE As String, ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim RfcFunc1 As IRfcFunction
        Dim Itm As Integer = 0
        Dim MatDocItm As String = ""
        Dim ExpiryDate As String = ""
        Try

            ' Failures from here on, including the connection, are returned as "E~" plus the
            ' exception message.
            ConnectSAP()

            ' Rdt must not already have an "Error" column; if it does, the add throws and the
            ' method returns "E~".
            Rdt.Columns.Add("Error")
            Dim bapicommit As IRfcFunction
            ' start for po number group and get serial number list of single item
            RfcFunc1 = _ecc.Repository.CreateFunction("BAPI_GOODSMVT_CREATE")
            ' The commit function is prepared now and invoked only when the movement call returns
            ' no messages.
            bapicommit = _ecc.Repository.CreateFunction("BAPI_TRANSACTION_COMMIT")

            'Mapping Document data

            Dim GmCodeTab As IRfcStructure = RfcFunc1.GetStructure("GOODSMVT_CODE")

            Dim HdrTab As IRfcStructure = RfcFunc1.GetStructure("GOODSMVT_HEADER")

            Dim ItmTab As IRfcTable = RfcFunc1.GetTable("GOODSMVT_ITEM")
            Dim SrilTab As IRfcTable = RfcFunc1.GetTable("GOODSMVT_SERIALNUMBER")
            Dim RetTab As IRfcTable = RfcFunc1.GetTable("RETURN")

            ' GM_CODE "01" is the movement code for a receipt against a purchase order, as defined
            ' for BAPI_GOODSMVT_CREATE.
            With GmCodeTab
                .SetValue("GM_CODE", "01")
            End With

            'Header Data

            With HdrTab

                ' The reference document is the PO number of the first input row, so an empty
                ' input throws here and ends in the Catch.
                .SetValue("REF_DOC_No", dt.Rows(0)("PO_NO"))
                ' Posting date and document date are both the server's current date.
                .SetValue("PSTNG_Date", Now.Date)
                .SetValue("DOC_Date", Now.Date)

            End With

            ' Rows sharing all nine key columns become one group whose TOTALQTY is the sum of
            ' SCANQTY as Integer; two rows of 1 for the same serialised item give TOTALQTY 2.
            Dim PoGroup = (From DR As DataRow In dt.Rows _
                           Group By PO_NO = DR("PO_NO"), MCODE = DR("MCODE"), BATCH = DR("BATCH"), EXPIRY = DR("EXPIRY"), POITEM = DR("POITEM"), PLANT = DR("PLANT"), DELIVERYNO = DR("DELIVERYNO"), DELITEMNO = DR("DELITEMNO"), Flag = DR("Flag") _
                           Into TOTALQTY = Sum(CInt(DR("SCANQTY"))) _
                           Select PO_NO, BATCH, EXPIRY, MCODE, PLANT, DELIVERYNO, DELITEMNO, POITEM, Flag, TOTALQTY).ToList()
            ' The item counter starts at the group count and drops by one per group, so with 3
            ' groups the groups get "0003", "0002" and "0001" in turn.
            Itm = PoGroup.Count
            ' Each group adds one GOODSMVT_ITEM line and, for serialised "ZPIT" groups, its serial
            ' lines.
            For Each p In PoGroup

                'Item Data
                Dim pdtListSerial As List(Of Object)

                Dim LastDay As Integer

                ' For "ZPIT", EXPIRY is read as year then month: the first four characters are the
                ' year and everything from index 5 the month.
                If DOC_TYPE = "ZPIT" Then
                    ' The day is the last day of that month, so February of a leap year gives 29
                    ' and April gives 30.
                    LastDay = DateTime.DaysInMonth(p.EXPIRY.ToString().Substring(0, 4), p.EXPIRY.ToString().Substring(5))
                    ' Builds dd/MM/yyyy from that day, the month text and the year text, the form
                    ' ParseExact expects below.
                    ExpiryDate = LastDay.ToString().PadLeft(2, "0") & "/" & p.EXPIRY.ToString().Substring(5) & "/" & p.EXPIRY.ToString().Substring(0, 4)
                Else
                    ' Other document types must already supply EXPIRY as dd/MM/yyyy text.
                    ExpiryDate = CStr(p.EXPIRY)
                End If
                ' The new item line is then filled through row 0.
                ItmTab.Insert()

                ' Stock goes into storage location "TK01" at the group's plant, against the
                ' group's batch.
                With ItmTab(0)

                    .SetValue("Material", p.MCODE)
                    .SetValue("Plant", p.PLANT)
                    .SetValue("Stge_LOC", "TK01")
                    .SetValue("Batch", p.BATCH)

                    ' Read with the invariant culture, so the server's culture and calendar do not
                    ' change the date. A value that does not parse makes the whole call return "E~".
                    .SetValue("EXPIRYDATE", DateTime.ParseExact(ExpiryDate, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    ' Movement type "101" with movement indicator "B" books the quantity as a
                    ' receipt for the given PO and PO item.
                    .SetValue("MOVE_TYPE", "101")
                    .SetValue("MVT_IND", "B")
                    .SetValue("PO_NUMBER", p.PO_NO)
                    .SetValue("PO_ITEM", p.POITEM)
                    ' The entry quantity is the group's summed scan quantity.
                    .SetValue("ENTRY_QNT", p.TOTALQTY)

                    ' Only "ZPIT" items carry the inbound delivery number and item for SAP to
                    ' search on.
                    If DOC_TYPE = "ZPIT" Then
                        .SetValue("DELIV_NUMB_TO_SEARCH", p.DELIVERYNO)
                        .SetValue("DELIV_ITEM_TO_SEARCH", p.DELITEMNO)
                    End If

                End With

                ' Serial numbers are attached only for "ZPIT" groups whose Flag is "Y".
                If DOC_TYPE = "ZPIT" And p.Flag = "Y" Then
                    ' Serials of this group are tagged with the countdown item number, so the link
                    ' between a serial and its movement item depends on this countdown and on the
                    ' row order that writing each item at row 0 produces.
                    MatDocItm = Itm.ToString().PadLeft(4, "0")

                    ' Takes SERIALNO from every input row with this group's key values except
                    ' Flag.
                    pdtListSerial = (From DR As DataRow In dt.Rows _
                    Where DR("PO_NO") = p.PO_NO And DR("MCODE") = p.MCODE And DR("BATCH") = p.BATCH And DR("EXPIRY") = p.EXPIRY And DR("POITEM") = p.POITEM And DR("PLANT") = p.PLANT And DR("DELIVERYNO") = p.DELIVERYNO And DR("DELITEMNO") = p.DELITEMNO _
                    Select DR("SERIALNO")).ToList()

                    ' Each serial becomes one GOODSMVT_SERIALNUMBER line, written at row 0 after
                    ' its Insert.
                    If pdtListSerial.Count > 0 Then

                        For Each serial As Object In pdtListSerial
                            SrilTab.Insert()
                            With SrilTab(0)
                                .SetValue("SerialNo", serial)
                                .SetValue("MATDOC_ITM", MatDocItm)
                            End With
                        Next
                    End If

                End If
                ' Moves the counter to the next group's item number.
                Itm -= 1
            Next

            'End of Po Number Group
            bapicommit.SetValue("WAIT", "X")
            ' Opens a stateful session so the movement call and the commit run in one SAP session;
            ' the commit applies to the movement only when both share that context.
            SAP.Middleware.Connector.RfcSessionManager.BeginContext(_ecc)
            Try
                ' If this Invoke throws, the Finally still ends the session and the outer Catch
                ' returns the message after "E~".
                RfcFunc1.Invoke(_ecc)
                ' Any RETURN row, of any type, is treated as a failure: its message is copied into
                ' Rdt and no commit is sent.
                If RetTab.RowCount > 0 Then
                    For j As Integer = 0 To RetTab.RowCount - 1
                        Rdt.Rows.Add()
                        ' Uses index j directly, which lines up with the new rows because Rdt had
                        ' no rows before this loop.
                        Rdt.Rows(j).Item("Error") = RetTab(j).GetValue("MESSAGE").ToString()
                    Next
                Else

                    ' The commit runs with WAIT set to "X", so it returns after the posting has
                    ' been written.
                    bapicommit.Invoke(_ecc)

                End If
            Finally
                ' Ends the session even when a call throws.
                SAP.Middleware.Connector.RfcSessionManager.EndContext(_ecc)
            End Try

            ' Any message copied from RETURN gives "E~Entry not Update in SAP."; otherwise the
            ' committed receipt gives "S~".
            If Rdt.Rows.Count > 0 Then
                Return "E~Entry not Update in SAP."
            End If
            Return "S~"

        Catch ex As Exception
            ' Exceptions, including date or quantity conversion failures, end here with their
            ' message after "E~".
            Return "E~" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Sends each row of a physical count to ZBAPI_PI, one call per row, and collects every
    ''' non-empty returned MESSAGE into Rdt. Every row is sent even when earlier rows fail.
    ''' </summary>
    Public Function Physical(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim RetStruct As IRfcStructure
        Dim RfcFunc1 As IRfcFunction

        Try
            ' Failures here or later, including a missing input column, are returned as "E~" with
            ' the exception message.
            ConnectSAP()

            ' Rdt must not already contain an "Error" column, or the add throws and the method
            ' returns "E~".
            Rdt.Columns.Add("Error")

            ' One function object is reused for all rows; each pass overwrites every import before
            ' invoking.
            RfcFunc1 = _ecc.Repository.CreateFunction("ZBAPI_PI")

            'Mapping Document data

            RetStruct = RfcFunc1.GetStructure("RETURN")

            ' Each input row needs SerailNo, MCode, BatchNo and Qty, all sent trimmed as text.
            For x As Integer = 0 To dt.Rows.Count - 1
                With RfcFunc1
                    .SetValue("I_SERIAL", dt.Rows(x)("SerailNo").ToString().Trim())
                    .SetValue("I_MATERIAL", dt.Rows(x)("MCode").ToString().Trim())
                    .SetValue("I_CHARG", dt.Rows(x)("BatchNo").ToString().Trim())
                    .SetValue("I_MENGE", dt.Rows(x)("Qty").ToString().Trim())
                    ' Count date and time come from the server clock at the moment each row is
                    ' sent.
                    .SetValue("I_ZSYSD", Now.Date)
                    ' Time is built as zero-padded hh:mm:ss from the 24-hour clock, so 9:05:07
                    ' becomes "09:05:07".
                    .SetValue("I_ZSYST", Now.Hour.ToString().PadLeft(2, "0") & ":" & Now.Minute.ToString().PadLeft(2, "0") & ":" & Now.Second.ToString().PadLeft(2, "0"))
                End With
                ' RetStruct was taken from this function before the loop and is read again after
                ' each Invoke.
                RfcFunc1.Invoke(_ecc)
                ' ElementCount is the number of fields in the RETURN structure, not a count of
                ' messages.
                If RetStruct.ElementCount > 0 Then
                    ' Only a non-empty MESSAGE becomes an error row; the next input row is still
                    ' sent.
                    If Not RetStruct("MESSAGE").GetValue().ToString() = "" Then
                        Rdt.Rows.Add()
                        Rdt.Rows(Rdt.Rows.Count - 1)("Error") = RetStruct("MESSAGE").GetValue().ToString()
                    End If
                End If
            Next

            ' Any collected message gives "E~Problem Data Insert in SAP.", even if other rows went
            ' through.
            If Rdt.Rows.Count > 0 Then
                Return "E~Problem Data Insert in SAP."
            End If
            Return "S~"

        Catch ex As Exception
            Return "E~" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Lists sales-return deliveries at the Plant field's plant in the same "OrderDetails" shape as
    ''' GetOrder, but without a pick-view lookup; like GetOrder it lets RFC exceptions reach the
    ''' caller.
    ''' </summary>
    Public Function GetSalesReturn() As DataTable
        ConnectSAP()
        Dim Itamtab As IRfcTable
        Dim Hdrtab As IRfcStructure
        Dim VbTypTab As IRfcTable
        Dim WbstkTab As IRfcTable
        Dim WerksTab As IRfcTable
        Dim VkOrgTab As IRfcTable
        Dim Min_Scan As Decimal = 0.0

        Dim FunctionDeliveryList As IRfcFunction
        ' Same BAPI_DELIVERY_GETLIST call and filters as GetOrder except the document category.
        FunctionDeliveryList = _ecc.Repository.CreateFunction("BAPI_DELIVERY_GETLIST")
        Hdrtab = FunctionDeliveryList.GetStructure("IS_DLV_DATA_CONTROL")
        VbTypTab = FunctionDeliveryList.GetTable("IT_VBTYP")
        WbstkTab = FunctionDeliveryList.GetTable("IT_WBSTK")
        WerksTab = FunctionDeliveryList.GetTable("IT_WERKS")
        VkOrgTab = FunctionDeliveryList.GetTable("IT_VKORG")
        Itamtab = FunctionDeliveryList.GetTable("ET_DELIVERY_ITEM")

        Dim dt As New DataTable()
        dt.Columns.Add("Delivery_No")
        dt.Columns.Add("Product_Code")
        dt.Columns.Add("Product_Description")
        dt.Columns.Add("Diopter")
        dt.Columns.Add("Flag")
        dt.Columns.Add("Batch")
        dt.Columns.Add("Total_Qty")
        dt.Columns.Add("Pick_Qty")
        dt.Columns.Add("Pending_Qty")
        dt.TableName = "OrderDetails"
        Dim dr As DataRow
        ' Document category range with the single value "T" instead of GetOrder's "J".
        VbTypTab.Insert()
        With VbTypTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "EQ")
            ' Goods-movement status, sales organisation and plant ranges below match GetOrder.
            .SetValue("SD_DOC_CAT_LOW", "T")
        End With
        WbstkTab.Insert()
        With WbstkTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "BT")
            .SetValue("OVERALL_STATUS_GOODS_MOVEM_LOW", "A")
            .SetValue("OVERALL_STATUS_GOODS_MOVE_HIGH", "B")
        End With
        VkOrgTab.Insert()
        With VkOrgTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "BT")
            .SetValue("SALESORG_LOW", "4000")
            .SetValue("SALESORG_HIGH", "8000")
        End With
        WerksTab.Insert()
        With WerksTab(0)
            .SetValue("SIGN", "I")
            .SetValue("OPTION", "EQ")
            .SetValue("PLANT_LOW", Plant)
        End With

        ' All control fields are set to "X" so the item table is returned.
        For i As Integer = 0 To Hdrtab.ElementCount - 1
            Hdrtab(i).SetValue("X")
        Next

        ' Itamtab holds the returned items after this call.
        FunctionDeliveryList.Invoke(_ecc)
        If Itamtab.RowCount > 0 Then
            For a As Integer = 0 To Itamtab.RowCount - 1

                ' Min_Scan is always 1 here, so the check below passes for every item whose LFIMG
                ' is above zero.
                Min_Scan = 1

                ' Only items with a positive delivery quantity are listed.
                If CDec(Itamtab(a).GetValue("LFIMG")) > 0 AndAlso Min_Scan > 0 Then
                    dt.Rows.Add()
                    dr = dt.Rows(dt.Rows.Count - 1)
                    dr("Delivery_No") = Itamtab(a).GetValue("VBELN")
                    dr("Product_Code") = Itamtab(a).GetValue("MATNR")
                    dr("Product_Description") = Itamtab(a).GetValue("MATKL")
                    dr("Diopter") = Itamtab(a).GetValue("MATNR")
                    dr("Flag") = Itamtab(a).GetValue("SERAIL")
                    dr("Total_Qty") = Itamtab(a).GetValue("LFIMG")
                    dr("Pick_Qty") = 0
                    ' As in GetOrder, Batch carries the delivery item number POSNR.
                    dr("Batch") = Itamtab(a).GetValue("POSNR")
                    ' Pending_Qty is therefore 1 on every listed return item.
                    dr("Pending_Qty") = Min_Scan
                    dr = Nothing
                End If

            Next
        End If

        Return dt
    End Function

End Class
