''' <summary>
''' Checks the cipher pair and the database helpers against a live database whose sample rows hold
''' user NURSE1's stored password and the counter settings of hospital H01. The cipher test
''' round-trips non-ASCII text, expects an empty result under a different key and checks that the
''' token needs no URL escaping. The query tests rely on DatasetFill and SingleValue filling
''' strError with the database's message, which names the missing table or column in lower case.
''' </summary>
Public Class CoreTests
    Private ClassObj As New ClassDbFunctions

    <Fact>
    Public Sub CipherRoundTripsRefusesAnotherKeyAndMakesUrlSafeTokens()
        Dim strToken As String = New GenFunction().GetEncriptData("pässwörd & more", "KEY-A")
        Assert.Equal("pässwörd & more", ClassObj.GetDecriptData(strToken, "KEY-A"))
        ' A token read under another key must come back as "", not as garbled text.
        Assert.Equal("", ClassObj.GetDecriptData(strToken, "KEY-B"))
        Assert.Equal(Uri.EscapeDataString(strToken), strToken)
    End Sub

    <Fact>
    Public Sub DecriptPassReadsASampleUsersStoredPassword()
        Dim strError As String = ""
        Dim strStored As String = ClassObj.SingleValue("Select USC_PASS from USERS where USC_NAME='NURSE1'", strError)
        Assert.Equal("", strError)
        Assert.Equal("nurse123", ClassObj.DecriptPass(strStored))
    End Sub

    <Fact>
    Public Sub FailedQueriesFillTheError()
        Dim strError As String = ""
        ClassObj.DatasetFill("MISSING", "Select * from NO_SUCH_TABLE", strError)
        Assert.Contains("no_such_table", strError)
        strError = ""
        Assert.Equal("", ClassObj.SingleValue("Select NO_SUCH_COLUMN from USERS", strError))
        Assert.Contains("no_such_column", strError)
    End Sub

    <Fact>
    Public Sub CounterSettingsPointAtTheIpCollectionCounter()
        Dim regObj As New RegistrationBLL
        Assert.Equal("C02", regObj.GetsettingsofSelectedCounter("C01", "H01").Rows(0)("OPC_IPCOLLCOUNTER"))
        ' C02 has no settings row in H01, and a Nothing code binds as NULL and matches none.
        Assert.Equal(0, regObj.GetsettingsofSelectedCounter("C02", "H01").Rows.Count)
        Assert.Equal(0, regObj.GetsettingsofSelectedCounter(Nothing, "H01").Rows.Count)
    End Sub
End Class
