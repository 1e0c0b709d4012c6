Namespace QUAVAREL.VV.DB
''' <summary>
''' Shared base of the record classes. Each public System.Data.SqlTypes field that a record class
''' declares is a column of the table named after that class without "cls" (clsLizenz: Lizenz),
''' and the column is the field's name without its type prefix (iLizenzNr: LizenzNr). The first
''' field is the key.
''' </summary>
Public MustInherit Class clsRecordBase

    Public cpMainConnectionProvider As clsConnectionProvider

    ''' <summary>
    ''' Loads every member by the key. When no row has the key, every other member becomes Null.
    ''' </summary>
    Public Sub SelectOne()
        Dim fields As Reflection.FieldInfo() = Columns()
        cpMainConnectionProvider.Use(
            Sub(con)
                Using cmd As SqlClient.SqlCommand = Command(con, "select * from " & Table(fields) & " where " & Assignments(fields, 0, 1), fields(0)),
                      rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Dim found As Boolean = rdr.Read()
                    For i As Integer = 1 To fields.Length - 1
                        fields(i).SetValue(Me, If(found, rdr.GetSqlValue(rdr.GetOrdinal(ColumnName(fields(i)))), Activator.CreateInstance(fields(i).FieldType)))
                    Next
                End Using
            End Sub)
    End Sub

    Public Sub Insert()
        Dim fields As Reflection.FieldInfo() = Columns()
        Dim names As String() = Array.ConvertAll(fields, AddressOf ColumnName)
        Execute("insert into " & Table(fields) & " (" & String.Join(", ", names) & ") values (@" & String.Join(", @", names) & ")", fields)
    End Sub

    ''' <summary>
    ''' Writes every member by the key; writes nothing while Globals.SimUpdate is True.
    ''' </summary>
    Public Sub Update()
        If Globals.SimUpdate Then Return
        Dim fields As Reflection.FieldInfo() = Columns()
        Execute("update " & Table(fields) & " set " & Assignments(fields, 1, fields.Length - 1) & " where " & Assignments(fields, 0, 1), fields)
    End Sub

    Public Sub Delete()
        Dim fields As Reflection.FieldInfo() = Columns()
        Execute("delete from " & Table(fields) & " where " & Assignments(fields, 0, 1), fields(0))
    End Sub

    ''' <summary>
    ''' Cuts the record's tie to the connection provider; the shared connection stays as it is.
    ''' </summary>
    Public Sub Dispose()
        cpMainConnectionProvider = Nothing
    End Sub

    Private Function Columns() As Reflection.FieldInfo()
        Dim fields As Reflection.FieldInfo() = Array.FindAll(Me.GetType().GetFields(), Function(f) GetType(SqlTypes.INullable).IsAssignableFrom(f.FieldType))
        Array.Sort(fields, Function(a, b) a.MetadataToken.CompareTo(b.MetadataToken))
        Return fields
    End Function

    Private Shared Function Table(ByVal fields As Reflection.FieldInfo()) As String
        Return fields(0).DeclaringType.Name.Substring(3)
    End Function

    Private Shared Function ColumnName(ByVal field As Reflection.FieldInfo) As String
        Return field.Name.TrimStart("abcdefghijklmnopqrstuvwxyz".ToCharArray())
    End Function

    Private Shared Function Assignments(ByVal fields As Reflection.FieldInfo(), ByVal first As Integer, ByVal count As Integer) As String
        Return String.Join(", ", Array.ConvertAll(fields, Function(f) ColumnName(f) & "=@" & ColumnName(f)), first, count)
    End Function

    Private Function Command(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray fields As Reflection.FieldInfo()) As SqlClient.SqlCommand
        Dim cmd As New SqlClient.SqlCommand(sql, con)
        For Each f As Reflection.FieldInfo In fields
            cmd.Parameters.AddWithValue("@" & ColumnName(f), f.GetValue(Me))
        Next
        Return cmd
    End Function

    Private Sub Execute(ByVal sql As String, ByVal ParamArray fields As Reflection.FieldInfo())
        cpMainConnectionProvider.Use(
            Sub(con)
                Using cmd As SqlClient.SqlCommand = Command(con, sql, fields)
                    cmd.ExecuteNonQuery()
                End Using
            End Sub)
    End Sub

End Class
End Namespace
