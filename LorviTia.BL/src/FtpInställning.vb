''' <summary>
''' The FTP server the exported files are uploaded to.
''' </summary>
Public Class FtpInställning
    Public Property Server As String
    Public Property Användare As String
    Public Property Lösenord As String
    Public Property Passiv As Boolean
    Public Property Fjärrmapp As String
    Public Property Port As Integer
    Public Property Ssl As Boolean
End Class
