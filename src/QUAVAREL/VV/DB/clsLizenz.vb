Namespace QUAVAREL.VV.DB
''' <summary>
''' Record of the table Lizenz.
''' </summary>
Public Class clsLizenz
    Inherits clsRecordBase

    ''' <summary>
    ''' Declared first, so clsRecordBase takes it as the key in SelectOne, Update and Delete. Its
    ''' column is LizenzNr, which is the name without the lowercase prefix.
    ''' </summary>
    Public iLizenzNr As SqlTypes.SqlInt32
    Public sBezeichnung, sBeschreibung As SqlTypes.SqlString
    Public iParentID As SqlTypes.SqlInt32
    Public bAktiv As SqlTypes.SqlBoolean
    Public daErstellt_am, daMutiert_am As SqlTypes.SqlDateTime
    Public iMutierer, iSecurityLevelNr As SqlTypes.SqlInt32
    Public bStrukturelement As SqlTypes.SqlBoolean
    Public iVertragselementApplikationnr As SqlTypes.SqlInt32

End Class
End Namespace
