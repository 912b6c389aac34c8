Namespace Cylaza.Sysatro.CAS.Core
    Public Class RadiologyBLL
        ''' <summary>
        ''' The patient and bill details of each result of the bill whose procedure code is in
        ''' pdcode, a quoted list such as 'P1','P2'.
        ''' </summary>
        Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As Integer, ByVal bmno As String, ByVal pdcode As String) As DataTable
            Dim codes As String() = pdcode.Split(","c).Select(Function(code) code.Trim("'"c)).ToArray()
            Return Database.GetDataTable("SELECT p.pt_no, b.bm_no, p.sac_alias, p.ptc_name, p.ptc_sex, p.ptn_yearage, p.ptn_monthage, p.ptn_dayage, " &
                                "b.bmd_date, b.rhc_desc, b.refdoc_name, b.doc_name, r.rsltedt, r.rsltckt, b.ip_no, b.bedno, b.orderno, b.bmc_mlc, b.insured " &
                                "FROM bill b JOIN patient p ON p.pt_no = b.pt_no JOIN result r ON r.bmcslno = b.bmcslno " &
                                "WHERE b.bmcslno = @bmcslno AND b.bmccnt = @bmccnt AND b.bm_no = @bmno AND r.pdcode = ANY(@pdcodes) ORDER BY r.seq",
                                New NpgsqlParameter("bmcslno", bmcslno), New NpgsqlParameter("bmccnt", bmccnt),
                                New NpgsqlParameter("bmno", bmno), New NpgsqlParameter("pdcodes", codes))
        End Function

        ''' <summary>
        ''' The results of the bills to print, bill by bill in the order given: Bmcslno, bmccnt,
        ''' bmno, pdcode, the status flag (F, Y or P) and the result text.
        ''' </summary>
        Public Function GetPrintData(ByVal bmcslnos As String()) As DataTable
            Return Database.GetDataTable("SELECT r.bmcslno, b.bmccnt, b.bm_no AS bmno, r.pdcode, r.status, r.result FROM result r JOIN bill b ON b.bmcslno = r.bmcslno " &
                                "WHERE r.bmcslno = ANY(@bmcslnos) ORDER BY array_position(@bmcslnos, r.bmcslno), r.seq",
                                New NpgsqlParameter("bmcslnos", bmcslnos))
        End Function
    End Class
End Namespace
