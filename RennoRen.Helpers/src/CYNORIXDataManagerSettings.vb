' Stores the default connection string as a named entry in an ApplicationSettingsBase, which is
' My.Settings unless a subclass overrides AsmSettings. DefaultConnectionString reads and writes
' through the private PropertyValues indexer, and SetDefaultConnectionString fills it from its
' parts through CYNORIXTableAdapter.BuildConnectionString.
Imports System.Configuration
Imports NLog

''' <summary>
''' Hanterar inställningar för databashanteraren, bland annat standardanslutningssträngen,
''' som sparas i assemblyns inställningar.
''' </summary>
Public Class CYNORIXDataManagerSettings
    'Inställningsnamn
    Private Const TXT_DEF_CONN_STRING As String = "DefaultConnectionString"

    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New()
    End Sub

    Public Sub SetDefaultConnectionString(ByVal dbProvider As String, ByVal dbServer As String, dbClient As String, Optional ByVal sUserID As String = Nothing, Optional ByVal sPassword As String = Nothing, Optional ByVal bSqlTrusted As Boolean = False)
        DefaultConnectionString = CYNORIXTableAdapter.BuildConnectionString(dbProvider, dbServer, dbClient, sUserID, sPassword, bSqlTrusted, Nothing)
    End Sub

    Private Property PropertyValues(ByVal sPropertyName As String) As String
        Get
            Try
                ' Prefers the serialized text and falls back to the property value when that is
                ' empty; any exception, such as an entry that isn't defined, yields Nothing.
                Dim sTempValue As String = AsmSettings.PropertyValues(sPropertyName).SerializedValue
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = AsmSettings.PropertyValues(sPropertyName).PropertyValue
                End If

                Return sTempValue
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' Nothing is stored as an empty string. Each failure falls to the next way of
                ' writing: first adding the property definition, then the settings indexer. Only
                ' when all three fail is the error logged, and it logs the first exception.
                AsmSettings.PropertyValues(sPropertyName).SerializedValue = If(value, "")
            Catch ex As Exception
                Try
                    AsmSettings.Properties.Add(New SettingsProperty(sPropertyName))
                    AsmSettings.PropertyValues(sPropertyName).SerializedValue = If(value, "")
                Catch ex2 As Exception
                    Try
                        AsmSettings(sPropertyName) = If(value, "")
                    Catch ex3 As Exception
                        _logger.ErrorException("Fel vid sätta inställningsvärde för databashanterare " + sPropertyName + ".", ex)
                    End Try
                End Try
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Overridable so that a subclass can point the store at other settings.
    ''' </summary>
    Public Overridable ReadOnly Property AsmSettings As ApplicationSettingsBase
        Get
            Return My.Settings
        End Get
    End Property

    ''' <summary>
    ''' Standardanslutningssträngen som sparas i inställningarna.
    ''' </summary>
    Public Property DefaultConnectionString As String
        Get
            Return PropertyValues(TXT_DEF_CONN_STRING)
        End Get
        Set(ByVal value As String)
            PropertyValues(TXT_DEF_CONN_STRING) = value
        End Set
    End Property
End Class
