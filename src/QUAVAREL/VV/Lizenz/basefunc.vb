' Wraps the data-layer classes for licences and for licence-to-contract-element links with load,
' save, soft-delete, hard-delete and create methods. The data methods point the record at the
' shared Globals.Conn provider, open it around their SelectOne, Update, Insert or Delete call and
' close it again, so callers never handle the connection. New keys come from clsMyKey_Tabelle
' before the insert. Saves and soft deletes stamp the mutation time with Now and set the mutierer
' number to 1. Loading by number fills the fields that the save and delete methods later write
' back.
Imports LizMig.QUAVAREL.VV
Imports LizMig.QUAVAREL.VV.DB
Imports LizMig.QUAVAREL.VV.Vertrag
Imports LizMig.QUAVAREL.VV.Lizenz

Namespace QUAVAREL.VV.Lizenz
Public Class clsLizenz
    Inherits LizMig.QUAVAREL.VV.DB.clsLizenz


#Region "Properties"
    ''' <summary>
    ''' Free-text note for the mutierer, kept apart from the numeric iMutierer column that the save
    ''' methods set to 1.
    ''' </summary>
    Private mMutierer As String									'Textmässiger Vermerk des Mutierers.

#End Region

#Region "Interface"
    '------------------------------------------------------------
    ' Function:			MutiererText As String
    ' Beschreibung:		Setzt oder liest den Wert für den Mutierer.
    '		
    '------------------------------------------------------------
    Public Property MutiererText() As String
        Get
            Return Me.mMutierer
        End Get
        Set(ByVal Value As String)
            Me.mMutierer = Value
        End Set
    End Property

    '------------------------------------------------------------
    ' Sub:				Dispose
    ' Beschreibung:		Kappt als Parent-Prozedur die Ur-Anbindung an die DB.
    '				        
    '------------------------------------------------------------
    Public Overloads Sub Dispose()
        MyBase.Dispose()

    End Sub

    Public Overloads Function get_umgebung(ByVal lizenznr As Integer)
    End Function
    ''' <summary>
    ''' Setting iLizenzNr and calling SelectOne fills the fields for licence Nr. The Finally block
    ''' closes the shared connection even when the select throws.
    ''' </summary>
    Public Overloads Function Get_Lizenz(ByVal Nr As Integer)
        Me.cpMainConnectionProvider = Globals.Conn
        Me.iLizenzNr = Nr
        Globals.Conn.OpenConnection()
        Try
            Me.SelectOne()
            Me.get_umgebung(Me.iLizenzNr.Value)
        Finally
            Globals.Conn.CloseConnection(True)
        End Try

    End Function
    ''' <summary>
    ''' Update writes the fields currently in memory, so the record must have been loaded or
    ''' inserted first. Returns that record's licence number.
    ''' </summary>
    Public Overloads Function Save_Data() As Integer
        Me.cpMainConnectionProvider = Globals.Conn
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Try
            Me.Update()
        Finally
            Globals.Conn.CloseConnection(True)
        End Try

        Return Me.iLizenzNr.Value

    End Function
    ''' <summary>
    ''' Soft delete: the row stays in the table, but bAktiv becomes False. With Basenr 0 the record
    ''' already in memory is deactivated. Any other value reloads that licence through Get_Lizenz
    ''' first.
    ''' </summary>
    Public Overloads Function Delete_Lizenz(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr <> 0 Then
            Me.Get_Lizenz(Basenr)
        End If
        Me.cpMainConnectionProvider = Globals.Conn
        Me.bAktiv = False
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Me.Update()
        Globals.Conn.CloseConnection(True)
    End Function
    ''' <summary>
    ''' Hard delete through the base class. A nonzero Basenr loads that licence first, so the base
    ''' Delete acts on its key.
    ''' </summary>
    Public Overloads Function Delete(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr <> 0 Then
            Me.Get_Lizenz(Basenr)
        End If
        Me.cpMainConnectionProvider = Globals.Conn
        Globals.Conn.OpenConnection()
        MyBase.Delete()
        Globals.Conn.CloseConnection(True)

    End Function

    ''' <summary>
    ''' Inserts a new active licence and returns its key. The key is drawn from the "Lizenz" counter
    ''' before any field is set, and Parentid defaults to 0.
    ''' </summary>
    Public Function Add_New(ByVal bezeichnung As String, Optional ByVal Parentid As Integer = 0, Optional ByVal Strukturelement As Boolean = False) As Integer
        Dim idDB As New clsMyKey_Tabelle
        idDB.cpMainConnectionProvider = Globals.Conn
        Dim lngNr As Long = idDB.get_dbkey("Lizenz")
        idDB.Dispose()
        Me.iLizenzNr = lngNr
        Me.sBezeichnung = bezeichnung
        Me.sBeschreibung = ""
        Me.iParentID = Parentid
        Me.bAktiv = True
        Me.daErstellt_am = Now
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Me.iSecurityLevelNr = 0
        Me.bStrukturelement = Strukturelement
        Me.cpMainConnectionProvider = Globals.Conn
        Me.iVertragselementApplikationnr = 0

        If Parentid <> 0 Then
            Me.iParentID = Parentid
        End If


        Globals.Conn.OpenConnection()
        Me.Insert()
        Globals.Conn.CloseConnection(True)
        Return lngNr
    End Function
#End Region
End Class
''' <summary>
''' Link record tying a licence to a contract element application, with the same load, save, delete
''' and create pattern as clsLizenz.
''' </summary>
Public Class clsLizenzVertragselementApplikation
    Inherits LizMig.QUAVAREL.VV.DB.clsLizenzVertragselementApplikation

#Region "Interface"

    Public Overloads Sub Get_Data(ByVal BaseNr As Integer)
        Me.cpMainConnectionProvider = Globals.Conn
        Me.iLizenzVEApplNr = BaseNr
        Globals.Conn.OpenConnection()
        Me.SelectOne()
        Globals.Conn.CloseConnection(True)
    End Sub
    ''' <summary>
    ''' Unlike clsLizenz.Save_Data, this returns the licence number the link points to, not the
    ''' link's own key iLizenzVEApplNr.
    ''' </summary>
    Public Overloads Function Save_Data() As Integer
        Me.cpMainConnectionProvider = Globals.Conn
        Me.daMutiert_am = Now()
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Me.Update()
        Globals.Conn.CloseConnection(True)
        Return Me.iLizenznr.Value
    End Function
    Public Overloads Function Delete_LizenzVertragselementApplikation(Optional ByVal Basenr As Integer = 0) As Integer
        Me.cpMainConnectionProvider = Globals.Conn
        ' Only a positive Basenr triggers a reload. Zero or a negative value keeps the record
        ' already in memory.
        If Basenr > 0 Then
            Me.Get_Data(Basenr)
        End If
        Me.bAktiv = False
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Globals.Conn.OpenConnection()
        Me.Update()
        Globals.Conn.CloseConnection(True)
    End Function

    Public Overloads Function Delete(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr > 0 Then
            Me.Get_Data(Basenr)
        End If
        Me.cpMainConnectionProvider = Globals.Conn
        Globals.Conn.OpenConnection()
        MyBase.Delete()
        Globals.Conn.CloseConnection(True)
    End Function
    ''' <summary>
    ''' Inserts an active link between Lizenznr and VertragselementApplikationnr under a key drawn
    ''' from the "LizenzVertragselementApplikation" counter, and returns that key.
    ''' </summary>
    Public Function Add_New(ByVal Lizenznr As Integer, ByVal VertragselementApplikationnr As Integer) As Integer
        Dim idDB As New clsMyKey_Tabelle
        idDB.cpMainConnectionProvider = Globals.Conn
        Dim lngNr As Long = idDB.get_dbkey("LizenzVertragselementApplikation")
        idDB.Dispose()
        Me.iLizenzVEApplNr = lngNr
        Me.iVertragselementApplikationNr = VertragselementApplikationnr
        Me.iLizenznr = Lizenznr
        Me.sBemerkung = ""
        Me.bAktiv = True
        Me.daErstellt_am = Now
        Me.daMutiert_am = Now
        Me.iMutierer = 1
        Me.cpMainConnectionProvider = Globals.Conn
        Globals.Conn.OpenConnection()
        Me.Insert()
        Globals.Conn.CloseConnection(True)
        Return lngNr
    End Function
#End Region

End Class
End Namespace
