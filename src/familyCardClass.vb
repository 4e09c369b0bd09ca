''' <summary>
''' Holds one customer record as a flat set of public String fields with no methods, validation or
''' conversion, so every value, numeric or date, is stored and passed as text. The class is exposed
''' to COM clients and carries a declarative demand for the FullTrust permission set.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public Class familyCardClass
    ''' <summary>
    ''' The two identifiers are independent strings; nothing here links them or checks that either
    ''' is unique.
    ''' </summary>
    Public idcard As String
    Public idgestionale As String
    Public nome As String
    Public cognome As String
    ''' <summary>
    ''' Kept as text, so no date format is enforced and callers must agree on one.
    ''' </summary>
    Public data_nascita As String
    Public via As String
    Public citta As String
    Public cap As String
    Public provincia As String
    Public telefono As String
    Public cellulare As String
    Public email As String
    Public montatura_fornitore As String
    Public montatura_modello As String
    Public montatura_colore As String
    Public montatura_calibro As String
    Public montatura_ponte As String
    ''' <summary>
    ''' The osl, odl, osv and odv groups repeat the same five fields, so a field added to one group
    ''' belongs in all four.
    ''' </summary>
    Public lenti_osl_sfero As String
    Public lenti_osl_calibro As String
    Public lenti_osl_asse As String
    Public lenti_osl_prisma As String
    Public lenti_osl_base As String
    Public lenti_odl_sfero As String
    Public lenti_odl_calibro As String
    Public lenti_odl_asse As String
    Public lenti_odl_prisma As String
    Public lenti_odl_base As String
    Public lenti_osv_sfero As String
    Public lenti_osv_calibro As String
    Public lenti_osv_asse As String
    Public lenti_osv_prisma As String
    Public lenti_osv_base As String
    Public lenti_odv_sfero As String
    Public lenti_odv_calibro As String
    Public lenti_odv_asse As String
    Public lenti_odv_prisma As String
    Public lenti_odv_base As String
    Public lenti_od_pr As String
    Public lenti_od_yr As String
    Public lenti_os_pr As String
    Public lenti_os_yr As String
    Public lenti_fornitore As String
    Public lenti_materiale As String
    Public lenti_diametro As String
    Public lenti_colore As String
    Public lenti_classe_filtro As String
    Public lenti_trattamenti As String

    ''' <summary>
    ''' The lac_od and lac_os blocks mirror each other field for field.
    ''' </summary>
    Public lac_od_raggiobase As String
    Public lac_od_raggiobase2 As String
    Public lac_od_diametro As String
    Public lac_od_sfero As String
    Public lac_od_cilindro As String
    Public lac_od_asse As String
    Public lac_od_add As String

    Public lac_os_raggiobase As String
    Public lac_os_raggiobase2 As String
    Public lac_os_diametro As String
    Public lac_os_sfero As String
    Public lac_os_cilindro As String
    Public lac_os_asse As String
    Public lac_os_add As String

    ''' <summary>
    ''' Unassigned fields remain Nothing rather than empty strings.
    ''' </summary>
    Public lac_fornitore As String
    Public lac_colore As String
    Public lac_modello As String
    Public lac_liquidi As String
End Class
