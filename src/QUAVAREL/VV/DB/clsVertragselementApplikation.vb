Namespace QUAVAREL.VV.DB
''' <summary>
''' Record of the table VertragselementApplikation.
''' </summary>
Public Class clsVertragselementApplikation
    Inherits clsRecordBase

    ''' <summary>
    ''' iVertragselementApplikationnr comes first and so is the key. Trimming the prefix maps it to
    ''' the column VertragselementApplikationnr, and iApplikationnr to Applikationnr.
    ''' </summary>
    Public iVertragselementApplikationnr, iVertragselementnr, iApplikationnr As SqlTypes.SqlInt32
    Public sBemerkung As SqlTypes.SqlString
    Public bAktiv As SqlTypes.SqlBoolean
    Public daErstellt_am, daMutiert_am As SqlTypes.SqlDateTime
    Public iMutierer As SqlTypes.SqlInt32

End Class
End Namespace
