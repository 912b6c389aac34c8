''' <summary>
''' Checks the data classes' queries against the rows TestData.Load writes. Each test runs on a new
''' instance, so the constructor calls Load every time, but Load seeds only once per run. The tests
''' cover narrowing a bill's results by a quoted code list, one hospital's notes and another
''' hospital without any, and listing every profile for an empty user code. Upper-case column names
''' still match the lower-case query columns, because DataRow name lookup falls back to a
''' case-insensitive match.
''' </summary>
Public Class DataTests
    Public Sub New()
        Load()
    End Sub

    <Fact>
    Public Sub PatientInfoIsThatOfTheBillAndTheListedCodesOnly()
        Dim rows As DataTable = New RadiologyBLL().GetPatientInfoInPrint("B1", 1, "INV-0001", "'P1','P2'")
        Assert.Equal(2, rows.Rows.Count)
        Assert.All(rows.Rows.Cast(Of DataRow), Sub(row) Assert.Equal("PT100", row("PT_NO")))

        rows = New RadiologyBLL().GetPatientInfoInPrint("B1", 1, "INV-0001", "'P2'")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(New Date(2026, 12, 1, 11, 30, 0), rows.Rows(0)("RSLTEDT"))
        Assert.Equal("Y", rows.Rows(0)("insured"))
    End Sub

    <Fact>
    Public Sub NotesAreThoseOfTheHospitalAndNoRowWithoutThem()
        Dim notes As DataTable = New LabResultBLL().GetDeliveryRemarksFooterNotes("H1")
        Assert.Equal("Results delivered at the radiology counter", notes.Rows(0)("MHC_RESDELIVERYREMARK"))
        Assert.Equal("Bring this report to your next visit", notes.Rows(0)("MHC_LABRESULTFOOTER"))
        Assert.Equal(0, New LabResultBLL().GetDeliveryRemarksFooterNotes("H2").Rows.Count)
    End Sub

    <Fact>
    Public Sub ProfilesComeWithUserCodeAndUserName()
        Dim profiles As DataTable = New UserProfileBLL().GetDatatable("")
        Assert.Equal("Joseph Paul", profiles.Select("[UserCode]='u2'")(0)("UserName"))
        Assert.Equal(2, profiles.Rows.Count)
    End Sub
End Class
