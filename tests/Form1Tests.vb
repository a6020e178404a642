' Starts the sales report stand-in for the tests of a class and ends it by its process id.
Public Class StandIn
    Implements IDisposable
    Public Const Url As String = "http://127.0.0.1:8080/salesreport/vbsalesreportservice.asmx"
    Private ReadOnly id As Integer

    Public Sub New()
        id = Diagnostics.Process.Start("mono", """" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SalesReportService.exe") + """").Id
        ' The client's default endpoint is reached through the stand-in, as http_proxy does for the program.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8080")
        For tries As Integer = 1 To 100
            Try
                Dim probe As New Sockets.TcpClient("127.0.0.1", 8080)
                probe.Close()
                Exit For
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Diagnostics.Process.GetProcessById(id).Kill()
    End Sub
End Class

Public Class Form1Tests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Show raises the form's Load event, and the first test expects the year list and the "Ready"
    ''' status to be set once the form is shown.
    ''' </summary>
    Private Shared Function ShownForm() As Form1
        Dim form As New Form1
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub StartShowsTheYearsWith1997SelectedAndReady()
        Using form As Form1 = ShownForm()
            Assert.Equal(New Object() {"1996", "1997", "1998"}, form.Years.Items.Cast(Of Object)().ToArray())
            Assert.Equal("1997", form.Years.Text)
            Assert.Equal("Ready", form.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetDataFillsTheGridWithTheYearsTotals()
        Using form As Form1 = ShownForm()
            ' Index 2 is "1998" in the list that the first test checks.
            form.Years.SelectedIndex = 2
            form.ButtonGetData.PerformClick()
            Dim table As DataTable = form.Data.DataSource
            ' 1998 in orders.xml: Condiments 190.00 + 110.00, Confections 95.00, Dairy Products 860.00.
            Assert.Equal(New String() {"Condiments 300.00", "Confections 95.00", "Dairy Products 860.00"},
                         table.Rows.Cast(Of DataRow)().Select(Function(row) row(0) + " " + CDec(row(1)).ToString("0.00", Globalization.CultureInfo.InvariantCulture)).ToArray())
            Assert.True(form.Data.Visible)
            Assert.Equal("Sales Report for 1998", form.Title.Text)
            Assert.Equal("Done", form.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetChartShowsTheBitmapAndKeepsTheReplyInImageXml()
        Using form As Form1 = ShownForm()
            ' Deleting the file first means the test reads only what this click writes.
            File.Delete("image.xml")
            ' No year is chosen, so the chart is for the default 1997.
            form.ButtonGetChart.PerformClick()
            Assert.True(form.PictureContainer.Visible)
            Assert.Equal(New Drawing.Size(600, 250), form.PictureContainer.Image.Size)
            Assert.Equal(New mirovo.NorthwindSalesReportWebService().GetSalesReportBarChart(1997), File.ReadAllText("image.xml"))
            Assert.Equal("Done", form.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AsynchronousCallsReturnTheYearsReportAndChart()
        Dim service As New mirovo.NorthwindSalesReportWebService With {.Url = StandIn.Url}
        Dim report As DataSet = service.EndGetSalesReport(service.BeginGetSalesReport(1996, Nothing, Nothing))
        ' 1996 in orders.xml: Dairy Products 168.00 + 174.00, Beverages 288.00, Seafood 77.50.
        Assert.Equal(3, report.Tables(0).Rows.Count)
        ' 168.00 + 174.00 = 342 for Dairy Products. It is row 0 because SalesReport adds a row the
        ' first time it meets a category.
        Assert.Equal(342D, CDec(report.Tables(0).Rows(0)("Sales")))
        Dim chart As String = service.EndGetSalesReportBarChart(service.BeginGetSalesReportBarChart(1996, Nothing, Nothing))
        Assert.StartsWith("<jpeg Size=""", chart)
        ' 1998 has different totals, so its chart has different bytes.
        Assert.NotEqual(service.GetSalesReportBarChart(1998), chart)
    End Sub

    <Theory>
    <InlineData("<png Size=""2"">FFD8</png>")>
    <InlineData("<jpeg Size=""99"">FFD8</jpeg>")>
    Public Sub DecodingGivesNoPictureForAnotherRootOrAnOversizedSize(ByVal reply As String)
        Using form As New Form1
            ' The decoder is a non-public instance method, so the test reaches it by reflection.
            ' One input has another root element, and the other claims a Size of 99 for only two
            ' bytes.
            Dim decode As Reflection.MethodInfo = GetType(Form1).GetMethod("EncodedXmlToBitmap", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.Null(decode.Invoke(form, New Object() {reply}))
        End Using
    End Sub
End Class
