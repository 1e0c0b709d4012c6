' Migrates licence data row by row. Main calls Get_Param first to load the connection string,
' journal path, simulation flag and five source queries from Params.XML, then opens the journal.
' Queries 1 to 3 feed Migration_1 to Migration_4 according to VTyp and NurLizenz, query 4 feeds
' Migration_4 and query 5 feeds Migration_5. Each migration first calls Create_Lizenzelement to
' find or create a licence, links that licence to a VertragselementApplikation, and moves
' purchases with Update_Lizenzkauf. It then deactivates, detaches or adjusts the old records. The
' module-level keys and the reused vea, lvea and appl objects carry state from one step to the
' next, so the calls must run one after another in the order shown.
Imports LizMig.QUAVAREL
Module Module1
    ''' <summary>
    ''' Main gives SqlConn its connection string. The lookup functions open and close it around each
    ''' fill, and Open would throw if it ran before that assignment.
    ''' </summary>
    Private SqlConn As New SqlClient.SqlConnection
    ''' <summary>
    ''' Holds only the result of the latest Get_Sourcdata call, in the table Main reads as
    ''' Tables(0).
    ''' </summary>
    Private Sourcedaten As DataSet = New DataSet
    Private Connectionstring As String
    Private Journalfile As String
    ''' <summary>
    ''' True only when the Sim node's text is exactly "True", so "true" or "1" turn the flag off.
    ''' </summary>
    Private Sim As Boolean

    Private MainQuery1 As String
    Private MainQuery2 As String
    Private MainQuery3 As String
    Private MainQuery4 As String
    Private MainQuery5 As String

    ''' <summary>
    ''' Key returned by the latest lvea.Add_New. It becomes the new Vertragselementapplikationnr of
    ''' the moved purchases in Update_Lizenzkauf.
    ''' </summary>
    Private LizenzVertragselementApplikationKey As Integer = 0
    ''' <summary>
    ''' Written by Create_Lizenzelement and read right afterwards by Add_New and Update_Lizenzkauf.
    ''' Each migration must call Create_Lizenzelement before those steps, or it would use the
    ''' previous row's licence.
    ''' </summary>
    Private lizenzkey As Integer
    ''' <summary>
    ''' Migration_4 and Migration_5 set this for the current row, and so does Create_Parent. In the
    ''' migrations, a non-zero value chooses the parent path and 0 chooses the row's own
    ''' VertragselementApplikation.
    ''' </summary>
    Private Parentkey As Integer
    ''' <summary>
    ''' Number of the parent VertragselementApplikation, whether found or newly created. It is read
    ''' only when Parentkey is non-zero.
    ''' </summary>
    Private Vertragselementapplikationnr As Integer

    ''' <summary>
    ''' One instance of each is shared by every row. Each migration sets the key and calls
    ''' SelectOne, or Add_New for lvea, before changing and saving the object.
    ''' </summary>
    Private li As New VV.Lizenz.clsLizenz
    Private vea As New VV.DB.clsVertragselementApplikation
    Private lvea As New VV.Lizenz.clsLizenzVertragselementApplikation
    Private appl As New VV.DB.clsApplikation

    ''' <summary>
    ''' Get_Param must run first, because every later step depends on the journal path, the
    ''' connection string and the queries it reads.
    ''' </summary>
    Sub Main()
        '------------------------------------------------
        'Paramter bestimmen
        '------------------------------------------------
        Get_Param()

        ' File number 1 is opened in Output mode, which replaces any existing journal.
        ' FileClose(1) at the end of Main closes it.
        FileOpen(1, Journalfile, OpenMode.Output)

        Printlog("Start: " & Now.ToString)
        Printlog("SQL-Connection: " & Connectionstring)
        Printlog("Simulation: " & Sim.ToString)

        ' The simulation flag is handed over before any migration step runs.
        SimUpdate = Sim
        Printlog("Devider")


        ' SqlConn serves the lookup functions, while Conn serves the record objects and
        ' Update_Lizenzkauf. Both get the same connection string.
        SqlConn.ConnectionString = Connectionstring
        Conn.sConnectionString = Connectionstring

        '------------------------------------------------
        'Migration Typ1
        '------------------------------------------------
        For i As Integer = 1 To 3
            ' Types 1 to 3 each run their own query. If a read fails, Get_Sourcdata has already
            ' logged it, and only that type is skipped.
            If Not Get_Sourcdata(i) Then Continue For
            Printlog("Sourcedatensätze: " & Sourcedaten.Tables(0).Rows.Count.ToString)
            Printlog("Devider")

            Dim dr As DataRow
            For Each dr In Sourcedaten.Tables(0).Rows

                ' The four conditions exclude each other, so each row goes to exactly one
                ' migration. For example, VTyp 12 with NurLizenz False goes to Migration_1, and
                ' VTyp 7 with NurLizenz True goes to Migration_4. Exceptions are not caught here,
                ' so an error in a migration ends the whole run.
                If dr.Item("VTyp") = 12 And dr.Item("NurLizenz") = False Then Call Migration_1(dr)
                If dr.Item("Vtyp") = 12 And dr.Item("NurLizenz") = True Then Call Migration_2(dr)

                If dr.Item("VTyp") <> 12 And dr.Item("NurLizenz") = False Then Call Migration_3(dr)
                If dr.Item("VTyp") <> 12 And dr.Item("NurLizenz") = True Then Call Migration_4(dr)

            Next

            Printlog("Devider")
            Printlog("")
            Printlog("")

        Next

        'Lizenzmigration Typ 2
        If Get_Sourcdata(4) Then
            Printlog("Sourcedatensätze: " & Sourcedaten.Tables(0).Rows.Count.ToString)
            Printlog("Devider")
            Dim dr2 As DataRow
            For Each dr2 In Sourcedaten.Tables(0).Rows
                Migration_4(dr2)
            Next
            Printlog("Devider")
            Printlog("")
            Printlog("")
        End If

        'Lizenzmigration Typ 3
        If Get_Sourcdata(5) Then
            Printlog("Sourcedatensätze: " & Sourcedaten.Tables(0).Rows.Count.ToString)
            Printlog("Devider")
            Dim dr3 As DataRow
            For Each dr3 In Sourcedaten.Tables(0).Rows
                Migration_5(dr3)
            Next
            Printlog("Devider")
            Printlog("")
            Printlog("")
        End If

        FileClose(1)

    End Sub

    ''' <summary>
    ''' Re-points every purchase on veapplnralt to veapplnr and lizenznr in one statement. If no
    ''' purchase matches, nothing changes and no error is raised; a failed statement is raised.
    ''' </summary>
    Public Sub Update_Lizenzkauf(ByVal veapplnr As Integer, ByVal veapplnralt As Integer, ByVal lizenznr As Integer)

        Dim scm As New SqlClient.SqlCommand

        With scm
            .CommandText = "update lizenzkauf set lizenznr=@lizenznr, Vertragselementapplikationnr=@veapplnr where Vertragselementapplikationnr=@veapplnralt"
            .Parameters.AddWithValue("@lizenznr", lizenznr)
            .Parameters.AddWithValue("@veapplnr", veapplnr)
            .Parameters.AddWithValue("@veapplnralt", veapplnralt)
            .CommandType = CommandType.Text
            ' The statement runs on Conn's connection, which Conn.OpenConnection opens, not on
            ' SqlConn.
            .Connection = Conn.scoDBConnection
        End With

        Try
            Conn.OpenConnection()

            scm.ExecuteNonQuery()

            Conn.CloseConnection(True)

        Catch ex As Exception
            ' A failure is written to the journal and raised, so the caller stops before its next step.
            Printlog(ex.Message)
            Throw
        Finally
            scm.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first column of the first entry for the application whose Vertragselementnr is
    ''' not 0, so entries set to -99 still match. 0 means no match; a failed query is raised.
    ''' </summary>
    Public Function Get_VertragselementApplikation_from_Parent(ByVal ID As Integer) As Integer

        'Select Query zum Daten in DataView laden
        Dim sda As New SqlClient.SqlDataAdapter("Select * from vertragselementapplikation where vertragselementnr<>0 and applikationnr=@id", Connectionstring)
        sda.SelectCommand.Parameters.AddWithValue("@id", ID)
        Dim ds As New DataSet

        Try
            ' The adapter was built from a connection string, so Fill opens and closes a
            ' connection of its own. SqlConn is opened only for the length of the Try block.
            SqlConn.Open()
            sda.Fill(ds, "Sourcedaten")

            If ds.Tables(0).Rows.Count > 0 Then
                ' The first column of the first row is converted to Integer. Callers treat this as
                ' the VertragselementApplikation number, and anything other than 0 as a found
                ' parent.
                Return CInt(ds.Tables(0).Rows(0)(0))
            Else
                Return 0
            End If

        Finally
            SqlConn.Close()
            sda.Dispose()
            ds.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up a licence by exact name and returns the first column of the first match. It returns
    ''' 0 when none match; a failed query is raised, so the caller creates no licence for it.
    ''' </summary>
    Public Function Get_Lizenz(ByVal applikationname As String) As Integer

        'Select Query zum Daten in DataView laden
        Dim sda As New SqlClient.SqlDataAdapter("Select * from lizenz where bezeichnung=@bezeichnung", Connectionstring)
        ' A Nothing name is sent as an empty string, so the parameter always carries a value when
        ' the query runs.
        sda.SelectCommand.Parameters.AddWithValue("@bezeichnung", If(applikationname, String.Empty))
        Dim ds As New DataSet

        Try
            SqlConn.Open()
            sda.Fill(ds, "Sourcedaten")

            If ds.Tables(0).Rows.Count > 0 Then
                Return CInt(ds.Tables(0).Rows(0)(0))
            Else
                Return 0
            End If

        Finally
            SqlConn.Close()
            sda.Dispose()
            ds.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Handles VTyp 12 rows that are not NurLizenz. It links the licence to the row's
    ''' VertragselementApplikation, detaches that record with -99, moves its purchases to the new
    ''' link, deactivates the contract element and copies the element's name into the link's remark.
    ''' </summary>
    Public Sub Migration_1(ByRef dr As DataRow)

        Printlog("Typ 1")
        ' Must come first, because Add_New below reads the lizenzkey this call sets.
        Create_Lizenzelement(dr.Item("applikation").ToString)

        vea.cpMainConnectionProvider = Conn
        vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
        ' SelectOne loads the stored record, so bAktiv reflects the database before the link
        ' copies its state.
        vea.SelectOne()

        lvea.cpMainConnectionProvider = Conn
        LizenzVertragselementApplikationKey = lvea.Add_New(lizenzkey, vea.iVertragselementApplikationnr.Value)
        Printlog("--> Beziehung Lizenz Applikation erstellt: " & lvea.iVertragselementApplikationNr.Value.ToString)

        ' An inactive VertragselementApplikation produces an inactive link, so the migration does
        ' not reactivate anything.
        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Printlog("--> Beziehung Lizenz Applikation inaktiviert: " & vea.iVertragselementApplikationnr.Value.ToString)
            Conn.CloseConnection(True)
        End If

        ' The record keeps its own number, so the Update_Lizenzkauf call below can still find
        ' purchases on it by that number.
        vea.iVertragselementnr = -99
        Conn.OpenConnection()

        vea.daMutiert_am = Now
        vea.Update()
        Conn.CloseConnection(True)
        Printlog("--> VertragselementApplikation Verbindung aufgehoben: " & vea.iVertragselementApplikationnr.Value.ToString)


        ' For example, if the old record is 500, Add_New returned 73 and lizenzkey is 9, purchases
        ' on 500 move to 73 with lizenznr 9.
        Update_Lizenzkauf(LizenzVertragselementApplikationKey, vea.iVertragselementApplikationnr.Value, lizenzkey)
        Printlog("--> Lizenzschlüssel migriert: " & vea.iVertragselementApplikationnr.Value.ToString)

        Dim ve As New VV.DB.clsVertragselement

        ve.cpMainConnectionProvider = Conn
        ve.iVertragselementnr = CInt(dr.Item("venr"))
        Conn.OpenConnection()
        ' This SelectOne runs while Conn is open. The element is then saved as inactive, and its
        ' name is stored on the link in the same open connection.
        ve.SelectOne()
        ve.bAktiv = False
        ve.daMutiert_am = Now
        ve.Update()

        lvea.sBemerkung = ve.sBezeichnung.Value
        lvea.Update()

        Conn.CloseConnection(True)

        Printlog("--> Vertragselement gelöscht: " & vea.iVertragselementApplikationnr.Value.ToString)

    End Sub

    ''' <summary>
    ''' Handles VTyp 12 rows marked NurLizenz. It takes the same steps as Migration_1 and also
    ''' clears NurLizenz on the row's application applnr before deactivating the contract element.
    ''' </summary>
    Public Sub Migration_2(ByRef dr As DataRow)

        Printlog("Typ 2")
        Create_Lizenzelement(dr.Item("applikation").ToString)

        vea.cpMainConnectionProvider = Conn
        vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
        vea.SelectOne()

        lvea.cpMainConnectionProvider = Conn
        LizenzVertragselementApplikationKey = lvea.Add_New(lizenzkey, vea.iVertragselementApplikationnr.Value)
        Printlog("--> Beziehung Lizenz Applikation erstellt: " & lvea.iVertragselementApplikationNr.Value.ToString)

        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Printlog("--> Beziehung Lizenz Applikation inaktiviert: " & vea.iVertragselementApplikationnr.Value.ToString)
            Conn.CloseConnection(True)
        End If

        ' Detaching with -99 happens before the purchases are moved, and the record's number stays
        ' the same, so Update_Lizenzkauf still matches on it.
        vea.iVertragselementnr = -99
        vea.daMutiert_am = Now
        Conn.OpenConnection()
        vea.Update()
        Conn.CloseConnection(True)
        Printlog("--> VertragselementApplikation Verbindung aufgehoben: " & vea.iVertragselementApplikationnr.Value.ToString)
        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Conn.CloseConnection(True)
        End If

        Update_Lizenzkauf(LizenzVertragselementApplikationKey, vea.iVertragselementApplikationnr.Value, lizenzkey)
        Printlog("--> Lizenzschlüssel migriert: " & vea.iVertragselementApplikationnr.Value.ToString)


        appl.cpMainConnectionProvider = Conn
        ' applnr names the application record. NurLizenz is cleared on it after the link and the
        ' purchases are in place.
        appl.iApplikationNr = CInt(dr.Item("applnr"))
        appl.SelectOne()
        appl.bNurLizenz = False
        appl.daMutiert_am = Now
        Conn.OpenConnection()
        appl.Update()
        Conn.CloseConnection(True)
        Printlog("--> Applikation Nur Lizenbz entfernt: " & appl.sBezeichnung.ToString)

        Dim ve As New VV.DB.clsVertragselement

        ve.cpMainConnectionProvider = Conn
        ve.iVertragselementnr = CInt(dr.Item("venr"))
        Conn.OpenConnection()
        ve.SelectOne()
        ve.bAktiv = False
        ve.daMutiert_am = Now
        ve.Update()

        lvea.sBemerkung = ve.sBezeichnung.Value
        lvea.Update()

        Conn.CloseConnection(True)

        Printlog("--> Vertragselement gelöscht: " & vea.iVertragselementApplikationnr.Value.ToString)

    End Sub

    ''' <summary>
    ''' Handles rows with a VTyp other than 12 that are not NurLizenz. It only creates the link and
    ''' moves the purchases. The VertragselementApplikation, the contract element and the
    ''' application keep their stored values.
    ''' </summary>
    Public Sub Migration_3(ByRef dr As DataRow)

        Printlog("Typ 3")
        Create_Lizenzelement(dr.Item("applikation").ToString)
        vea.cpMainConnectionProvider = Conn
        vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
        vea.SelectOne()

        lvea.cpMainConnectionProvider = Conn
        LizenzVertragselementApplikationKey = lvea.Add_New(lizenzkey, vea.iVertragselementApplikationnr.Value)
        Printlog("--> Beziehung Lizenz Applikation erstellt: " & lvea.iVertragselementApplikationNr.Value.ToString)

        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Printlog("--> Beziehung Lizenz Applikation inaktiviert: " & vea.iVertragselementApplikationnr.Value.ToString)
            Conn.CloseConnection(True)
        End If

        Update_Lizenzkauf(LizenzVertragselementApplikationKey, vea.iVertragselementApplikationnr.Value, lizenzkey)
        Printlog("--> Lizenzschlüssel migriert: " & vea.iVertragselementApplikationnr.Value.ToString)


    End Sub

    ''' <summary>
    ''' Moves a NurLizenz application's licence to its parent application. Example: appl_parent_id
    ''' 40 has no VertragselementApplikation with a non-zero Vertragselementnr, so one is created
    ''' under VEnr, say number 812. The licence is linked to 812 with key 95. The row's own record
    ''' 500 is marked inactive, its purchases move to 95, and application applnr is deactivated.
    ''' </summary>
    Public Sub Migration_4(ByRef dr As DataRow)


        'Falls Parent nicht vorhanden erstellen----------------------------------------------------------

        Printlog("Typ 4")
        '------------------------------------------------------------------------------------------------
        Try
            ' appl_parent_id is passed straight from the row. If the lookup or the creation
            ' throws, the Catch sets Parentkey to 0 without logging, and the row continues on the
            ' fallback path.
            Parentkey = Get_VertragselementApplikation_from_Parent(dr.Item("appl_parent_id"))

            ' A lookup result of 0 leads to creating a record whose number replaces Parentkey. So
            ' Parentkey stays 0 after this block only if something threw, or if the new record's
            ' number is 0.
            If Parentkey = 0 Then
                Dim neveapp As New VV.Vertrag.clsVertragselementApplikation
                neveapp.Add_New(CInt(dr.Item("VEnr")))
                neveapp.iApplikationnr = CInt(dr.Item("appl_parent_id"))
                ' The remark marks records that this migration created.
                neveapp.sBemerkung = "Datansatz aus Lizenzmigration"
                neveapp.daMutiert_am = Now
                Conn.OpenConnection()
                neveapp.Update()
                Vertragselementapplikationnr = neveapp.iVertragselementApplikationnr.Value
                Parentkey = Vertragselementapplikationnr
                Conn.CloseConnection(True)
            Else
                Vertragselementapplikationnr = Parentkey
            End If
        Catch
            Parentkey = 0
        End Try

        'Lizenzelement erstellen-----------------------------------------------------------------
        Create_Lizenzelement(dr.Item("applikation").ToString)


        'Beziehunge VertragselementApplikation Lizenz erstellen-------------------------------------
        If Parentkey = 0 Then
            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
            vea.SelectOne()
        Else
            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = Vertragselementapplikationnr
            vea.SelectOne()
        End If

        '----Beziehunge VertragselementApplikation Lizenz erstellen-------------------------------------
        lvea.cpMainConnectionProvider = Conn
        LizenzVertragselementApplikationKey = lvea.Add_New(lizenzkey, vea.iVertragselementApplikationnr.Value)
        Printlog("--> Beziehung Lizenz Applikation erstellt: " & lvea.iVertragselementApplikationNr.Value.ToString)

        '--beziehung aufheben--------------------------------------------------------------------
        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Printlog("--> Beziehung Lizenz Applikation inaktiviert: " & vea.iVertragselementApplikationnr.Value.ToString)
            Conn.CloseConnection(True)
        End If

        ' vea is reloaded as the row's own record so that the purchases move off it. Its bAktiv =
        ' False is saved only by the vea.Update further down.
        If Parentkey <> 0 Then
            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
            vea.SelectOne()
            vea.bAktiv = False
        End If

        '------Vertragselementapplikation Key in Lizenzkauf aktualisieren----------------------
        Update_Lizenzkauf(LizenzVertragselementApplikationKey, vea.iVertragselementApplikationnr.Value, lizenzkey)
        Printlog("--> Lizenzschlüssel migriert: " & vea.iVertragselementApplikationnr.Value.ToString)

        '-------Neuen Vertrgslement Applikation updaten----------------------------
        Conn.OpenConnection()
        vea.daMutiert_am = Now
        ' Only the modification time and any bAktiv change are saved. Unlike Migration_1 and
        ' Migration_2, nothing here sets Vertragselementnr to -99.
        vea.Update()
        Conn.CloseConnection(True)

        Printlog("--> VertragselementApplikation Verbindung aufgehoben: " & vea.iVertragselementApplikationnr.Value.ToString)

        '--------Falls Parent ermittelt werden konnte, Applikation direkt anpassen-----------------
        If Parentkey = 0 Then
            appl.cpMainConnectionProvider = Conn
            appl.iApplikationNr = CInt(dr.Item("applnr"))
            appl.SelectOne()
            appl.bNurLizenz = False
            appl.daMutiert_am = Now
            Conn.OpenConnection()
            appl.Update()
            Conn.CloseConnection(True)
            Printlog("--> Applikation NurLizenz entfernt: " & appl.sBezeichnung.ToString)
        Else
            appl.cpMainConnectionProvider = Conn
            appl.iApplikationNr = CInt(dr.Item("applnr"))
            appl.SelectOne()
            appl.bAktiv = False
            appl.daMutiert_am = Now
            Conn.OpenConnection()
            appl.daMutiert_am = Now
            appl.Update()
            Conn.CloseConnection(True)
            Printlog("--> Applikation gelöscht " & appl.sBezeichnung.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Takes the same steps as Migration_4 for query 5 rows: it finds or creates the parent record,
    ''' links the licence there, moves the purchases from the row's own record, and deactivates that
    ''' record and its application. If finding or creating the parent throws, the row is linked on
    ''' its own record and only loses NurLizenz.
    ''' </summary>
    Public Sub Migration_5(ByRef dr As DataRow)

        Printlog("Typ 5")
        '---------------------------------------------------
        '- Parent ermitteln
        '---------------------------------------------------
        Try
            ' Any exception from the lookup or the creation leaves Parentkey at 0, which sends the
            ' rest of the method down the own-record path.
            Parentkey = Get_VertragselementApplikation_from_Parent(dr.Item("appl_parent_id"))

            If Parentkey = 0 Then
                Dim neveapp As New VV.Vertrag.clsVertragselementApplikation
                neveapp.Add_New(CInt(dr.Item("VEnr")))
                neveapp.iApplikationnr = CInt(dr.Item("appl_parent_id"))
                neveapp.sBemerkung = "Datansatz aus Lizenzmigration"
                neveapp.daMutiert_am = Now
                Conn.OpenConnection()
                neveapp.Update()
                Vertragselementapplikationnr = neveapp.iVertragselementApplikationnr.Value
                Parentkey = Vertragselementapplikationnr
                Conn.CloseConnection(True)
            Else
                Vertragselementapplikationnr = Parentkey
            End If
        Catch
            Parentkey = 0
        End Try

        '---------------------------------------------------
        '- Lizenzelement erstellen
        '---------------------------------------------------
        Create_Lizenzelement(dr.Item("applikation").ToString)


        '---------------------------------------------------
        '- VEA Lizenz erstellen 
        '---------------------------------------------------
        If Parentkey = 0 Then
            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
            vea.SelectOne()
        Else
            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = Vertragselementapplikationnr
            vea.SelectOne()
        End If

        lvea.cpMainConnectionProvider = Conn
        LizenzVertragselementApplikationKey = lvea.Add_New(lizenzkey, vea.iVertragselementApplikationnr.Value)
        Printlog("--> Beziehung Lizenz Applikation erstellt: " & lvea.iVertragselementApplikationNr.Value.ToString)
        '---------------------------------------------------
        '- Beziehunge aufheben 
        '---------------------------------------------------

        If vea.bAktiv.Value = False Then
            lvea.bAktiv = False
            Conn.OpenConnection()
            lvea.Update()
            Printlog("--> Beziehung Lizenz Applikation inaktiviert: " & vea.iVertragselementApplikationnr.Value.ToString)
            Conn.CloseConnection(True)
        End If

        ' Reloading the row's own record here means the purchases and the bAktiv change below
        ' apply to the child record, not to the parent.
        If Parentkey <> 0 Then

            vea.cpMainConnectionProvider = Conn
            vea.iVertragselementApplikationnr = CInt(dr.Item("ve_applnr"))
            vea.SelectOne()
            vea.bAktiv = False

        End If
        '---------------------------------------------------
        '- Vertragselementapplikation Key in Lizenzkauf aktualisieren 
        '---------------------------------------------------
        Update_Lizenzkauf(LizenzVertragselementApplikationKey, vea.iVertragselementApplikationnr.Value, lizenzkey)
        Printlog("--> Lizenzschlüssel migriert: " & vea.iVertragselementApplikationnr.Value.ToString)

        '---------------------------------------------------
        '- Neuen VEA updaten
        '---------------------------------------------------
        Conn.OpenConnection()
        vea.daMutiert_am = Now
        vea.Update()
        Conn.CloseConnection(True)
        Printlog("--> VertragselementApplikation Verbindung aufgehoben: " & vea.iVertragselementApplikationnr.Value.ToString)

        '---------------------------------------------------
        '- Alte Applikation deaktivieren
        '---------------------------------------------------
        If Parentkey = 0 Then
            appl.cpMainConnectionProvider = Conn
            appl.iApplikationNr = CInt(dr.Item("applnr"))
            appl.SelectOne()
            appl.bNurLizenz = False
            appl.daMutiert_am = Now
            Conn.OpenConnection()
            appl.Update()
            Conn.CloseConnection(True)
            Printlog("--> Applikation NurLizenz entfernt: " & appl.sBezeichnung.ToString)
        Else
            appl.cpMainConnectionProvider = Conn
            appl.iApplikationNr = CInt(dr.Item("applnr"))
            appl.SelectOne()
            appl.bAktiv = False
            appl.daMutiert_am = Now
            Conn.OpenConnection()
            appl.daMutiert_am = Now
            appl.Update()
            Conn.CloseConnection(True)
            Printlog("--> Applikation gelöscht " & appl.sBezeichnung.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Returns True after a successful fill into Sourcedaten, and False after logging the error. A
    ''' type of 2 to 5 selects MainQuery2 to MainQuery5, and any other value, including 1, runs
    ''' MainQuery1. For example, Get_Sourcdata(4) runs MainQuery4.
    ''' </summary>
    Public Function Get_Sourcdata(ByVal type As Integer) As Boolean

        'Select Query zum Daten in DataView laden
        Dim sda As New SqlClient.SqlDataAdapter(MainQuery1, Connectionstring)
        If type = 2 Then sda.SelectCommand.CommandText = MainQuery2
        If type = 3 Then sda.SelectCommand.CommandText = MainQuery3
        If type = 4 Then sda.SelectCommand.CommandText = MainQuery4
        If type = 5 Then sda.SelectCommand.CommandText = MainQuery5

        ' Clearing first keeps the previous query's result out of Tables(0), which Main reads
        ' after every call that returns True.
        Sourcedaten.Tables.Clear()

        Try
            SqlConn.Open()
            ' Fill creates a table named "Sourcedaten". Because Tables were cleared first, it is
            ' always at index 0.
            sda.Fill(Sourcedaten, "Sourcedaten")
            Printlog("Sourcedaten gelesen.")
            Return True
        Catch ex As Exception
            Printlog("Sourcedaten konnten nicht gelesen werden:" & ex.Message)
            Return False
        Finally
            SqlConn.Close()
            sda.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The result goes into the shared lizenzkey, and the function returns no value. Licences are
    ''' matched by exact name, so two rows with the same applikation text share one licence: the
    ''' first row creates it, and later rows log it as existing. Exceptions from Get_Lizenz reach
    ''' the calling migration.
    ''' </summary>
    Public Function Create_Lizenzelement(ByVal Bezeichnung As String, Optional ByVal Parentid As Integer = 0)

        lizenzkey = Get_Lizenz(Bezeichnung)

        If lizenzkey = 0 Then
            'Lizenz neu erstellen----------------------------------------------------------------
            li.cpMainConnectionProvider = Conn
            ' Parentid defaults to 0, and the third argument is False. Create_Parent passes True
            ' for parent elements.
            lizenzkey = li.Add_New(Bezeichnung, Parentid, False)
            Printlog("--> Lizenzelement erstellt: " & lizenzkey.ToString & " " & Bezeichnung)

        Else
            'Lizenz Bestehend-------------------------------------------------
            Printlog("--> Lizenzelement bestehend: " & lizenzkey.ToString & " " & Bezeichnung)

        End If

    End Function


    Public Function Create_Parent(ByVal Bezeichnung As String)


        ' The text "NULL" or an empty name sets Parentkey to 0 without any database access. This
        ' covers null values that arrive as the text "NULL".
        If Bezeichnung.ToString = "NULL" Or Bezeichnung.ToString = "" Then
            'Kein Parent vorhanden
            Parentkey = 0
        Else
            'Falls Parent nicht vorhanden erstellen----------------------------------------------------------
            Parentkey = Get_Lizenz(Bezeichnung)
            If Parentkey = 0 Then
                'Lizenz neu erstellen----------------------------------------------------------------
                li.cpMainConnectionProvider = Conn
                ' Only names with no licence of their own reach this line. A second call with the
                ' same name finds the first one's record through Get_Lizenz.
                Parentkey = li.Add_New(Bezeichnung, 0, True)
                Printlog("--> Parentelement erstellt: " & Parentkey.ToString & " " & Bezeichnung)
            Else
                'Parent bestehend-------------------------------------------------
                Printlog("--> Parent bestehend: " & Parentkey.ToString & " " & Bezeichnung)
            End If
        End If

    End Function

    Public Function ApplicationPath() As String
        ' The trailing backslash lets callers append a file name directly, as Get_Param does with
        ' Params.XML.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
    End Function

    ''' <summary>
    ''' Load throws if Params.XML is missing next to the executable. A missing node makes
    ''' SelectSingleNode return Nothing, so reading InnerText throws, and Main stops before it opens
    ''' the journal.
    ''' </summary>
    Public Sub Get_Param()

        Dim xmlDocument As New Xml.XmlDocument
        xmlDocument.Load(ApplicationPath() & "Params.XML")

        Connectionstring = xmlDocument.SelectSingleNode("/Configuration/SQLConnectionString").InnerText
        Journalfile = xmlDocument.SelectSingleNode("/Configuration/Journalfile").InnerText
        Sim = xmlDocument.SelectSingleNode("/Configuration/Sim").InnerText = "True"
        MainQuery1 = xmlDocument.SelectSingleNode("/Configuration/MainQuery_Typ1").InnerText
        MainQuery2 = xmlDocument.SelectSingleNode("/Configuration/MainQuery_Typ2").InnerText
        MainQuery3 = xmlDocument.SelectSingleNode("/Configuration/MainQuery_Typ3").InnerText
        MainQuery4 = xmlDocument.SelectSingleNode("/Configuration/MainQuery_Typ4").InnerText
        MainQuery5 = xmlDocument.SelectSingleNode("/Configuration/MainQuery_Typ5").InnerText

    End Sub

End Module
