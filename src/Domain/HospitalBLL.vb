Namespace Cylaza.Mediware.CAS.Domain
    Public Class HospitalBLL
        Private ClassObj As New ClassDbFunctions

        Public Function Retrieve(ByVal crt As Criteria) As List(Of HospitalDto)
            Dim strError As String = ""
            Dim DS As DataSet = ClassObj.DatasetFill("HOSPITAL", "Select HO_CODE,HO_CENTRAL from HOSPITAL order by HO_CODE", strError)
            ' A failed query is raised as an exception instead of handing back an empty list.
            If strError <> "" Then Throw New Exception(strError)
            Dim list As New List(Of HospitalDto)
            For Each row As DataRow In DS.Tables("HOSPITAL").Rows
                ' Each row becomes one HospitalDto in HO_CODE order; the cells are converted
                ' implicitly to String and Boolean.
                list.Add(New HospitalDto With {.HospitalCode = row("HO_CODE"), .CentralHospital = row("HO_CENTRAL")})
            Next
            Return list
        End Function
    End Class
End Namespace
