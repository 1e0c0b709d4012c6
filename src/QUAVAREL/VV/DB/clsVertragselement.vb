Namespace QUAVAREL.VV.DB
''' <summary>
''' Record of the table Vertragselement.
''' </summary>
Public Class clsVertragselement
    Inherits clsRecordBase

    Public iVertragselementnr As SqlTypes.SqlInt32
    Public sBezeichnung As SqlTypes.SqlString
    Public bAktiv As SqlTypes.SqlBoolean
    Public daMutiert_am As SqlTypes.SqlDateTime

End Class
End Namespace
