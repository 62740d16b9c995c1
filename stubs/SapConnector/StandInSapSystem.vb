' Plain stand-in for an SAP system, not SAP itself: it answers the twelve function modules that
' VelriNor calls from SapData.xml (an XML DataSet, values as text, embedded in this assembly), loaded
' at the first call. Its state lives in memory for the process, and each call it answers is written
' to standard output with its imports, structures and table rows.
Imports System.Data
Imports System.Globalization

Friend NotInheritable Class StandInSapSystem
    Private Shared ReadOnly Gate As New Object()
    Private Shared data As DataSet
    Private Shared ReadOnly Modules As String() = {
        "BAPI_DELIVERY_GETLIST", "ZRV_DELIVERY_PICK_VIEW", "BAPI_MATERIAL_AVAILABILITY", "ZBAPI_OUTB_DELIVERY_CHANGE_SR",
        "BAPI_PO_GETITEMS", "BAPI_PO_GETDETAIL", "ZBAPI_EKES", "GET_SERNOS_OF_DOCUMENT", "BAPI_EQUI_GETSTATUS",
        "BAPI_GOODSMVT_CREATE", "BAPI_TRANSACTION_COMMIT", "ZBAPI_PI"}

    Friend Shared Function Answers(name As String) As Boolean
        Return Modules.Contains(name)
    End Function

    ''' <summary>Answers one call; postings that wait for BAPI_TRANSACTION_COMMIT go into session.</summary>
    Friend Shared Sub Answer(destination As RfcDestination, f As RfcFunction, session As List(Of Action))
        SyncLock Gate
            If data Is Nothing Then
                data = New DataSet()
                Using stream = GetType(StandInSapSystem).Assembly.GetManifestResourceStream("SapData.xml")
                    data.ReadXml(stream)
                End Using
            End If
            Select Case f.Name
                Case "BAPI_DELIVERY_GETLIST"
                    Fill(f, "ET_DELIVERY_ITEM", Rows("DELIVERY_ITEM").Where(
                         Function(r) InRange(f, "IT_VBTYP", "SD_DOC_CAT_LOW", r("VBTYP")) AndAlso InRange(f, "IT_WERKS", "PLANT_LOW", r("WERKS")) AndAlso
                             InRange(f, "IT_WBSTK", "OVERALL_STATUS_GOODS_MOVEM_LOW", r("WBSTK"), "OVERALL_STATUS_GOODS_MOVE_HIGH") AndAlso
                             InRange(f, "IT_VKORG", "SALESORG_LOW", r("VKORG"), "SALESORG_HIGH")))
                Case "ZRV_DELIVERY_PICK_VIEW"
                    Fill(f, "VBLKP_TAB", Rows("DELIVERY_ITEM", "VBELN", Import(f, "VBELN"), "POSNR", Import(f, "IF_POSNR"), "WERKS", Import(f, "WERKS")))
                Case "BAPI_MATERIAL_AVAILABILITY"
                    Fill(f, "WMDVEX", Rows("STOCK", "WERKS", Import(f, "PLANT"), "LGORT", Import(f, "STGE_LOC"),
                                           "MATNR", Import(f, "MATERIAL"), "CHARG", Import(f, "BATCH")).Take(1))
                Case "ZBAPI_OUTB_DELIVERY_CHANGE_SR"
                    ChangeDelivery(f)
                Case "BAPI_PO_GETITEMS"
                    Dim onlyOpen = Import(f, "ITEMS_OPEN_FOR_RECEIPT") = "X"
                    Fill(f, "PO_ITEMS", Rows("PO_ITEM", "DOC_TYPE", Import(f, "DOC_TYPE"), "PURCH_ORG", Import(f, "PURCH_ORG"), "PLANT", Import(f, "PLANT")).Where(
                         Function(r) Not onlyOpen OrElse Number(r("DISP_QUAN")) > Rows("PO_HISTORY", "PO_NUMBER", r("PO_NUMBER"), "PO_ITEM", r("PO_ITEM")).Sum(Function(h) Number(h("DELIV_QTY")))))
                Case "BAPI_PO_GETDETAIL"
                    Fill(f, "PO_ITEM_CONFIRMATIONS", Rows("PO_CONFIRMATION", "PO_NUMBER", Import(f, "PURCHASEORDER")))
                    Fill(f, "PO_ITEM_HISTORY_TOTALS", Rows("PO_HISTORY", "PO_NUMBER", Import(f, "PURCHASEORDER")))
                Case "ZBAPI_EKES"
                    Fill(f, "ZBAPI_EKES", Rows("EKES", "VBELN", Import(f, "VBELN"), "VBELP", Import(f, "VBELP")))
                Case "GET_SERNOS_OF_DOCUMENT"
                    Dim key = f.GetStructure("KEY_DATA")
                    Fill(f, "SERNOS", Rows("SERNO", "LIEF_NR", key.GetValue("LIEF_NR"), "POSNR", key.GetValue("POSNR")))
                Case "BAPI_EQUI_GETSTATUS"
                    Fill(f, "SYSTEM_STATUS", Rows("EQUI_STATUS", "EQUNR", Import(f, "EQUIPMENT")))
                Case "BAPI_GOODSMVT_CREATE"
                    ' No material document number is set on the function. SAP's
                    ' BAPI_GOODSMVT_CREATE exports one, in MATERIALDOCUMENT and MATDOCUMENTYEAR.
                    CreateGoodsMovement(f, session)
                Case "BAPI_TRANSACTION_COMMIT"
                    For Each posting In session
                        posting()
                    Next
                    session.Clear()
                Case "ZBAPI_PI"
                    Dim ret = DirectCast(f.GetStructure("RETURN"), RfcStructure)
                    Dim stock = Rows("STOCK", "MATNR", Import(f, "I_MATERIAL"), "CHARG", Import(f, "I_CHARG")).FirstOrDefault()
                    ret.Fields.Clear()
                    If stock Is Nothing Then
                        ret.SetValue("TYPE", "E")
                        ret.SetValue("MESSAGE", "Material " & Import(f, "I_MATERIAL") & " with batch " & Import(f, "I_CHARG") & " is not in stock.")
                    Else
                        stock("COM_QTY") = Import(f, "I_MENGE")
                        ret.SetValue("MESSAGE", "")
                    End If
            End Select
            Log(destination, f)
        End SyncLock
    End Sub

    ''' <summary>Lowers each ITEM_DATA line's item KOMNG by DLV_QTY, or only fills RETURN when a line does not fit.</summary>
    Private Shared Sub ChangeDelivery(f As RfcFunction)
        Dim ret = Cleared(f, "RETURN")
        Dim delivery = Import(f, "DELIVERY")
        Dim items = Rows("DELIVERY_ITEM", "VBELN", delivery).ToList()
        Dim lines = Table(f, "ITEM_DATA").Rows
        For Each line In lines
            If Not items.Any(Function(i) Text(i("POSNR")) = Text(line.GetValue("DELIV_ITEM"))) Then
                AddRow(ret, "TYPE", "E", "MESSAGE", "Delivery " & delivery & " has no item " & Text(line.GetValue("DELIV_ITEM")) & ".")
            End If
        Next
        If ret.RowCount > 0 Then Return
        For Each line In lines
            Dim item = items.First(Function(i) Text(i("POSNR")) = Text(line.GetValue("DELIV_ITEM")))
            item("KOMNG") = Math.Max(0D, Number(item("KOMNG")) - Number(line.GetValue("DLV_QTY"))).ToString(CultureInfo.InvariantCulture)
        Next
    End Sub

    ''' <summary>
    ''' Fills RETURN for lines of unknown PO items; otherwise leaves the posting in the session, where
    ''' BAPI_TRANSACTION_COMMIT adds each ENTRY_QNT to PO_HISTORY and to the EKES row it names.
    ''' </summary>
    Private Shared Sub CreateGoodsMovement(f As RfcFunction, session As List(Of Action))
        Dim ret = Cleared(f, "RETURN")
        Dim lines = Table(f, "GOODSMVT_ITEM").Rows.Select(Function(l) New With {
            .Po = Text(l.GetValue("PO_NUMBER")), .Item = Text(l.GetValue("PO_ITEM")), .Qty = Number(l.GetValue("ENTRY_QNT")),
            .Delivery = Text(l.GetValue("DELIV_NUMB_TO_SEARCH")), .DeliveryItem = Text(l.GetValue("DELIV_ITEM_TO_SEARCH"))}).ToList()
        For Each line In lines
            If Not Rows("PO_ITEM", "PO_NUMBER", line.Po, "PO_ITEM", line.Item).Any() Then
                AddRow(ret, "TYPE", "E", "MESSAGE", "Purchase order " & line.Po & " has no item " & line.Item & ".")
            End If
        Next
        If ret.RowCount > 0 Then Return
        session.Add(Sub()
                        For Each line In lines
                            Dim history = Rows("PO_HISTORY", "PO_NUMBER", line.Po, "PO_ITEM", line.Item).FirstOrDefault()
                            If history Is Nothing Then
                                history = data.Tables("PO_HISTORY").Rows.Add()
                                history("PO_NUMBER") = line.Po
                                history("PO_ITEM") = line.Item
                                history("DELIV_QTY") = "0"
                            End If
                            Increase(history, "DELIV_QTY", line.Qty)
                            If line.Delivery <> "" Then
                                For Each ekes In Rows("EKES", "VBELN", line.Delivery, "VBELP", line.DeliveryItem)
                                    Increase(ekes, "DABMG", line.Qty)
                                Next
                            End If
                        Next
                    End Sub)
    End Sub

    ''' <summary>The rows of a data table whose columns equal the values given in pairs: column, value, …</summary>
    Private Shared Function Rows(tableName As String, ParamArray columnValues As Object()) As IEnumerable(Of DataRow)
        Return data.Tables(tableName).Rows.Cast(Of DataRow)().Where(
            Function(r) Enumerable.Range(0, columnValues.Length \ 2).All(Function(i) Text(r(CStr(columnValues(2 * i)))) = Text(columnValues(2 * i + 1))))
    End Function

    ''' <summary>Whether a row of the range table takes the value: OPTION BT from low to high, any other equal to low.</summary>
    Private Shared Function InRange(f As RfcFunction, rangeTable As String, low As String, value As Object, Optional high As String = Nothing) As Boolean
        ' SIGN is never read, every OPTION other than BT acts as EQ, and an empty range table
        ' matches nothing. In ABAP selections, SIGN E excludes, options such as CP or GT compare
        ' in their own way, and an empty range lets every value through.
        Return Table(f, rangeTable).Rows.Any(Function(r) If(Text(r.GetValue("OPTION")) = "BT",
            String.CompareOrdinal(Text(value), Text(r.GetValue(low))) >= 0 AndAlso String.CompareOrdinal(Text(value), Text(r.GetValue(high))) <= 0,
            Text(r.GetValue(low)) = Text(value)))
    End Function

    Private Shared Sub Fill(f As RfcFunction, tableName As String, source As IEnumerable(Of DataRow))
        Dim target = Cleared(f, tableName)
        For Each r In source
            Dim row As New RfcStructure()
            For Each column As DataColumn In r.Table.Columns
                row.SetValue(column.ColumnName, Text(r(column)))
            Next
            target.Rows.Add(row)
        Next
    End Sub

    Private Shared Sub AddRow(target As RfcTable, ParamArray fieldValues As String())
        Dim row As New RfcStructure()
        For i = 0 To fieldValues.Length - 1 Step 2
            row.SetValue(fieldValues(i), fieldValues(i + 1))
        Next
        target.Rows.Add(row)
    End Sub

    Private Shared Function Table(f As RfcFunction, name As String) As RfcTable
        Return DirectCast(f.GetTable(name), RfcTable)
    End Function

    Private Shared Function Cleared(f As RfcFunction, name As String) As RfcTable
        Dim target = Table(f, name)
        target.Rows.Clear()
        Return target
    End Function

    Private Shared Function Import(f As RfcFunction, name As String) As String
        Return Text(f.Parameters.GetValue(name))
    End Function

    Private Shared Sub Increase(row As DataRow, column As String, quantity As Decimal)
        row(column) = (Number(row(column)) + quantity).ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Shared Function Text(value As Object) As String
        Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function Number(value As Object) As Decimal
        Return Decimal.Parse(Text(value), NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Log(destination As RfcDestination, f As RfcFunction)
        Dim out As New Text.StringBuilder()
        out.AppendFormat("SAP stand-in [{0} at {1}, client {2}] {3}: {4}", destination.Name, destination.Parameters(RfcConfigParameters.AppServerHost),
                         destination.Parameters(RfcConfigParameters.Client), f.Name, f.Parameters).AppendLine()
        For Each s In f.Structures.Where(Function(p) p.Value.ElementCount > 0)
            out.AppendFormat("  {0}: {1}", s.Key, s.Value).AppendLine()
        Next
        For Each t In f.Tables
            For Each row In t.Value.Rows
                out.AppendFormat("  {0}: {1}", t.Key, row).AppendLine()
            Next
        Next
        Console.Write(out.ToString())
        Console.Out.Flush()
    End Sub
End Class
