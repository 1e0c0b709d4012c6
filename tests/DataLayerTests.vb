''' <summary>
''' Checks two data-layer classes against a database that is created for each test instance and
''' seeded with two VertragselementApplikation rows. One test covers a row lookup and what it does
''' to the provider's connection state; the other covers drawing keys from the key table. Dispose
''' closes the provider's connection first and then tears down the database.
''' </summary>
Public Class DataLayerTests
    Implements IDisposable

    Private ReadOnly Db As New Database("insert into VertragselementApplikation (VertragselementApplikationnr, Vertragselementnr) values (1001, 100), (1002, 101);")
    Private ReadOnly Provider As New clsConnectionProvider With {.sConnectionString = Db.ConnectionString}

    <Fact>
    Public Sub SelectOne_opens_a_closed_connection_for_the_call_and_leaves_an_open_one_open()
        Dim entry As New clsVertragselementApplikation With {.cpMainConnectionProvider = Provider, .iVertragselementApplikationnr = 1001}
        entry.SelectOne()
        Assert.Equal(100, entry.iVertragselementnr.Value)
        ' SelectOne returns with the connection closed again when it found it closed, but leaves
        ' it open once OpenConnection has opened it.
        Assert.Equal(ConnectionState.Closed, Provider.scoDBConnection.State)
        Provider.OpenConnection()
        entry.iVertragselementApplikationnr = 1002
        entry.SelectOne()
        Assert.Equal(101, entry.iVertragselementnr.Value)
        Assert.Equal(ConnectionState.Open, Provider.scoDBConnection.State)
    End Sub

    <Fact>
    Public Sub Get_dbkey_draws_the_next_number_each_time()
        Dim keys As New clsMyKey_Tabelle With {.cpMainConnectionProvider = Provider}
        ' Two calls on the same name return 1 and then 2, so each call advances the stored counter
        ' for that name.
        Assert.Equal(1, keys.get_dbkey("Lizenz"))
        Assert.Equal(2, keys.get_dbkey("Lizenz"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Provider.CloseConnection(True)
        Db.Dispose()
    End Sub

End Class
