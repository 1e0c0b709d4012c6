' Shares one connection provider across the data classes and writes log text to open file number
' 1.
Option Explicit On 

Module Globals
    Public Conn As New QUAVAREL.VV.DB.clsConnectionProvider
    Public SimUpdate As Boolean = False
    Public Sub Printlog(ByVal text As String)
        If text = "Devider" Then text = "----------------------------------------------------------------------------------------------"
        WriteLine(1, text)
    End Sub
End Module
