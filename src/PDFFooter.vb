' Page events for iTextSharp that put an HTML header at the top and an HTML footer with page
' numbering at the bottom of each page of a radiology print. Each header or footer is read from an
' HTML file in the site's Radiology/html folder. Its bracketed placeholders are filled from
' hospital, patient, session and configuration data, and HTMLWorker then parses the text into PDF
' elements. OnOpenDocument must run first, because it creates the font, direct content and shared
' template that OnEndPage and OnCloseDocument draw with. Fields carry state between events:
' newPage sets a flag and a watermark code for the next OnStartPage, OnStartPage and OnEndPage
' count pages, and OnCloseDocument writes the final count into the shared template. Every handler
' reads HttpContext.Current, so the class works only while a web request is being served.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.html.simpleparser
Imports System.Text
Imports System.web
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Public Class PDFFooter
    Inherits PdfPageEventHelper
    ''' <summary>
    ''' Incremented once per OnEndPage, so it is the running page number printed in the footer's
    ''' [Page] placeholder and in the "Page N of" text.
    ''' </summary>
    Private pagecount As Integer = 0
    ''' <summary>
    ''' Incremented once per OnStartPage; OnCloseDocument compares it with pagecount to choose which
    ''' total to print.
    ''' </summary>
    Private TotPagno As Integer = 0
    ''' <summary>
    ''' Font, page canvas and 50x50 template are all created in OnOpenDocument; OnEndPage and
    ''' OnCloseDocument use them without checking, so they depend on that call having succeeded.
    ''' </summary>
    Private bf As BaseFont
    Private template As PdfTemplate
    Private cb As PdfContentByte
    ''' <summary>
    ''' When True, the next OnStartPage draws the short Header.html without patient details;
    ''' OnStartPage clears it after each page.
    ''' </summary>
    Protected myNewPage As Boolean = False
    ''' <summary>
    ''' Key of the bill whose patient details fill the single header; the session value read in
    ''' OnStartPage overwrites it whenever that value is present.
    ''' </summary>
    Private pbmcslno As String = ""
    ''' <summary>
    ''' Text for the footer's [TechnicianName] placeholder; stays empty unless the two-argument
    ''' constructor is used.
    ''' </summary>
    Private pltcode As String = ""
    ''' <summary>
    ''' "F" (the default) fills the footer notes from the database and prints one shared page total
    ''' at close; "T" forces the short header on every page and gives each page a template with its
    ''' own number.
    ''' </summary>
    Private Index As String = "F"
    ''' <summary>
    ''' Only the DataTable constructor fills this; OnStartPage looks up the session's key in its
    ''' BMCSLNO column.
    ''' </summary>
    Private dtBill As New DataTable
    ''' <summary>
    ''' Keys already confirmed against dtBill, so each key is looked up there only once.
    ''' </summary>
    Private Bmcslnos As New ArrayList
    ''' <summary>
    ''' Watermark code set by newPage; it stays in force for every later page until newPage is
    ''' called again.
    ''' </summary>
    Dim sPriliminary As String = ""
    Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Supplies the bill key used for the patient header and the technician text used in the
    ''' footer.
    ''' </summary>
    Sub New(ByVal bmcslno As String, ByVal ltcode As String)
        MyBase.new()
        pltcode = ltcode
        pbmcslno = bmcslno
    End Sub

    ''' <summary>
    ''' Supplies the bill table that OnStartPage searches for the session's current key.
    ''' </summary>
    Sub New(ByVal dtbmcslno As DataTable)
        MyBase.new()
        dtBill = dtbmcslno
    End Sub

    ''' <summary>
    ''' Chooses the header and footer mode; see Index for the accepted values.
    ''' </summary>
    Sub New(ByVal ind As String)
        MyBase.new()
        Index = ind
    End Sub

    ''' <summary>
    ''' Open Document to Set Footer information in PDF
    ''' </summary>
    Public Overrides Sub OnOpenDocument(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnOpenDocument(writer, document)
        Try
            ' Helvetica with CP1252, not embedded; used for the page-number text and the total
            ' template. A DocumentException or IOException is swallowed, which leaves bf, cb and
            ' template unset.
            bf = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            cb = writer.DirectContent
            ' One template, reserved at 50 by 50 points, is placed on every page in "F" mode and
            ' filled only at close, so every page shows the same final number.
            template = cb.CreateTemplate(50, 50)
            Return
        Catch de As iTextSharp.text.DocumentException
        Catch ioe As System.IO.IOException
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Start page to setHeader information in PDF
    ''' </summary>
    Public Overrides Sub OnStartPage(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnStartPage(writer, document)
        Dim _FileData As String = ""
        If Index = "T" Then
            myNewPage = True
        End If
        ' When the session holds a current bill key, the first sighting reads it back from dtBill,
        ' which needs at least one matching row or the (0) index throws. Later pages reuse the
        ' session value directly.
        If Not IsNothing(HttpContext.Current.Session("CurBmcSlno")) Then
            If Not Bmcslnos.Contains((HttpContext.Current.Session("CurBmcSlno"))) Then
                pbmcslno = dtBill.Select("[BMCSLNO]='" & HttpContext.Current.Session("CurBmcSlno") & "'", "")(0)("BMCSLNO")
                Bmcslnos.Add(pbmcslno)
            Else
                pbmcslno = HttpContext.Current.Session("CurBmcSlno")
            End If
        End If
        ' The full header with patient details is used unless newPage or Index "T" asked for the
        ' short one.
        If Not myNewPage Then


            Dim HtmlDirPath As String = ""
            HtmlDirPath = HttpContext.Current.Server.MapPath("~") & "/Radiology/html/"

            Dim _Fi_ConFile As New FileInfo(HtmlDirPath & "SingleHeader.html")
            Dim _Dr_ConFile As StreamReader = _Fi_ConFile.OpenText()
            ' The template is HTML-decoded so that entity-encoded markup becomes real tags before
            ' HTMLWorker parses it.
            _FileData = HttpContext.Current.Server.HtmlDecode(_Dr_ConFile.ReadToEnd())
            _Dr_ConFile.Close()
            ' Relative image links are rewritten to physical paths under the site root, so the
            ' parser can load the images from disk.
            _FileData = _FileData.Replace("../Img/", HttpContext.Current.Server.MapPath("~") & "/Radiology/Img/")
            HospitalInformationIncReport(_FileData)
            PatientInformationIncReport(pbmcslno, _FileData)
        Else
            Dim HtmlDirPath As String = ""
            HtmlDirPath = HttpContext.Current.Server.MapPath("~") & "/Radiology/html/"

            Dim _Fi_ConFile As New FileInfo(HtmlDirPath & "Header.html")
            Dim _Dr_ConFile As StreamReader = _Fi_ConFile.OpenText()
            _FileData = HttpContext.Current.Server.HtmlDecode(_Dr_ConFile.ReadToEnd())
            _Dr_ConFile.Close()
            _FileData = _FileData.Replace("../Img/", HttpContext.Current.Server.MapPath("~") & "/Radiology/Img/")
            ' The short header fills only the hospital placeholders; patient placeholders are left
            ' as they are in that file.
            HospitalInformationIncReport(_FileData)
        End If
        ' The flag is cleared so that only the single page started by newPage gets the short
        ' header; in "T" mode it is set again at the next page start.
        myNewPage = False


        Dim litHeader As New Literal()
        litHeader.Text = _FileData
        Dim sb As New System.Text.StringBuilder()
        Dim sw As New StringWriter(sb)
        Dim hw As New HtmlTextWriter(sw)

        ' Rendering the Literal writes its Text into sb, so the reader receives the filled header
        ' markup.
        litHeader.RenderControl(hw)

        Dim reader As New StringReader(sb.ToString())

        ' "F", "Y" and "P" map to Final, Preliminary and Provisional; any other non-empty code
        ' leaves the label empty.
        If sPriliminary <> "" Then
            Dim sAddtext As String = ""
            If sPriliminary = "F" Then
                sAddtext = "Final Result"
            ElseIf sPriliminary = "Y" Then
                sAddtext = "Preliminary Result"
            ElseIf sPriliminary = "P" Then
                sAddtext = "Provisional Result"
            End If


            ' Drawn at 80 points and turned 45 degrees, centred on the fixed point (300, 400)
            ' whatever the page size.
            Dim xFontSize As Single = 80
            Dim xRotation As Single = 45
            Dim myX As Single = 300
            Dim myY As Single = 400
            Try
                ' DirectContentUnder paints beneath the page's normal content, so the body text
                ' stays readable over the grey label. Any drawing error is swallowed, and the page
                ' then has no watermark.
                Dim cbWatermark As PdfContentByte = writer.DirectContentUnder
                Dim bfWatermark As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.EMBEDDED)
                cbWatermark.BeginText()
                cbWatermark.SetColorFill(BaseColor.LightGray)
                cbWatermark.SetFontAndSize(bfWatermark, xFontSize)
                cbWatermark.ShowTextAligned(Element.ALIGN_CENTER, sAddtext, myX, myY, xRotation)
                cbWatermark.EndText()
            Catch ex As Exception

            End Try


        End If

        Dim htmlPTable As New PdfPTable(1)
        Dim htmlPdfCell As New PdfPCell()
        htmlPTable.WidthPercentage = 100
        htmlPdfCell.Border = 0

        ' An HTMLWorker built on the document adds the parsed elements straight into the document
        ' flow at the top of the new page, so the header pushes the body content down.
        Dim hparser As New iTextSharp.text.html.simpleparser.HTMLWorker(document)
        hparser.Parse(reader)
        TotPagno = TotPagno + 1

    End Sub

    ''' <summary>
    ''' Write page information in PDF
    ''' </summary>
    Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnEndPage(writer, document)
        pagecount += 1
        Dim _FileData As String = ""
        MyBase.OnEndPage(writer, document)
        Dim showPageNumber As Integer = 0
        ' A missing RadiologyPrintShowPageNo setting shows page numbers; when it is present, only
        ' "1" shows them and any other value hides them.
        Dim showpageno As String = System.Configuration.ConfigurationManager.AppSettings("RadiologyPrintShowPageNo")
        If Not IsNothing(showpageno) Then
            If showpageno = "1" Then
                showPageNumber = 1
            Else
                showPageNumber = 0
            End If
        Else
            showPageNumber = 1
        End If


        Dim HtmlDirPath As String = ""
        HtmlDirPath = HttpContext.Current.Server.MapPath("~") & "/Radiology/html/"

        ' The footer template is read and decoded on every page, like the header in OnStartPage.
        Dim _Fi_ConFile As New FileInfo(HtmlDirPath & "Footer.html")
        Dim _Dr_ConFile As StreamReader = _Fi_ConFile.OpenText()
        _FileData = HttpContext.Current.Server.HtmlDecode(_Dr_ConFile.ReadToEnd())
        _Dr_ConFile.Close()

        Dim tmpImagePath As String = HttpContext.Current.Server.MapPath("~") & "/Radiology/Img/"
        _FileData = _FileData.Replace("../Img/", HttpContext.Current.Server.MapPath("~") & "/Radiology/Img/")

        ' pagecount already includes this page, so on the third page [Page] becomes "3".
        _FileData = _FileData.Replace("[Page]", pagecount)

        _FileData = _FileData.Replace("[MedicalTranscriptionist]", " ")

        _FileData = _FileData.Replace("[TechnicianName]", pltcode)
        ' In "F" mode the notes come from the database for the session's HoCode. If no row comes
        ' back, the [DeliveryRemarks] and [FooterNotes] placeholders stay in the text as they are.
        If Index = "F" Then
            Dim oltblobj As New LabResultBLL
            Dim dtNotes As DataTable = oltblobj.GetDeliveryRemarksFooterNotes(HttpContext.Current.Session("HoCode"))
            If Not IsNothing(dtNotes) AndAlso dtNotes.Rows.Count > 0 Then
                ' A DBNull column is replaced by a single space, so the placeholder text is always
                ' removed from the footer.
                _FileData = _FileData.Replace("[DeliveryRemarks]", IIf(Not IsDBNull(dtNotes.Rows(0)("MHC_RESDELIVERYREMARK")), dtNotes.Rows(0)("MHC_RESDELIVERYREMARK"), " "))
                _FileData = _FileData.Replace("[FooterNotes]", IIf(Not IsDBNull(dtNotes.Rows(0)("MHC_LABRESULTFOOTER")), dtNotes.Rows(0)("MHC_LABRESULTFOOTER"), " "))
            End If
        Else
            _FileData = _FileData.Replace("[DeliveryRemarks]", " ")
            _FileData = _FileData.Replace("[FooterNotes]", " ")
            Dim sJCIimagePath As String = tmpImagePath & "JCI.jpg"

        End If
        Dim DtUserProfile As DataTable = New UserProfileBLL().GetDatatable("")

        Dim PrintedBy As String = ""
        If Not IsNothing(DtUserProfile) Then
            ' Session("UserCode") must be set, because ToString is called on it; an unknown code
            ' leaves PrintedBy empty.
            Dim SubRow() As DataRow = DtUserProfile.Select("[UserCode]='" & HttpContext.Current.Session("UserCode").ToString() & "'")
            If SubRow.Count > 0 Then
                PrintedBy = SubRow(0)("UserName")
            Else
                PrintedBy = ""
            End If
        Else
            PrintedBy = ""
        End If
        _FileData = _FileData.Replace("[PrintedBy]", PrintedBy)
        _FileData = _FileData.Replace("[PrintedTime]", New GenFunction().GetDateString(DateTime.Now, "dd/MM/yyyy hh:mm tt"))

        Dim litHeader As New Literal()
        litHeader.Text = _FileData
        Dim stringWriter As New StringWriter()
        Dim hw As New HtmlTextWriter(stringWriter)
        litHeader.RenderControl(hw)

        Dim reader As New StringReader(stringWriter.ToString())

        Dim htmlPTable As New PdfPTable(1)
        Dim htmlPdfCell As New PdfPCell()
        ' The table spans the content width between the left and right margins.
        htmlPTable.TotalWidth = document.Right - document.Left
        htmlPdfCell.Border = 0
        ' ParseToList returns the elements without adding them to the document, so the footer
        ' never enters the page flow; it goes into a single borderless cell instead.
        Dim htmlarraylist As List(Of IElement) = HTMLWorker.ParseToList(reader, Nothing)
        For Each htmlElement As Object In htmlarraylist
            htmlPdfCell.AddElement(htmlElement)
        Next
        htmlPTable.AddCell(htmlPdfCell)
        ' Rows 0 through -1 means all rows, and the y coordinate is the table's top edge, so the
        ' footer hangs down from the bottom margin line into the margin area.
        htmlPTable.WriteSelectedRows(0, -1, document.Left, document.Bottom, writer.DirectContent)


        Dim iPageNumber As String = "Page " & pagecount & " of "
        ' The width of "Page N of " is measured so the total template can be placed just after it.
        Dim len As Single = bf.GetWidthPoint(iPageNumber, 10)
        Dim pageSize As Rectangle = document.PageSize
        cb.SetRGBColorFill(0, 0, 0)
        cb.BeginText()
        cb.SetFontAndSize(bf, 11)
        cb.SetTextMatrix(pageSize.GetLeft(40), pageSize.GetBottom(10))
        If showPageNumber = 1 Then
            ' The text is centred 75 points in from the right edge and 10 points above the bottom
            ' edge.
            cb.ShowTextAligned(PdfContentByte.ALIGN_CENTER, iPageNumber, pageSize.GetRight(75), pageSize.GetBottom(10), 0)
        End If
        cb.EndText()
        If Index = "T" Then
            ' Each page gets a template of its own, so it shows only its own number.
            template = cb.CreateTemplate(50, 50)
            template.BeginText()
            template.SetFontAndSize(bf, 11)
            template.SetTextMatrix(0, 0)
            template.ShowText(" " & Convert.ToString(writer.PageNumber))
            template.EndText()
        End If

        ' The template goes at the right edge minus 5 minus the measured width; on a
        ' 595-point-wide page with len 40, that is x = 550.
        If showPageNumber = 1 Then
            cb.AddTemplate(template, pageSize.GetRight(5) - len, pageSize.GetBottom(10))
        End If
    End Sub


    ''' <summary>
    ''' Close document to set footer in PDF
    ''' </summary>
    Public Overrides Sub OnCloseDocument(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnCloseDocument(writer, document)
        ' Only "F" mode fills the shared template here; in "T" mode each page's template was
        ' already filled in OnEndPage.
        If Index = "F" Then
            template.BeginText()
            template.SetFontAndSize(bf, 11)
            template.SetTextMatrix(0, 0)
            ' When more pages were started than ended, pagecount is printed; for example, TotPagno
            ' 4 and pagecount 3 prints " 3". Otherwise the total is writer.PageNumber minus
            ' pagecount.
            If TotPagno > pagecount Then
                template.ShowText(" " & Convert.ToString(pagecount))
            Else
                template.ShowText(" " & Convert.ToString(writer.PageNumber - pagecount))
            End If
            template.EndText()
        End If
    End Sub

    ''' <summary>
    ''' Set Noheader Information in PDF
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String) As Boolean
        ' Fills [HospitalName] and [Address] from the first row of the hospital table, which must
        ' have at least one row.
        Dim DTORadOperate As New OpConsultDto
        Dim RadOperate As New OpConsultBLL
        Dim dtHo As New DataTable
        'Declare Function for Hospital table
        Dim BLLHospital As New HospitalBLL
        dtHo = BLLHospital.RetrieveAsDt()
        Dim BLLPatient As New PatientBLL
        Dim dtPat As New DataTable
        Dim Hosaddr As String = ""
        Dim curgender As String = ""
        ' The hospital name is inserted without a DBNull check, unlike the address columns below.
        _FileData = _FileData.Replace("[HospitalName]", dtHo.Rows(0)("HospitalName"))

        ' Each non-null address line is appended after "<br/> " when text already exists. For
        ' example, Address1 "A", Address2 null and Address3 "C" give "A<br/> C".
        If Not IsDBNull(dtHo.Rows(0)("HospitalAddress1")) Then
            Hosaddr = dtHo.Rows(0)("HospitalAddress1")
        End If
        If Not IsDBNull(dtHo.Rows(0)("HospitalAddress2")) Then
            If (Hosaddr.Trim.Length > 0) Then
                Hosaddr = Hosaddr & "<br/> " & dtHo.Rows(0)("HospitalAddress2")
            Else
                Hosaddr = dtHo.Rows(0)("HospitalAddress2")
            End If
        End If
        If Not IsDBNull(dtHo.Rows(0)("HospitalAddress3")) Then
            If (Hosaddr.Trim.Length > 0) Then
                Hosaddr = Hosaddr & "<br/> " & dtHo.Rows(0)("HospitalAddress3")
            Else
                Hosaddr = dtHo.Rows(0)("HospitalAddress3")
            End If
        End If
        If Not IsDBNull(dtHo.Rows(0)("HospitalAddress4")) Then
            If (Hosaddr.Trim.Length > 0) Then
                Hosaddr = Hosaddr & "<br/> " & dtHo.Rows(0)("HospitalAddress4")
            Else
                Hosaddr = dtHo.Rows(0)("HospitalAddress4")
            End If
        End If
        ' When the address is empty, the phone text starts with a bare "<br/>Phone: "; otherwise
        ' "Phone : " goes on a new line after the address.
        If Not IsDBNull(dtHo.Rows(0)("HospitalPhone")) Then
            If (Hosaddr.Trim.Length > 0) Then
                Hosaddr = Hosaddr & "<br/>Phone : " & dtHo.Rows(0)("HospitalPhone")
            Else
                Hosaddr = "<br/>Phone: " & dtHo.Rows(0)("HospitalPhone")
            End If
        End If
        If Not IsDBNull(dtHo.Rows(0)("HospitalEmail")) Then
            If (Hosaddr.Trim.Length > 0) Then
                Hosaddr = Hosaddr & "<br/> Email : " & dtHo.Rows(0)("HospitalEmail")
            Else
                Hosaddr = "Email : " & dtHo.Rows(0)("HospitalEmail")
            End If
        End If
        _FileData = _FileData.Replace("[Address]", Hosaddr)
        ' Every path that reaches the end returns True; the callers ignore the result.
        Return True
    End Function

    ''' <summary>
    ''' Fills the patient and bill placeholders for one bill key. It uses the rows that a caller put
    ''' in HttpContext.Current.Items("PrintData") earlier in the same request, plus the rows
    ''' returned by GetPatientInfoInPrint.
    ''' </summary>
    Private Sub PatientInformationIncReport(ByVal bmcslno As String, ByRef _FileData As String)
        Dim GenFn As New GenFunction
        Dim curgender As String = ""
        Dim curage As String = ""
        Dim bmno As String = ""
        Dim dtResult As DataTable
        Dim dt As DataTable = CType(HttpContext.Current.Items("PrintData"), DataTable)

        ' CopyToDataTable throws when no row matches the key, and this happens before the Try, so
        ' the exception reaches OnStartPage.
        Dim dtPage As DataTable = dt.Select("[Bmcslno] = '" & bmcslno & "'").CopyToDataTable

        Dim delimiterVarible As Char() = New Char(0) {}
        delimiterVarible(0) = ","
        Dim pdcode As String = ""
        Dim Test1 As String = ""
        Dim pdcodewhere As String = ""
        Dim patientName As String = ""
        Dim strage As String = ""
        ' Builds a quoted, comma-separated list: rows with pdcode A and B give "'A','B',", and the
        ' trailing comma is trimmed below.
        For i = 0 To dtPage.Rows.Count - 1
            pdcode += "'" & dtPage.Rows(i)("pdcode").ToString() & "',"
        Next
        pdcode = pdcode.TrimEnd(delimiterVarible)
        pdcodewhere = Test1.TrimEnd(delimiterVarible)
        ' bmno and bmccnt come from the first matching row only; a DBNull bmno becomes an empty
        ' string.
        If IsDBNull(dtPage.Rows(0)("bmno")) Then
            bmno = ""
        Else
            bmno = dtPage.Rows(0)("bmno").ToString.Trim()
        End If

        Dim BllPatObj As New RadiologyBLL
        dtResult = BllPatObj.GetPatientInfoInPrint(bmcslno, dtPage.Rows(0)("bmccnt"), bmno, pdcode)

        Try
            If Not IsNothing(dtResult) AndAlso dtResult.Rows.Count > 0 Then
                ' String.Replace changes every occurrence and the placeholder is then gone, so the
                ' first result row settles each placeholder and later rows find nothing left to
                ' replace.
                For i As Integer = 0 To dtResult.Rows.Count - 1
                    _FileData = _FileData.Replace("[PatientNo]", If(IsDBNull(dtResult.Rows(i)("PT_NO")), " ", dtResult.Rows(i)("PT_NO")))
                    _FileData = _FileData.Replace("[InvoiceNo]", dtResult.Rows(i)("BM_NO"))
                    patientName = If(Not IsDBNull(dtResult.Rows(i)("sac_alias") + ". " + dtResult.Rows(i)("PTC_NAME")), dtResult.Rows(i)("sac_alias") + ". " + dtResult.Rows(i)("PTC_NAME"), "")
                    ' A doubled dot is collapsed and the name is put in proper case: "Mr." + ". "
                    ' + "ABC DEF" gives "Mr.. ABC DEF", which becomes "Mr. Abc Def".
                    _FileData = _FileData.Replace("[Name]", StrConv(patientName.Replace("..", "."), VbStrConv.ProperCase))

                    If Not IsDBNull(dtResult.Rows(i)("PTC_SEX")) Then

                        ' Only "F" and "M" are mapped; any other code leaves the gender part
                        ' empty.
                        Select Case dtResult.Rows(i)("PTC_SEX")
                            Case "F"
                                curgender = "Female"
                            Case "M"
                                curgender = "Male"
                        End Select
                    End If
                    Dim gintmonthage As Integer = 0
                    Dim gintdayage As Integer = 0
                    Dim gintyearage As Integer = 0
                    ' Age parts are read from row 0 and added only when above zero: 5 years, 0
                    ' months and 3 days give "5Y 3D ", and [GenderAge] becomes "Male / 5Y 3D ".
                    If Not IsDBNull(dtResult.Rows(0)("PTN_YEARAGE")) AndAlso dtResult.Rows(0)("PTN_YEARAGE") > 0 Then
                        If strage <> "" Then
                            strage = strage & ""
                        End If
                        strage = strage + dtResult.Rows(0)("PTN_YEARAGE").ToString + "Y "
                    End If
                    If Not IsDBNull(dtResult.Rows(0)("PTN_MONTHAGE")) AndAlso dtResult.Rows(0)("PTN_MONTHAGE") > 0 Then
                        If strage <> "" Then
                            strage = strage & ""
                        End If
                        strage = strage + dtResult.Rows(0)("PTN_MONTHAGE").ToString + "M "
                    End If
                    If Not IsDBNull(dtResult.Rows(0)("PTN_DAYAGE")) AndAlso dtResult.Rows(0)("PTN_DAYAGE") > 0 Then
                        If strage <> "" Then
                            strage = strage & ""
                        End If
                        strage = strage + dtResult.Rows(0)("PTN_DAYAGE").ToString + "D "
                    End If
                    _FileData = _FileData.Replace("[GenderAge]", curgender + " / " + strage)
                    ' When the request's treeView parameter is "Y", the else branch blanks the
                    ' reference, result, admission, order and invoice-date fields instead of
                    ' filling them.
                    If HttpContext.Current.Request("treeView") <> "Y" Then
                        _FileData = _FileData.Replace("[InvoiceDate]", GenFn.GetDateString(dtResult.Rows(i)("BMD_DATE"), "dd/MM/yyyy hh:mm:ss tt"))
                        ' This replaces every [colon] marker, including the one beside the doctor
                        ' label, so the hospital column alone decides every colon and the doctor
                        ' branch's own colon call finds none left.
                        If Not IsDBNull(dtResult.Rows(0)("RHC_DESC")) Then
                            _FileData = _FileData.Replace("[lblReferenceHos]", "Ref Hospital")
                            _FileData = _FileData.Replace("[RefHosp]", dtResult.Rows(i)("RHC_DESC").ToString())
                            _FileData = _FileData.Replace("[colon]", ":")
                        Else
                            _FileData = _FileData.Replace("[lblReferenceHos]", "")
                            _FileData = _FileData.Replace("[RefHosp]", "")
                            _FileData = _FileData.Replace("[colon]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(0)("refDOC_NAME")) Then
                            _FileData = _FileData.Replace("[lblReferenceDr]", "Ref Doctor")
                            _FileData = _FileData.Replace("[RefDr]", dtResult.Rows(i)("refDOC_NAME").ToString())
                            _FileData = _FileData.Replace("[colon]", ":")
                        Else
                            _FileData = _FileData.Replace("[lblReferenceDr]", "")
                            _FileData = _FileData.Replace("[RefDr]", "")
                            _FileData = _FileData.Replace("[colon]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(i)("DOC_NAME")) Then
                            _FileData = _FileData.Replace("[RefBy]", dtResult.Rows(i)("DOC_NAME"))
                        Else
                            _FileData = _FileData.Replace("[RefBy]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(i)("RSLTEDT")) Then
                            _FileData = _FileData.Replace("[ResultReady]", GenFn.GetDateString(dtResult.Rows(i)("RSLTEDT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultReady]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(i)("RSLTCKT")) Then
                            _FileData = _FileData.Replace("[ResultVerified]", GenFn.GetDateString(dtResult.Rows(i)("RSLTCKT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultVerified]", "")
                        End If
                        ' The IP and bed fields share the [:] marker, so the IP_NO check decides
                        ' every [:] marker, including the one next to the bed field.
                        If Not IsDBNull(dtResult.Rows(i)("IP_NO")) Then
                            _FileData = _FileData.Replace("[IP #]", "IP #")
                            _FileData = _FileData.Replace("[:]", ":")
                            _FileData = _FileData.Replace("[IpNo]", dtResult.Rows(i)("IP_NO"))
                        Else
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(i)("BEDNO")) Then
                            _FileData = _FileData.Replace("[Bed #]", "Bed #")
                            _FileData = _FileData.Replace("[:]", ":")
                            _FileData = _FileData.Replace("[BedNo]", dtResult.Rows(i)("BEDNO"))
                        Else
                            _FileData = _FileData.Replace("[Bed #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[BedNo]", "")
                        End If
                        If Not IsDBNull(dtResult.Rows(i)("ORDERNO")) Then
                            _FileData = _FileData.Replace("[OrderNo]", dtResult.Rows(i)("ORDERNO"))
                        Else
                            _FileData = _FileData.Replace("[OrderNo]", "")
                        End If
                        ' With MLC and insured both "Y", the header shows "MLC" followed by "-
                        ' Insured"; with only insured, just "Insured".
                        Dim IsMlc As Boolean = False
                        If Not IsDBNull(dtResult.Rows(i)("BMC_MLC")) Then
                            If dtResult.Rows(i)("BMC_MLC") = "Y" Then
                                _FileData = _FileData.Replace("[MLC]", "<span><b>MLC</b></span>")
                                IsMlc = True
                            Else
                                _FileData = _FileData.Replace("[MLC]", "")
                            End If
                        Else
                            _FileData = _FileData.Replace("[MLC]", "")
                        End If
                        If dtResult.Rows(i)("insured") = "Y" Then
                            If IsMlc = True Then
                                _FileData = _FileData.Replace("[Insured]", "<span><b>- Insured</b></span>")
                            Else
                                _FileData = _FileData.Replace("[Insured]", "<span><b>Insured</b></span>")
                            End If
                        Else
                            _FileData = _FileData.Replace("[Insured]", "")
                        End If
                    Else
                        ' This path leaves patient number, invoice number, name and gender/age
                        ' filled, and empties every other field.
                        _FileData = _FileData.Replace("[lblReferenceHos]", "")
                        _FileData = _FileData.Replace("[RefHosp]", "")
                        _FileData = _FileData.Replace("[colon]", "")
                        _FileData = _FileData.Replace("[lblReferenceDr]", "")
                        _FileData = _FileData.Replace("[RefDr]", "")
                        _FileData = _FileData.Replace("[colon]", "")
                        _FileData = _FileData.Replace("[RefBy]", "")
                        _FileData = _FileData.Replace("[ResultReady]", "")
                        _FileData = _FileData.Replace("[ResultVerified]", "")
                        _FileData = _FileData.Replace("[IP #]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[IpNo]", "")
                        _FileData = _FileData.Replace("[Bed #]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[BedNo]", "")
                        _FileData = _FileData.Replace("[OrderNo]", "")
                        _FileData = _FileData.Replace("[MLC]", "")
                        _FileData = _FileData.Replace("[Insured]", "")
                        _FileData = _FileData.Replace("[InvoiceDate]", "")
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure is logged with the method name and the request URL, then dropped;
            ' placeholders replaced before the failure stay filled, and the rest remain in the
            ' header text.
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Ends the current page with a watermark choice for the pages that follow; the default empty
    ''' code turns the watermark off.
    ''' </summary>
    Sub newPage(ByVal document As iTextSharp.text.Document, Optional ByVal sPriliminaryResult As String = "")
        ' This must be set before NewPage, because NewPage ends the current page and at once starts
        ' the next one, whose OnStartPage reads the flag and the watermark and then clears the flag.
        myNewPage = True
        ' The code stays in force for every later page until the next call.
        sPriliminary = sPriliminaryResult
        document.NewPage()
    End Sub


End Class
