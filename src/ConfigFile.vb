''' <summary>
''' The program's settings as read from setup\config.txt (or an older program's .conf file); the
''' page gets it through setDatabasePath.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class ConfigFile
    Public path As String = ""
    Public dbpath As String = ""
    Public dbArchivioExists As Boolean
    Public dbBsmartExists As Boolean
    Public contactid As Integer
    Public panellog As Boolean
End Class
