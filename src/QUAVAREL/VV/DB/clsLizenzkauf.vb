Namespace QUAVAREL.VV.DB
''' <summary>
''' Record of the table Lizenzkauf. Module1 creates one and calls none of its members, so it
''' declares no column; Update_Lizenzkauf writes the table itself.
''' </summary>
Public Class clsLizenzkauf
    Inherits clsRecordBase

End Class
End Namespace
