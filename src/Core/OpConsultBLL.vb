Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Declares no members, so an instance offers only what Object provides.
    ''' </summary>
    Public Class OpConsultBLL
    End Class
End Namespace
