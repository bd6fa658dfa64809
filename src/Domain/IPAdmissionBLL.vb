Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPAdmissionBLL
        Private ClassObj As New ClassDbFunctions

        'The hospital's counters: CN_CODE and CNC_DESC.
        Public Function GetCounter(ByVal strHoCode As String) As DataTable
            Dim strError As String = ""
            ' The hospital code binds as @p0, so Nothing matches no counter; rows come in CN_CODE
            ' order.
            Dim DS As DataSet = ClassObj.DatasetFill("COUNTERS", "Select CN_CODE,CNC_DESC from COUNTERS where HO_CODE=@p0 order by CN_CODE", strError, strHoCode)
            ' Errors are raised rather than returned, so callers get a table only on success.
            If strError <> "" Then Throw New Exception(strError)
            Return DS.Tables("COUNTERS")
        End Function
    End Class
End Namespace
