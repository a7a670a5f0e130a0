Imports NLog

''' <summary>
''' Represents a strongly typed in-memory cache of data.
''' </summary>
Partial Public Class CYNORIXBackgroundQueueDataSet
    Inherits CYNORIXDataSet

#Region "Public constants"

    ''' <summary>Datasetnamn </summary>
    Public Const TXT_DATASETNAME As String = "CYNORIXBackgroundQueueDataSet"

#End Region

#Region "Private local variables"

    ''' <summary>
    ''' Application logger som skriver till placering specifierad i "NLog.config".
    ''' </summary>
    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>Tabellnamn för CYNORIXBackgroundQueue.</summary>
    Private _TableName As String

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Sätter tabellnamn
    ''' </summary>
    Public Overrides Property TableName As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property

    ''' <summary>Tabell för jobbkö.</summary>
    Public ReadOnly Property CYNORIXBackgroundQueue() As CYNORIXBackgroundQueueDataTable
        Get
            Return CType(Me.Tables(CYNORIXBackgroundQueueDataTable.TXT_TABLENAME), CYNORIXBackgroundQueueDataTable)
        End Get
    End Property

#End Region

    Public Sub New()
        MyBase.New()
        Me.TableName = CYNORIXBackgroundQueueDataTable.TXT_TABLENAME
    End Sub

    Protected Friend Overrides Sub InitClass()
        Try
            InitClass(TXT_DATASETNAME, New CYNORIXBackgroundQueueDataTable(), New CYNORIXBackgroundQueueDataSetTableAdapters.CYNORIXBackgroundQueueTableAdapter(), True, False, False)
        Catch ex As Exception
            _logger.ErrorException("Fel vid initiering av dataset CYNORIXBackgroundQueueDataSet.", ex)
            Throw ex
        End Try
    End Sub

End Class
Namespace CYNORIXBackgroundQueueDataSetTableAdapters

    Public Class CYNORIXBackgroundQueueTableAdapter
        Inherits CYNORIXTableAdapter

        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
