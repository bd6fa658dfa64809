Namespace Cylaza.Mediware.CAS.Domain
    Public Class RegistrationBLL
        Private ClassObj As New ClassDbFunctions

        'The settings row of the counter in the hospital; OPC_IPCOLLCOUNTER is its IP collection counter.
        Public Function GetsettingsofSelectedCounter(ByVal strCounterCode As String, ByVal strHoCode As String) As DataTable
            Dim strError As String = ""
            Dim DS As DataSet = ClassObj.DatasetFill("COUNTERSETTINGS", "Select OPC_CNCODE,HO_CODE,OPC_IPCOLLCOUNTER from COUNTERSETTINGS where OPC_CNCODE=@p0 and HO_CODE=@p1", strError, strCounterCode, strHoCode)
            If strError <> "" Then Throw New Exception(strError)
            Return DS.Tables("COUNTERSETTINGS")
        End Function
    End Class
End Namespace
