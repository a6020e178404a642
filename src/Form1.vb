Imports System.IO
Imports System.Xml

Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Years.Items.Add("1996")
        Years.Items.Add("1997")
        Years.Items.Add("1998")
        ' Index 1 selects "1997". Years is a DropDownList, so its text is always one of these
        ' numbers and the conversions below cannot fail.
        Years.SelectedIndex = 1

        ' The grid takes the picture box's size and anchors, so both views fill the same area and
        ' resize together.
        Data.Size = PictureContainer.Size
        Data.Anchor = PictureContainer.Anchor

        UpdateStatus("Ready")
    End Sub

    Private Sub ButtonGetData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGetData.Click
        Dim theYear As Int32 = Convert.ToInt32(Years.Text)

        UpdateStatus("Connecting to the service...")

        Dim WebSvc As New mirovo.NorthwindSalesReportWebService

        UpdateStatus("Downloading data...")

        Dim reportData As DataSet = WebSvc.GetSalesReport(theYear)
        PictureContainer.Visible = False

        Data.Visible = True
        ' Only the first table of the reply is shown.
        Data.DataSource = reportData.Tables(0)

        Title.Text = "Sales Report for " + theYear.ToString()
        UpdateStatus("Done")
    End Sub

    Private Sub ButtonGetChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGetChart.Click
        Dim theYear As Int32 = Convert.ToInt32(Years.Text)

        UpdateStatus("Connecting to the service...")

        Dim WebSvc As New mirovo.NorthwindSalesReportWebService

        UpdateStatus("Downloading image...")

        Dim encImage As String = WebSvc.GetSalesReportBarChart(theYear)   ' Get image as string

        ' Write received xml to file
        Dim sw As StreamWriter = New StreamWriter("image.xml")
        ' The relative path puts the file in the working directory, and each chart request
        ' overwrites it.
        sw.Write(encImage)
        sw.Close()

        UpdateStatus("Decoding image...")

        ' Decode image string into Bitmap
        Dim bitImage As Bitmap = EncodedXmlToBitmap(encImage)

        Data.Visible = False
        PictureContainer.Visible = True
        PictureContainer.SizeMode = PictureBoxSizeMode.StretchImage
        ' The chart it replaces is disposed, so its graphics handles are freed at once.
        If Not (PictureContainer.Image Is Nothing) Then PictureContainer.Image.Dispose()
        PictureContainer.Image = bitImage
        Title.Text = "Sales Report for " + theYear.ToString()
        UpdateStatus("Done")
    End Sub

    Private Function EncodedXmlToBitmap(ByVal encImage As [String]) As Bitmap
        Dim returnImage As Bitmap = Nothing

        Dim ImageReader As New StringReader(encImage)
        Dim _XmlReader As New XmlTextReader(ImageReader)
        ' No resolver is set, so no external DTD or entity named in the reply is fetched while
        ' parsing.
        _XmlReader.XmlResolver = Nothing

        _XmlReader.Read()
        ' Read lands on the first node, which may be an XML declaration or whitespace;
        ' MoveToContent skips ahead to the root element.
        _XmlReader.MoveToContent()

        ' Read from xml into memory stream

        If _XmlReader.LocalName = "jpeg" Then
            ' The root element must carry a numeric Size attribute giving the byte count, or this
            ' line throws before any decoding.
            Dim imageLength As Int32 = Convert.ToInt32(_XmlReader.Item("Size").ToString())
            ' Each byte takes two hex characters, so the size cannot exceed half the reply length
            If imageLength >= 0 AndAlso imageLength <= encImage.Length \ 2 Then
                Dim binContents(imageLength) As [Byte]
                ' Hex text decodes two characters per byte, so "0A1B" yields 2 bytes.
                _XmlReader.ReadBinHex(binContents, 0, imageLength)
                Dim memStream As New MemoryStream
                memStream.Write(binContents, 0, binContents.Length)
                ' Back to the start, where the bitmap begins reading.
                memStream.Position = 0

                ' Create bitmap
                returnImage = New Bitmap(memStream)
                ' memStream stays open: the bitmap reads from it for as long as it lives.
            End If
        End If
        _XmlReader.Close()
        ' Returns Nothing when the root is not jpeg or the size check fails; the picture box then
        ' shows no image.
        Return returnImage
    End Function

    Private Sub UpdateStatus(ByVal msg As [String])
        Status.Text = msg
    End Sub

End Class
