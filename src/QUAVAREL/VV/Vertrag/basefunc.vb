' Wraps the contract-element-application record with load, save, soft-delete, hard-delete and
' create methods, and adds stored-procedure queries on the same shared Globals.Conn connection.
' The record methods open the provider around a single SelectOne, Update, Insert or Delete and
' close it again. The query methods bind a SqlCommand to Globals.Conn.scoDBConnection and open it
' through the provider; in Finally they close it and dispose the command and adapter.
' Neuer_Datensatz shows whether the last change came from Add_New, and saving or deleting clears
' it. Procedure errors are rethrown as a new Exception that names the procedure and keeps the
' original as inner exception.
Imports LizMig.QUAVAREL.VV
Imports LizMig.QUAVAREL.VV.DB
Imports LizMig.QUAVAREL.VV.Vertrag

Namespace QUAVAREL.VV.Vertrag

Public Class clsVertragselementApplikation
    Inherits LizMig.QUAVAREL.VV.DB.clsVertragselementApplikation


#Region "Properties"
    ''' <summary>
    ''' True only between Add_New and the next Save_Data, Delete or
    ''' Delete_VertragselementApplikation. Loading and the query methods leave it unchanged.
    ''' </summary>
    Public Neuer_Datensatz As Boolean = False
#End Region

