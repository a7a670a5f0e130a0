''' <summary>
''' One export job of the settings file: which Avance databases to read, what to export and the
''' markers of the last export.
''' </summary>
Public Class Exportuppdragdefinition
    Public Property AvanceIni As String
    Public Property Klient As Integer
    Public Property Databasprefix As String
    Public Property Databastyp_Fakt As String
    Public Property Databastyp_Lic As String
    Public Property SQL_Server As String
    Public Property SQL_Authentication As String
    Public Property SQL_Användare As String
    Public Property SQL_Lösenord As String
    Public Property Avance_Databassökväg As String
    Public Property SenasteExport As Date
    Public Property SenasteExport_MaxNummer As String
    Public Property SenasteExport_MinNummer As String
    Public Property SenasteExport_IdNummer As String
    Public Property TidigastDatum As Date
    Public Property ExporteraKunder As Boolean
    Public Property ExporteraFörsäljningshistorik As Boolean
    Public Property CYNORIXKundNr As String
    Public Property Records As Integer
End Class
