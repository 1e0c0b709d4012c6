Namespace QUAVAREL.VV.DB
''' <summary>
''' Holds the one SqlConnection that the record classes, clsMyKey_Tabelle and Module1's
''' Update_Lizenzkauf share for the provider's life.
''' </summary>
Public Class clsConnectionProvider

    Public ReadOnly Property scoDBConnection As New SqlClient.SqlConnection

    Public Property sConnectionString() As String
        Get
            Return scoDBConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            scoDBConnection.ConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens the connection unless it is open already.
    ''' </summary>
    Public Sub OpenConnection()
        If scoDBConnection.State <> ConnectionState.Open Then scoDBConnection.Open()
    End Sub

    ''' <summary>
    ''' Closes the connection. No transaction is begun here, so bCommit has nothing to commit.
    ''' </summary>
    Public Sub CloseConnection(ByVal bCommit As Boolean)
        scoDBConnection.Close()
    End Sub

    ''' <summary>
    ''' Runs work on the connection, opened for the call when it is closed and left as found.
    ''' </summary>
    Friend Sub Use(ByVal work As Action(Of SqlClient.SqlConnection))
        Dim opened As Boolean = scoDBConnection.State <> ConnectionState.Open
        If opened Then OpenConnection()
        Try
            work(scoDBConnection)
        Finally
            If opened Then CloseConnection(True)
        End Try
    End Sub

End Class
End Namespace
