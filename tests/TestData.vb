<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rows the tests print, made anew once a run, and the calls that print them through the
''' running application on 127.0.0.1:8080.
''' </summary>
Module TestData
    ''' <summary>
    ''' The web root is taken as four levels up from the test binaries' folder, then src. PrintTests
    ''' reads and edits Web.config and App_Data there.
    ''' </summary>
    Public ReadOnly WebRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))
    Private loaded As Boolean = False

    Sub Load()
        ' loaded lives for the whole process, so only the first call in a run clears and reseeds
        ' the tables; later calls return at once.
        If loaded Then Return
        Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            connection.Open()
            ' Every table is emptied before the inserts, so each run starts from the same rows.
            ' The inserts give no column names and depend on each table's column order.
            Using command As New NpgsqlCommand("DELETE FROM result; DELETE FROM bill; DELETE FROM patient; DELETE FROM userprofile; DELETE FROM hospitalnotes; DELETE FROM hospital;
INSERT INTO hospital VALUES ('H1', 'City General Hospital', '12 Harbour Road', NULL, 'Old Town', 'Kerala 682001', '0484 222333', 'info@citygeneral.example'),
    ('H2', 'Hill Side Clinic', 'Hill Road', NULL, NULL, NULL, NULL, NULL);
INSERT INTO hospitalnotes VALUES ('H1', 'Results delivered at the radiology counter', 'Bring this report to your next visit');
INSERT INTO userprofile VALUES ('u1', 'Anita Varma'), ('u2', 'Joseph Paul');
INSERT INTO patient VALUES ('PT100', 'Mr', 'john mathew', 'M', 34, 2, 0), ('PT200', 'Mrs', 'mary thomas', 'F', 51, NULL, 3);
INSERT INTO bill VALUES ('B1', 1, 'INV-0001', 'PT100', '2026-12-01 09:30', 'Lakeside Clinic', 'Dr Rao', 'Dr Nair', 'IP-77', 'B-12', 'ORD-5', 'Y', 'Y'),
    ('B2', 1, 'INV-0002', 'PT200', '2026-12-02 10:00', NULL, NULL, 'Dr Iyer', NULL, NULL, NULL, 'N', 'N'),
    ('B3', 1, 'INV-0003', 'PT200', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'N');
INSERT INTO result VALUES ('B1', 1, 'P1', 'F', 'Chest X-ray: ' || repeat('The lungs are clear. ', 200), '2026-12-01 11:00', '2026-12-01 12:00'),
    ('B1', 2, 'P2', 'Y', 'Ultrasound abdomen: ' || repeat('Liver normal in size. ', 200), '2026-12-01 11:30', NULL),
    ('B2', 1, 'P1', 'F', 'CT head: ' || repeat('No bleed seen. ', 150), '2026-12-02 11:00', NULL),
    ('B3', 1, 'P3', 'F', 'Knee X-ray: no fracture.', NULL, NULL);", connection)
                ' All the semicolon-separated statements go to the server in one command.
                command.ExecuteNonQuery()
            End Using
        End Using
        loaded = True
    End Sub

    ''' <summary>
    ''' Signs in as userCode of hospital H1, prints and returns the PDF.
    ''' </summary>
    Function Print(ByVal query As String, Optional ByVal userCode As String = "u1") As Byte()
        Load()
        ' The cookie container keeps the session cookie from sign-in, so the print request sees
        ' the UserCode and HoCode it stored.
        Using client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
            client.BaseAddress = New Uri("http://127.0.0.1:8080/")
            ' Wait blocks until sign-in has finished, so the session is filled before the print is
            ' requested.
            client.GetStringAsync("SignIn.axd?UserCode=" & userCode & "&HoCode=H1").Wait()
            Return client.GetByteArrayAsync("Radiology/ResultPrint.axd?" & query).Result
        End Using
    End Function

    ''' <summary>
    ''' The text of each page, as pdftotext reads it.
    ''' </summary>
    Function PageTexts(ByVal pdf As Byte()) As String()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' -layout keeps the text's position on the page, and - sends the text to standard output
        ' instead of a file.
        Dim pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout " & file & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading all output before WaitForExit keeps a full output pipe from stalling the child
        ' process.
        Dim text As String = pdftotext.StandardOutput.ReadToEnd()
        pdftotext.WaitForExit()
        IO.File.Delete(file)
        ' pdftotext ends each page with a form feed, ChrW(12). Trimming the trailing ones before
        ' splitting leaves exactly one element per page.
        Return text.TrimEnd(ChrW(12)).Split(ChrW(12))
    End Function
End Module
