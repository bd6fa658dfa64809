Namespace Cylaza.Mediware.CAS.Domain
    Public Class HospitalDto
        Public Property HospitalCode As String
        ''' <summary>
        ''' Holds HO_CENTRAL of the row, as Retrieve in HospitalBLL fills it.
        ''' </summary>
        Public Property CentralHospital As Boolean
    End Class
End Namespace
