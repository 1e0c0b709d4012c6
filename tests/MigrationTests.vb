''' <summary>
''' One run of LizMig.exe over a database that holds a source row of every kind.
''' </summary>
Public Class MigrationRun
    Implements IDisposable

    ''' <summary>
    ''' Entries 1001 to 1007 are the source rows, 1010 the entry of the parent application 10, which
    ''' no query reads; application 11 is a parent without an entry. Purchase n is on entry 100n.
    ''' </summary>
    Public Const Rows As String = "
insert into Vertragselement (Vertragselementnr, Bezeichnung, Typ, Aktiv) values (100, 'Element 1', 12, 1), (101, 'Element 2', 12, 1), (102, 'Element 7', 12, 1), (200, 'Element 3', 5, 1), (201, 'Element 4', 5, 1), (202, 'Element 5', 5, 1), (203, 'Element 6', 5, 1);
insert into Applikation (ApplikationNr, Bezeichnung, NurLizenz, Aktiv, Parent_ID) values (1, 'App 1', 0, 1, null), (2, 'App 2', 1, 1, null), (3, 'App 3', 0, 1, null), (4, 'App 4', 1, 1, null), (5, 'App 5', 1, 1, 10), (6, 'App 6', 1, 1, 11), (7, 'App 7', 1, 1, 10), (10, 'Parent 10', 0, 1, null), (11, 'Parent 11', 0, 1, null);
insert into VertragselementApplikation (VertragselementApplikationnr, Vertragselementnr, Applikationnr, Aktiv) values (1001, 100, 1, 1), (1002, 101, 2, 1), (1003, 200, 3, 1), (1004, 201, 4, 1), (1005, 202, 5, 1), (1006, 203, 6, 1), (1007, 102, 7, 1), (1010, 999, 10, 1);
insert into Lizenzkauf (Lizenzkaufnr, Vertragselementapplikationnr) values (1, 1001), (2, 1002), (3, 1003), (4, 1004), (5, 1005), (6, 1006), (7, 1007);
insert into Lizenz (LizenzNr, Bezeichnung, Aktiv) values (50, 'App 3', 1);
update MyKey_Tabelle set Wert = 100 where Name = 'Lizenz';
update MyKey_Tabelle set Wert = 5000 where Name = 'Vertragselement_Referenz';"

    ''' <summary>
    ''' Fields initialise in order, so the database exists before the single LizMig run on the next
    ''' line. xUnit builds this fixture once for all MigrationTests, so every test reads the same
    ''' migrated data and none may change it.
    ''' </summary>
    Public ReadOnly Db As New Database(Rows)
    ''' <summary>
    ''' Sim is False, so the run writes its changes to the tables.
    ''' </summary>
    Public ReadOnly Journal As String = Db.RunLizMig(False)

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

End Class

''' <summary>
''' Each test checks one part of the outcome of the shared run, using the source rows laid out in
''' MigrationRun.Rows.
''' </summary>
Public Class MigrationTests
    Implements IClassFixture(Of MigrationRun)

    Private ReadOnly Db As Database
    Private ReadOnly Journal As String

    Public Sub New(ByVal run As MigrationRun)
        Db = run.Db
        Journal = run.Journal
    End Sub

    <Fact>
    Public Sub Migration_1_links_a_licence_and_retires_the_entry_and_its_contract_element()
        Dim link As DataRow = Linked(1, 1001, "App 1")
        ' Entry 1001 is element 100 (Typ 12) on App 1 with NurLizenz 0 and no parent. The link's
        ' Bemerkung takes the element's Bezeichnung, "Element 1".
        Assert.Equal("Element 1", link("Bemerkung"))
        Assert.Equal(-99, Db.Rows("VertragselementApplikation", "VertragselementApplikationnr", 1001)(0)("Vertragselementnr"))
        Assert.False(CBool(Db.Rows("Vertragselement", "Vertragselementnr", 100)(0)("Aktiv")))
        ' The journal names the migration type in quotes.
        Assert.Contains("""Typ 1""", Journal)
    End Sub

    <Fact>
    Public Sub Migration_2_also_clears_NurLizenz()
        Assert.Equal("Element 2", Linked(2, 1002, "App 2")("Bemerkung"))
        Assert.Equal(-99, Db.Rows("VertragselementApplikation", "VertragselementApplikationnr", 1002)(0)("Vertragselementnr"))
        Assert.False(CBool(Db.Rows("Vertragselement", "Vertragselementnr", 101)(0)("Aktiv")))
        ' App 2 starts with NurLizenz 1, which is what sets this case apart from migration 1.
        Assert.False(CBool(Db.Rows("Applikation", "ApplikationNr", 2)(0)("NurLizenz")))
    End Sub

    <Fact>
    Public Sub Migration_3_moves_link_and_purchase_only()
        ' Linked is called only for its assertions here; entry 1003 is element 200 (Typ 5) on App
        ' 3 with NurLizenz 0.
        Linked(3, 1003, "App 3")
        Dim entry As DataRow = Db.Rows("VertragselementApplikation", "VertragselementApplikationnr", 1003)(0)
        Assert.Equal(200, entry("Vertragselementnr"))
        Assert.True(CBool(entry("Aktiv")))
        Assert.True(CBool(Db.Rows("Vertragselement", "Vertragselementnr", 200)(0)("Aktiv")))
        Assert.True(CBool(Db.Rows("Applikation", "ApplikationNr", 3)(0)("Aktiv")))
    End Sub

    <Fact>
    Public Sub An_existing_licence_is_reused()
        ' Licence 50 named "App 3" exists in Rows, and Linked's count of one proves that no second
        ' licence named "App 3" was created.
        Assert.Equal(50, Linked(3, 1003, "App 3")("Lizenznr"))
        Assert.Contains("--> Lizenzelement bestehend: 50 App 3", Journal)
    End Sub

    <Fact>
    Public Sub Migration_4_without_parent_keeps_the_own_entry_and_clears_NurLizenz()
        ' App 4 has no Parent_ID, so the link stays on its own entry, 1004, and that entry stays
        ' active.
        Linked(4, 1004, "App 4")
        Assert.True(CBool(Db.Rows("VertragselementApplikation", "VertragselementApplikationnr", 1004)(0)("Aktiv")))
        Dim application As DataRow = Db.Rows("Applikation", "ApplikationNr", 4)(0)
        Assert.False(CBool(application("NurLizenz")))
        Assert.True(CBool(application("Aktiv")))
    End Sub

    <Fact>
    Public Sub Migration_4_links_to_the_entry_of_the_parent_and_retires_the_own_one()
        ' App 5's parent is 10, and the parent's entry 1010 becomes the link's entry.
        Linked(5, 1010, "App 5")
        AssertRetired(1005, 5)
    End Sub

    <Fact>
    Public Sub Migration_4_makes_an_entry_for_a_parent_without_one()
        ' Parent 11 has no entry in Rows, so the only row with Applikationnr 11 is the one the
        ' migration made, carrying element 203 from the child's entry 1006.
        Dim made As DataRow = Db.Rows("VertragselementApplikation", "Applikationnr", 11)(0)
        Assert.Equal("Datansatz aus Lizenzmigration", made("Bemerkung"))
        Assert.Equal(203, made("Vertragselementnr"))
        ' The made entry's number is read back rather than written in the test, because the test
        ' does not fix it.
        Linked(6, made("VertragselementApplikationnr"), "App 6")
        AssertRetired(1006, 6)
    End Sub

    <Fact>
    Public Sub Migration_5_links_to_the_entry_of_the_parent()
        ' Entry 1007 is element 102 (Typ 12) on App 7, a child of 10 with NurLizenz 1, and like
        ' type 4 it links to the parent's entry 1010.
        Linked(7, 1010, "App 7")
        AssertRetired(1007, 7)
        Assert.Contains("""Typ 5""", Journal)
    End Sub

    ''' <summary>
    ''' Asserts that purchase now hangs on a link of entry to the one licence named application,
    ''' and returns the link.
    ''' </summary>
    Private Function Linked(ByVal purchase As Integer, ByVal entry As Object, ByVal application As String) As DataRow
        Dim bought As DataRow = Db.Rows("Lizenzkauf", "Lizenzkaufnr", purchase)(0)
        ' After migration the purchase's Vertragselementapplikationnr column holds the link's
        ' LizenzVEApplNr rather than an entry number, so the link is found through it.
        Dim link As DataRow = Db.Rows("LizenzVertragselementApplikation", "LizenzVEApplNr", bought("Vertragselementapplikationnr"))(0)
        Dim licences As DataRowCollection = Db.Rows("Lizenz", "Bezeichnung", application)
        ' A missing or duplicated licence with that Bezeichnung fails here.
        Assert.Equal(1, licences.Count)
        ' entry is typed Object so that a value read from a DataRow can be passed as it is.
        Assert.Equal(entry, link("VertragselementApplikationNr"))
        Assert.Equal(licences(0)("LizenzNr"), link("Lizenznr"))
        Assert.Equal(link("Lizenznr"), bought("Lizenznr"))
        Return link
    End Function

    Private Sub AssertRetired(ByVal entry As Integer, ByVal application As Integer)
        ' Retiring sets both the application's own entry and the application itself inactive.
        Assert.False(CBool(Db.Rows("VertragselementApplikation", "VertragselementApplikationnr", entry)(0)("Aktiv")))
        Assert.False(CBool(Db.Rows("Applikation", "ApplikationNr", application)(0)("Aktiv")))
    End Sub

End Class

''' <summary>
''' Uses a Database of its own, since the fixture's database has already been migrated.
''' </summary>
Public Class SimulationTests

    <Fact>
    Public Sub Sim_True_keeps_every_record_Update_off_the_tables()
        Using db As New Database(MigrationRun.Rows)
            Assert.Contains("""Simulation: True""", db.RunLizMig(True))
            Assert.Equal(100, db.Rows("VertragselementApplikation", "VertragselementApplikationnr", 1001)(0)("Vertragselementnr"))
            ' A link row for entry 1001 is still expected, with an empty Bemerkung, while none of
            ' the updates that MigrationTests checks are made.
            Assert.Equal("", db.Rows("LizenzVertragselementApplikation", "VertragselementApplikationNr", 1001)(0)("Bemerkung"))
            Assert.True(CBool(db.Rows("Vertragselement", "Vertragselementnr", 100)(0)("Aktiv")))
            Assert.True(CBool(db.Rows("Applikation", "ApplikationNr", 2)(0)("NurLizenz")))
            Assert.True(CBool(db.Rows("Applikation", "ApplikationNr", 5)(0)("Aktiv")))
        End Using
    End Sub

