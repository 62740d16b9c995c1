Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Service1
    Inherits System.Web.Services.WebService
#Region "Web Methods"

    ''' <summary>
    ''' Each web method builds a new QueryBroker per request and only forwards its arguments and
    ''' result, so no state is kept between calls.
    ''' </summary>
    <WebMethod()> _
     Public Function GetOrder() As DataTable
        Dim oQry As New QueryBroker
        Return oQry.GetOrder()
    End Function
    ''' <summary>
    ''' Rdt is ByRef, so in SOAP it goes in with the request and comes back in the response holding
    ''' whatever table the broker leaves in it, alongside the string result.
    ''' </summary>
    <WebMethod()> _
Public Function SyncOrderItem(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim oQry As New QueryBroker
        Return oQry.SyncOrderItem(dt, Rdt)
    End Function
    <WebMethod()> _
Public Function SyncOrderItemsalesreturn(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim oQry As New QueryBroker
        Return oQry.SyncOrderItemsalesreturn(dt, Rdt)
    End Function

    ''' <summary>
    ''' The four filter strings are passed to the broker unchanged and in this order, so callers
    ''' must send them in the same order.
    ''' </summary>
    <WebMethod()> _
     Public Function GetIPODetails(ByVal PURCH_ORG As String, ByVal Plant As String, ByVal ITEMS_OPEN_FOR_RECEIPT As String, ByVal DOC_TYPE As String) As String
        Dim oQry As New QueryBroker
        Return oQry.GetIPODetails(PURCH_ORG, Plant, ITEMS_OPEN_FOR_RECEIPT, DOC_TYPE)
    End Function

    ''' <summary>
    ''' DOC_TYPE goes to the broker together with the rows in dt; Rdt returns the broker's result
    ''' table.
    ''' </summary>
    <WebMethod()> _
    Public Function SyncPO(ByVal DOC_TYPE As String, ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim oQry As New QueryBroker
        Return oQry.SyncPO(DOC_TYPE, dt, Rdt)
    End Function
    <WebMethod()> _
      Public Function Physical(ByVal dt As DataTable, ByRef Rdt As DataTable) As String
        Dim oQry As New QueryBroker
        Return oQry.Physical(dt, Rdt)
    End Function
    <WebMethod()> _
    Public Function GetSalesReturn() As DataTable
        Dim oQry As New QueryBroker
        Return oQry.GetSalesReturn()
    End Function
#End Region

End Class