#Region "Interface"

    Public Overloads Sub Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Setting iVertragselementApplikationnr and calling SelectOne fills the fields that the save
    ''' and delete methods later write back.
    ''' </summary>
    Public Overloads Function Get_VertragselementApplikation(ByVal Nr As Integer)
        Me.cpMainConnectionProvider = Globals.Conn
        Me.iVertragselementApplikationnr = Nr
        Globals.Conn.OpenConnection()
        Me.SelectOne()
        Globals.Conn.CloseConnection(True)
    End Function
    Public Overloads Function Save_Data() As Integer
        Me.cpMainConnectionProvider = Globals.Conn
        Me.daMutiert_am = Now()
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Try
            Me.Update()
        Finally
            Globals.Conn.CloseConnection(True)
        End Try
        ' Reached only when Update succeeds. An exception from Update leaves the method after the
        ' Finally block, and the flag stays as it was.
        Me.Neuer_Datensatz = False
        Return Me.iVertragselementApplikationnr.Value
    End Function
    Public Overloads Function Delete(Optional ByVal Basenr As Integer = 0) As Integer
        ' The Integer converts to Boolean, so any nonzero Basenr, negative ones included, reloads
        ' that record before the delete. A Basenr of 0 deletes the record already in memory.
        If Basenr Then
            Me.Get_VertragselementApplikation(Basenr)
        End If
        Me.cpMainConnectionProvider = Globals.Conn
        Globals.Conn.OpenConnection()
        MyBase.Delete()
        Globals.Conn.CloseConnection(True)
        Me.Neuer_Datensatz = False
    End Function
    Public Overloads Function Delete_VertragselementApplikation(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr Then
            Me.Get_VertragselementApplikation(Basenr)
        End If
        Me.cpMainConnectionProvider = Globals.Conn
        ' Soft delete: the row is kept with bAktiv False and a fresh mutation stamp.
        Me.bAktiv = False
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Me.Update()
        Globals.Conn.CloseConnection(True)
        Me.Neuer_Datensatz = False
    End Function


    Public Overloads Function Add_New(ByVal Vertragselementnr As Integer) As Integer
        Dim idDB As New clsMyKey_Tabelle
        idDB.cpMainConnectionProvider = Globals.Conn
        ' The key comes from the "Vertragselement_Referenz" counter, not from one named after this
        ' class.
        Dim lngNr As Long = idDB.get_dbkey("Vertragselement_Referenz")
        idDB.Dispose()
        Me.iVertragselementApplikationnr = lngNr
        Me.iVertragselementnr = Vertragselementnr
        Me.sBemerkung = ""
        Me.bAktiv = True
        Me.daErstellt_am = Now
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Me.cpMainConnectionProvider = Globals.Conn
        Globals.Conn.OpenConnection()
        Me.Insert()
        Globals.Conn.CloseConnection(True)
        Me.Neuer_Datensatz = True
        Return lngNr
    End Function

    ''' <summary>
    ''' Runs sp_check_lizenz for one contract element application and reverses its output flag: 1
    ''' returns False, and any other value returns True.
    ''' </summary>
    Public Function Check_Lizenzen(ByVal vertragselementapplikationnr As Integer)
        Dim scmCheck As New SqlClient.SqlCommand
        scmCheck.CommandText = "dbo.sp_check_lizenz"
        scmCheck.CommandType = CommandType.StoredProcedure
        scmCheck.Connection = Globals.Conn.scoDBConnection
        Try
            ' This SqlParameter constructor sets an Int type of size 4, the direction, nullable,
            ' precision 10, scale 0, no source column, and finally the value. The output parameter
            ' starts at 0.
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@vertragselementapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, vertragselementapplikationnr))
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@Returnvalue", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))
            Globals.Conn.OpenConnection()
            scmCheck.ExecuteNonQuery()
            ' The output parameter is filled once execution completes.
            ' The name lookup ignores case, so "@returnvalue" finds the parameter added as
            ' "@Returnvalue".
            If scmCheck.Parameters("@returnvalue").Value = 1 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' The new message joins a class prefix, the procedure name and the inner message; the
            ' original exception is kept as InnerException.
            Throw New System.Exception("clsApplikation::" & scmCheck.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            Globals.Conn.CloseConnection(True)
            scmCheck.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows that sp_get_Lizenz_VEApplElemente yields for one contract partner, always
    ''' queried with employee number 1.
    ''' </summary>
    Public Function Get_Vertragselemente(ByVal Vertragspartnernr As Integer) As DataTable
        Dim scmGet_Data As New SqlClient.SqlCommand
        Dim daGet_Data As New SqlClient.SqlDataAdapter(scmGet_Data)
        Dim dtGet_Data As New DataTable
        scmGet_Data.CommandText = "dbo.sp_get_Lizenz_VEApplElemente"
        scmGet_Data.CommandType = CommandType.StoredProcedure
        scmGet_Data.Connection = Globals.Conn.scoDBConnection
        Try
            scmGet_Data.Parameters.Add(New SqlClient.SqlParameter("@mitarbeiternr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            scmGet_Data.Parameters.Add(New SqlClient.SqlParameter("@vertragspartnernr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Vertragspartnernr))
            Globals.Conn.OpenConnection()
            ' Fill uses the connection the provider has already opened and leaves it open, so the
            ' Finally block below is what closes it.
            daGet_Data.Fill(dtGet_Data)
            ' The Finally block still runs before the method returns, closing the connection and
            ' disposing the command and adapter. The DataTable itself goes to the caller.
            Return dtGet_Data
        Catch ex As Exception
            Throw New System.Exception("clsVertragselementApplikation::" & scmGet_Data.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            Globals.Conn.CloseConnection(True)
            scmGet_Data.Dispose()
            daGet_Data.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as Get_Vertragselemente, asking sp_get_Lizenzverbindungen for the licence links
    ''' of one contract element application.
    ''' </summary>
    Public Function Get_Lizenzverbindungen(ByVal Vertragselementapplikationnr) As DataTable
        Dim scmGet_Data As New SqlClient.SqlCommand
        Dim daGet_Data As New SqlClient.SqlDataAdapter(scmGet_Data)
        Dim dtGet_Data As New DataTable
        scmGet_Data.CommandText = "dbo.sp_get_Lizenzverbindungen"
        scmGet_Data.CommandType = CommandType.StoredProcedure
        scmGet_Data.Connection = Globals.Conn.scoDBConnection
        Try
            scmGet_Data.Parameters.Add(New SqlClient.SqlParameter("@mitarbeiternr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            scmGet_Data.Parameters.Add(New SqlClient.SqlParameter("@vertragselementapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Vertragselementapplikationnr))
            Globals.Conn.OpenConnection()
            daGet_Data.Fill(dtGet_Data)
            Return dtGet_Data
        Catch ex As Exception
            Throw New System.Exception("clsVertragselementApplikation::" & scmGet_Data.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            Globals.Conn.CloseConnection(True)
            scmGet_Data.Dispose()
            daGet_Data.Dispose()
        End Try

    End Function
    Public Function Check_Bereits_Vorhanden(ByVal veapplnr As Integer, ByVal applnr As Integer, ByVal versionnr As Integer) As Boolean
        Dim scmCheck As New SqlClient.SqlCommand
        scmCheck.CommandText = "dbo.sp_check_veappl"
        scmCheck.CommandType = CommandType.StoredProcedure
        scmCheck.Connection = Globals.Conn.scoDBConnection
        Try
            ' The veapplnr argument is sent as @venr.
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@venr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, veapplnr))
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@applnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, applnr))
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@versionnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, versionnr))
            scmCheck.Parameters.Add(New SqlClient.SqlParameter("@counter", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

            Globals.Conn.OpenConnection()
            scmCheck.ExecuteNonQuery()
            If scmCheck.Parameters("@counter").Value > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception("clsVertragselementApplikation::" & scmCheck.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            Globals.Conn.CloseConnection(True)
            scmCheck.Dispose()
        End Try
    End Function
#End Region

End Class
End Namespace
