Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Declares no members, so an instance offers only what Object provides.
    ''' </summary>
    Public Class OpConsultDto
    End Class
End Namespace
