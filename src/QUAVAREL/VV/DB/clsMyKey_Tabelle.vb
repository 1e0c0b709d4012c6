Namespace QUAVAREL.VV.DB
''' <summary>
''' Draws keys from the counters of the key table MyKey_Tabelle (one row per counter name).
''' </summary>
Public Class clsMyKey_Tabelle

    Public cpMainConnectionProvider As clsConnectionProvider

    ''' <summary>
    ''' Returns the next number of the counter name. Raising and reading it in one transaction of
    ''' one batch keeps two draws from getting the same number.
    ''' </summary>
    Public Function get_dbkey(ByVal name As String) As Integer
        Dim key As Integer
        cpMainConnectionProvider.Use(
            Sub(con)
                Using cmd As New SqlClient.SqlCommand("begin transaction; update MyKey_Tabelle set Wert=Wert+1 where Name=@name; select Wert from MyKey_Tabelle where Name=@name; commit transaction", con)
                    cmd.Parameters.AddWithValue("@name", name)
                    key = CInt(cmd.ExecuteScalar())
                End Using
            End Sub)
        Return key
    End Function

    Public Sub Dispose()
        cpMainConnectionProvider = Nothing
    End Sub

End Class
End Namespace
