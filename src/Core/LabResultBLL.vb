Namespace Cylaza.Sysatro.CAS.Core
    Public Class LabResultBLL
        ''' <summary>
        ''' The result delivery remarks and footer notes of a hospital; no row when it has none.
        ''' </summary>
        Public Function GetDeliveryRemarksFooterNotes(ByVal hoCode As String) As DataTable
            Return Database.GetDataTable("SELECT mhc_resdeliveryremark, mhc_labresultfooter FROM hospitalnotes WHERE mhc_hocode = @hocode",
                                New NpgsqlParameter("hocode", hoCode))
        End Function
    End Class
End Namespace
