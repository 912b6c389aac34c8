Namespace Cylaza.Sysatro.CAS.Core
    Public Class UserProfileBLL
        ''' <summary>
        ''' The profile of userCode with UserCode and UserName; "" gives every profile.
        ''' </summary>
        Public Function GetDatatable(ByVal userCode As String) As DataTable
            Return Database.GetDataTable("SELECT usercode, username FROM userprofile WHERE @usercode = '' OR usercode = @usercode",
                                New NpgsqlParameter("usercode", userCode))
        End Function
    End Class
End Namespace
