Imports System.Text.RegularExpressions

''' <summary>
''' Each job of the printout, through the running application.
''' </summary>
Public Class PrintTests
    <Fact>
    Public Sub OneBillHasHeaderResultsFooterAndPageNofN()
        ' A single bill id builds the PDFFooter from that bill and the ltcode name. Each seeded B1
        ' result repeats its sentence 200 times, so the printout must run past two pages.
        Dim pages As String() = PageTexts(Print("bmcslno=B1&ltcode=Ravi%20Kumar"))
        Assert.True(pages.Length > 2)
        For Each text As String In {"City General Hospital", "12 Harbour Road", "Old Town", "Kerala 682001", "Phone : 0484 222333",
                                    "Email : info@citygeneral.example", "Patient No : PT100", "Invoice No : INV-0001",
                                    "Name : Mr. John Mathew", "Gender / Age : Male / 34Y 2M", "Invoice Date : 01/12/2026 09:30:00 AM",
                                    "Referred By : Dr Nair", "Ref Doctor : Dr Rao", "Ref Hospital : Lakeside Clinic",
                                    "Result Ready : 01/12/2026 11:00:00 AM", "Result Verified : 01/12/2026 12:00:00 PM",
                                    "IP # : IP-77", "Bed # : B-12", "Order No : ORD-5", "MLC - Insured", "Chest X-ray: The lungs",
                                    "Technician : Ravi Kumar", "Results delivered at the radiology counter",
                                    "Bring this report to your next visit", "Printed By : Anita Varma"}
            ' Only the first page must hold the full header and notes. The seeded age of 34 years,
            ' 2 months and 0 days is expected as 34Y 2M, dropping the zero part, and the title Mr
            ' with the lower-case name as Mr. John Mathew.
            Assert.Contains(text, pages(0))
        Next
        For page As Integer = 1 To pages.Length
            ' Numbering counts across the whole document, so page n shows the same total as every
            ' other page.
            Assert.Contains("Page " & page & " of " & pages.Length, pages(page - 1))
        Next
    End Sub

    <Fact>
    Public Sub SeveralBillsShowEachPatientAndNumberAcrossTheDocument()
        ' With two ids the handler builds the footer from the print data and puts each bill's id
        ' in the session as that bill starts. B2 comes first in the query, so its pages come
        ' first, in the order GetPrintData keeps.
        Dim pages As String() = PageTexts(Print("bmcslno=B2,B1&ltcode=Ravi%20Kumar"))
        ' The first page with B1's chest X-ray text marks where B1 begins. B2's 150 repeated
        ' sentences fill at least two pages, so this index must exceed 1.
        Dim second As Integer = Array.FindIndex(pages, Function(text) text.Contains("Chest X-ray"))
        Assert.True(second > 1)
        For page As Integer = 0 To second - 1
            Assert.Contains("Patient No : PT200", pages(page))
            ' PT200 has 51 years, NULL months and 3 days, which is expected to print as 51Y 3D.
            Assert.Contains("Gender / Age : Female / 51Y 3D", pages(page))
        Next
        Assert.Contains("Patient No : PT100", pages(second))
        ' B1 spans several pages, and its following page still carries its own patient header.
        Assert.Contains("Patient No : PT100", pages(second + 1))
        For page As Integer = 1 To pages.Length
            ' The count does not restart at B1; it runs over both bills together.
            Assert.Contains("Page " & page & " of " & pages.Length, pages(page - 1))
        Next
    End Sub

    <Fact>
    Public Sub ShortHeaderPrintHasTheHospitalOnlyAndNoNotes()
        ' index=T selects the short-header footer, whatever the number of bills.
        Dim pages As String() = PageTexts(Print("bmcslno=B1&ltcode=Ravi%20Kumar&index=T"))
        Assert.True(pages.Length > 1)
        For page As Integer = 1 To pages.Length
            Assert.Contains("City General Hospital", pages(page - 1))
            Assert.DoesNotContain("Patient No", pages(page - 1))
            Assert.DoesNotContain("Results delivered", pages(page - 1))
            ' Here each footer's total equals the page's own number, unlike the full print, where
            ' every page shows the document's total.
            Assert.Contains("Page " & page & " of " & page, pages(page - 1))
        Next
    End Sub

    <Fact>
    Public Sub NewPageOpensWithShortHeaderAndTheWatermarkThatStays()
        ' Within one bill the handler calls footer.newPage with the result's status instead of
        ' document.NewPage. This test follows B1's second result, P2, whose status is Y.
        Dim pdf As Byte() = Print("bmcslno=B1&ltcode=Ravi%20Kumar")
        Dim pages As String() = PageTexts(pdf)
        Dim reader As New iTextSharp.text.pdf.PdfReader(pdf)
        ' GetPageContent counts pages from 1, hence page + 1. The literal watermark text is
        ' searched for in the page's content stream.
        Dim watermarked = Function(page As Integer) Text.Encoding.ASCII.GetString(reader.GetPageContent(page + 1)).Contains("(Preliminary Result)")
        Dim second As Integer = Array.FindIndex(pages, Function(text) text.Contains("Ultrasound abdomen"))
        ' The last page of P1, whose status is F, must carry no watermark.
        Assert.False(watermarked(second - 1))
        Assert.Contains("City General Hospital", pages(second))
        Assert.DoesNotContain("Patient No", pages(second))
        Assert.True(watermarked(second))
        Assert.Contains("Patient No : PT100", pages(second + 1))
        ' The watermark stays on the next page of the same result, which has the full patient
        ' header again.
        Assert.True(watermarked(second + 1))
    End Sub

    <Fact>
    Public Sub TreeViewBlanksTheVisitFields()
        ' The print must keep patient identity and age but drop every visit field. The single date
        ' 01/12/2026 covers the invoice date and both result times.
        Dim page As String = PageTexts(Print("bmcslno=B1&ltcode=Ravi%20Kumar&treeView=Y"))(0)
        Assert.Contains("Patient No : PT100", page)
        Assert.Contains("Gender / Age : Male / 34Y 2M", page)
        For Each text As String In {"01/12/2026", "Dr Rao", "Dr Nair", "Lakeside", "IP-77", "B-12", "ORD-5", "MLC", "Insured"}
            Assert.DoesNotContain(text, page)
        Next
    End Sub

    <Fact>
    Public Sub PageNumbersHideWhenTheSettingIsNotOne()
        Dim config As String = Path.Combine(WebRoot, "Web.config")
        Dim original As String = File.ReadAllText(config)
        ' The application reloads when Web.config changes; a request before that would be lost.
        Try
            ' Replace matches only this exact attribute text. If the setting is written any other
            ' way, Web.config stays as it was.
            File.WriteAllText(config, original.Replace("key=""RadiologyPrintShowPageNo"" value=""1""", "key=""RadiologyPrintShowPageNo"" value=""0"""))
            Threading.Thread.Sleep(3000)
            Dim page As String = PageTexts(Print("bmcslno=B1&ltcode=Ravi%20Kumar"))(0)
            Assert.Contains("Printed By : Anita Varma", page)
            Assert.DoesNotContain("Page 1 of", page)
        Finally
            ' Restoring in Finally runs even when an assert fails, and the second sleep lets the
            ' reload finish before later tests print.
            File.WriteAllText(config, original)
            Threading.Thread.Sleep(3000)
        End Try
    End Sub

    <Fact>
    Public Sub HandledMistakesStillPrint()
        ' A user with no profile prints a blank "printed by".
        Dim page As String = PageTexts(Print("bmcslno=B1&ltcode=Ravi%20Kumar", "nobody"))(0)
        ' \s+ accepts any whitespace where the user's name would stand.
        Assert.Matches("Printed By :\s+Printed Time :", page)

        ' A bill without invoice date fails while its patient details are filled: logged, still printed.
        Dim log As String = Path.Combine(WebRoot, "App_Data", "ErrorLog.txt")
        ' Removing the old log means the final check sees only entries from this print.
        If File.Exists(log) Then File.Delete(log)
        ' B3 has no invoice date and no result times, yet it must still print one page with
        ' PT200's details and its short result.
        page = PageTexts(Print("bmcslno=B3&ltcode=Ravi%20Kumar"))(0)
        Assert.Contains("Patient No : PT200", page)
        Assert.Contains("Knee X-ray: no fracture.", page)
        Assert.Contains("Page 1 of 1", page)
        ' The failure must reach the log with a message that names the method.
        Assert.Contains("Method : PatientInformationIncReport", File.ReadAllText(log))
    End Sub
End Class