End Class

Public Class SourceQueryTests

    <Fact>
    Public Sub A_source_query_that_fails_is_skipped_and_the_later_ones_still_run()
        Using db As New Database(MigrationRun.Rows)
            ' Breaking MainQuery_Typ1 and MainQuery_Typ4 must make the journal report the failed
            ' read while LizMig still exits with 0.
            Assert.Contains("Sourcedaten konnten nicht gelesen werden", db.RunLizMig(False, 1, 4))
            ' Purchases 1 and 5 keep their entry numbers because their types' queries failed,
            ' while purchases 3 and 7, from types 3 and 5, have moved to link numbers.
            Assert.Equal(1001, db.Rows("Lizenzkauf", "Lizenzkaufnr", 1)(0)("Vertragselementapplikationnr"))
            Assert.NotEqual(1003, db.Rows("Lizenzkauf", "Lizenzkaufnr", 3)(0)("Vertragselementapplikationnr"))
            Assert.Equal(1005, db.Rows("Lizenzkauf", "Lizenzkaufnr", 5)(0)("Vertragselementapplikationnr"))
            Assert.NotEqual(1007, db.Rows("Lizenzkauf", "Lizenzkaufnr", 7)(0)("Vertragselementapplikationnr"))
        End Using
    End Sub

End Class
