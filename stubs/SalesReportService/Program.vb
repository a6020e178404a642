' Stand-in for the remote Northwind sales report web service, which cannot be had here. It listens
' on port 8080 of this machine and answers the proxy's two SOAP operations, GetSalesReport and
' GetSalesReportBarChart, with each year's sales by category worked out from orders.xml.
Module Program
    Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const ServiceNamespace As String = "xmlnet/vb/0735618011"

    Sub Main()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:8080/")
        listener.Start()
        Console.WriteLine("Sales report stand-in listening on port 8080")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    ' Reads the operation and its theYear from the request's SOAP body and writes the reply.
    Sub Answer(ByVal context As HttpListenerContext)
        Dim request As New XmlDocument
        request.Load(context.Request.InputStream)
        Dim operation As XmlNode = request.DocumentElement.Item("Body", SoapNamespace).FirstChild
        Dim report As DataSet = SalesReport(XmlConvert.ToInt32(operation.Item("theYear", ServiceNamespace).InnerText))

        context.Response.ContentType = "text/xml; charset=utf-8"
        Dim writer As New XmlTextWriter(context.Response.OutputStream, Nothing)
        writer.WriteStartElement("soap", "Envelope", SoapNamespace)
        writer.WriteStartElement("soap", "Body", SoapNamespace)
        writer.WriteStartElement(operation.LocalName + "Response", ServiceNamespace)
        writer.WriteStartElement(operation.LocalName + "Result")
        Select Case operation.LocalName
            Case "GetSalesReport"
                CType(report, Serialization.IXmlSerializable).WriteXml(writer)
            Case "GetSalesReportBarChart"
                writer.WriteString(BarChart(report.Tables(0)))
            Case Else
                Throw New ArgumentException("Unknown operation " + operation.LocalName)
        End Select
        writer.Close()
    End Sub

    ' One row a category that has orders dated in theYear, with the sum of their amounts.
    Function SalesReport(ByVal theYear As Integer) As DataSet
        Dim orders As New DataSet
        orders.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "orders.xml"))
        Dim report As New DataSet("SalesReport")
        Dim totals As DataTable = report.Tables.Add("Sales")
        totals.Columns.Add("CategoryName", GetType(String))
        totals.Columns.Add("Sales", GetType(Decimal))
        totals.PrimaryKey = New DataColumn() {totals.Columns("CategoryName")}
        For Each order As DataRow In orders.Tables(0).Rows
            If XmlConvert.ToDateTime(order("OrderDate"), XmlDateTimeSerializationMode.Unspecified).Year = theYear Then
                Dim total As DataRow = totals.Rows.Find(order("CategoryName"))
                If total Is Nothing Then total = totals.Rows.Add(order("CategoryName"), 0D)
                total("Sales") += XmlConvert.ToDecimal(order("Amount"))
            End If
        Next
        Return report
    End Function

    ' Draws a bar a category, its height in proportion to the total, and returns the JPEG as
    ' <jpeg Size="byte count">hex of its bytes</jpeg>.
    Function BarChart(ByVal totals As DataTable) As String
        Dim chart As New Bitmap(600, 250)
        Dim graphics As Graphics = Graphics.FromImage(chart)
        graphics.Clear(Color.White)
        Dim most As Decimal = 0
        For Each total As DataRow In totals.Rows
            most = Math.Max(most, CDec(total("Sales")))
        Next
        Dim barWidth As Integer = chart.Width \ Math.Max(totals.Rows.Count, 1)
        For i As Integer = 0 To totals.Rows.Count - 1
            Dim height As Integer = CInt(totals.Rows(i)("Sales") / most * 200)
            graphics.FillRectangle(Brushes.SteelBlue, i * barWidth + 10, 210 - height, barWidth - 20, height)
            graphics.DrawString(String.Format("{0}: {1:N2}", totals.Rows(i)("CategoryName"), totals.Rows(i)("Sales")),
                                SystemFonts.DefaultFont, Brushes.Black, i * barWidth + 10, 220)
        Next
        graphics.Dispose()

        Dim jpeg As New MemoryStream
        chart.Save(jpeg, Imaging.ImageFormat.Jpeg)
        Dim text As New StringWriter
        Dim writer As New XmlTextWriter(text)
        writer.WriteStartElement("jpeg")
        writer.WriteAttributeString("Size", jpeg.Length.ToString())
        writer.WriteBinHex(jpeg.ToArray(), 0, CInt(jpeg.Length))
        writer.Close()
        Return text.ToString()
    End Function
End Module
