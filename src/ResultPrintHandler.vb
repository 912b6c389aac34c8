''' <summary>
''' Prints the radiology results of one or more bills as a PDF with PDFFooter as page event:
''' ResultPrint.axd?bmcslno=B1[,B2...]&amp;ltcode=NAME[&amp;index=T][&amp;treeView=Y]
''' </summary>
Public Class ResultPrintHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim bills As String() = context.Request("bmcslno").Split(","c)
        Dim printData As DataTable = New RadiologyBLL().GetPrintData(bills)
        context.Items("PrintData") = printData
        Dim footer As PDFFooter
        ' Only the bills table print looks the bill up from the session at each page start.
        Dim perBill As Boolean = False
        If context.Request("index") = "T" Then
            footer = New PDFFooter("T")
        ElseIf bills.Length = 1 Then
            footer = New PDFFooter(bills(0), context.Request("ltcode"))
        Else
            footer = New PDFFooter(printData)
            perBill = True
        End If
        context.Session.Remove("CurBmcSlno")

        Dim output As New MemoryStream()
        ' The bottom margin holds the footer, which PDFFooter draws below document.Bottom.
        Dim document As New Document(PageSize.A4, 36, 36, 36, 130)
        Dim writer As PdfWriter = PdfWriter.GetInstance(document, output)
        writer.PageEvent = footer
        Dim lastBill As String = Nothing
        For Each row As DataRow In printData.Rows
            If perBill AndAlso row("Bmcslno") <> lastBill Then
                context.Session("CurBmcSlno") = row("Bmcslno")
            End If
            If lastBill Is Nothing Then
                document.Open()
            ElseIf row("Bmcslno") = lastBill Then
                footer.newPage(document, row("Status"))
            Else
                document.NewPage()
            End If
            document.Add(New Paragraph(row("Result").ToString()))
            lastBill = row("Bmcslno")
        Next
        document.Close()

        context.Response.ContentType = "application/pdf"
        context.Response.BinaryWrite(output.ToArray())
    End Sub
End Class
