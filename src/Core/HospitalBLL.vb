Namespace Cylaza.Sysatro.CAS.Core
    Public Class HospitalBLL
        ''' <summary>
        ''' The hospitals with name, address lines, phone and email, ordered by hospital code.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return Database.GetDataTable("SELECT * FROM hospital ORDER BY hocode")
        End Function
    End Class
End Namespace
