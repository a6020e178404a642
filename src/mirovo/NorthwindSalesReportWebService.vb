' A SOAP client for a sales report service, with two operations that each take a year and return
' either a DataSet or a string. Each operation has a blocking form and a Begin/End pair, and each
' End call must be given the IAsyncResult that its matching Begin call returned. Every method
' sends the year as the only element of an argument array. The base class posts that array to the
' Url set in the constructor and returns the reply parts as an object array.
Option Strict Off
Option Explicit On 

Namespace mirovo
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Northwind Sales Report Web ServiceSoap", [Namespace]:="xmlnet/vb/0735618011")>  _
    Public Class NorthwindSalesReportWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '<remarks/>
        Public Sub New()
            MyBase.New
            ' Each new instance starts with this endpoint, and callers can reassign Url before
            ' invoking to reach another one.
            Me.Url = "http://salesreports.example/salesreport/vbsalesreportservice.asmx"
        End Sub
        
        '<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("xmlnet/vb/0735618011/GetSalesReport", RequestNamespace:="xmlnet/vb/0735618011", ResponseNamespace:="xmlnet/vb/0735618011", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSalesReport(ByVal theYear As Integer) As System.Data.DataSet
            ' The name string must match this method's own name, because the base class uses it to
            ' find the SOAP settings in the attribute above.
            Dim results() As Object = Me.Invoke("GetSalesReport", New Object() {theYear})
            ' Element zero holds the return value, and the CType conversion throws if the reply is
            ' some other type.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '<remarks/>
        Public Function BeginGetSalesReport(ByVal theYear As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This returns at once, and the reply is collected later by EndGetSalesReport.
            Return Me.BeginInvoke("GetSalesReport", New Object() {theYear}, callback, asyncState)
        End Function
        
        '<remarks/>
        Public Function EndGetSalesReport(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("xmlnet/vb/0735618011/GetSalesReportBarChart", RequestNamespace:="xmlnet/vb/0735618011", ResponseNamespace:="xmlnet/vb/0735618011", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSalesReportBarChart(ByVal theYear As Integer) As String
            Dim results() As Object = Me.Invoke("GetSalesReportBarChart", New Object() {theYear})
            Return CType(results(0),String)
        End Function
        
        '<remarks/>
        Public Function BeginGetSalesReportBarChart(ByVal theYear As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetSalesReportBarChart", New Object() {theYear}, callback, asyncState)
        End Function
        
        '<remarks/>
        Public Function EndGetSalesReportBarChart(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits until the call completes and rethrows any failure that happened
            ' during it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
