Namespace QUAVAREL.VV.DB
''' <summary>
''' Record of the table Applikation.
''' </summary>
Public Class clsApplikation
    Inherits clsRecordBase

    Public iApplikationNr As SqlTypes.SqlInt32
    Public sBezeichnung As SqlTypes.SqlString
    Public bNurLizenz, bAktiv As SqlTypes.SqlBoolean
    Public daMutiert_am As SqlTypes.SqlDateTime

End Class
End Namespace
