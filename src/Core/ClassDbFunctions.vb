Namespace Cylaza.Mediware.CAS.Core
    Public Class ClassDbFunctions

        'The key under which USERS.USC_PASS holds each password.
        Private Const PASSWORD_KEY As String = "USERS.USC_PASS"

        'Runs the query, its values given as @p0, @p1, ..., into a table named strTableName.
        Public Function DatasetFill(ByVal strTableName As String, ByVal strSQL As String, ByRef strError As String, ByVal ParamArray values() As Object) As DataSet
            ' DS is made before the Try so a failed query still returns a DataSet, one that may
            ' lack the named table; callers check strError before reading it.
            Dim DS As New DataSet
            Try
                Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
                    Using cmd As New NpgsqlCommand(strSQL, con)
                        For i As Integer = 0 To values.Length - 1
                            ' Value i binds as @p i, so the first value fills @p0; Nothing is sent
                            ' as DBNull.Value, and a NULL compared with = matches no row.
                            cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                        Next
                        Using adapter As New NpgsqlDataAdapter(cmd)
                            ' Fill opens and closes the connection itself; the rows land in a
                            ' table named strTableName, which is how callers find them again.
                            adapter.Fill(DS, strTableName)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' strError is only set here, never cleared, so callers pass it in as "" and treat
                ' any other text as a failure.
                strError = ex.Message
            End Try
            Return DS
        End Function

        Public Function SingleValue(ByVal strSQL As String, ByRef strError As String) As String
            Dim DS As DataSet = DatasetFill("SINGLEVALUE", strSQL, strError)
            ' OrElse stops before Tables is read when the fill failed and the table may not exist;
            ' a query with no rows also gives "".
            If strError <> "" OrElse DS.Tables("SINGLEVALUE").Rows.Count = 0 Then Return ""
            Return DS.Tables("SINGLEVALUE").Rows(0)(0).ToString
        End Function

        'The inverse of GenFunction.GetEncriptData; "" for a token that does not decipher under the key.
        Public Function GetDecriptData(ByVal strToken As String, ByVal strKey As String) As String
            Try
                ' Each byte takes two hex digits, so "0A1B" gives {&H0A, &H1B}; a pair that is not
                ' hex throws FormatException and ends in the Catch.
                Dim data(strToken.Length \ 2 - 1) As Byte
                For i As Integer = 0 To data.Length - 1
                    data(i) = Convert.ToByte(strToken.Substring(i * 2, 2), 16)
                Next
                Using cipher As SymmetricAlgorithm = GenFunction.CreateCipher(strKey)
                    Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function DecriptPass(ByVal strStoredPass As String) As String
            Return GetDecriptData(strStoredPass, PASSWORD_KEY)
        End Function

    End Class
End Namespace
