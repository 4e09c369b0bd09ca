''' <summary>
''' The optician's access card as the program knows it: owner, group, shop, licence and name, and
''' the 30 permissions that the card holds. Every mc field is text.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class MasterCARD
    Public mcGruppo As String = ""
    Public mcProprietario As String = ""
    Public mcNegozio As String = ""
    Public mcTipoSW As String = ""
    Public mcVersioneSW As String = ""
    Public mcIdLicenza As String = ""
    Public mcCliente As String = ""
    Public msPermessi(29) As MasterPermessi
End Class

''' <summary>
''' One permission of an access card: the code it applies to, its kind, and what it allows.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class MasterPermessi
    Public Codice As String = ""
    Public Tipo As String = ""
    Public Lettura As Boolean
    Public Scrittura As Boolean
    Public Punti As Boolean
End Class
