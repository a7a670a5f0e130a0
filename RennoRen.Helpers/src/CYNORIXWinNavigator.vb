' Models a navigation tree of labelled nodes, each a folder or a form, with each node pointing to
' its parent through NavigatorParentID. The typed row reads and writes cells through the
' column-name constants, and the typed table builds those columns with NavigatorID as its primary
' key. The data set registers the table with a navigator adapter and then links NavigatorID to
' NavigatorParentID, which only works after the table is registered under TXT_TABLENAME. AddRow
' must pass values in the same order that InitClass adds the columns. The node-type list pairs
' each enum value with a display name.
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports System.Data.Common
Imports RennoRen
Imports System.Runtime.Serialization
Imports RennoRen.Managers

''' <summary>
''' Row over the navigator table; NavigatorID is checked in CheckItem, and every other column is
''' passed to the base check.
''' </summary>
Public Class CYNORIXWinNavigatorDataRow
    Inherits CYNORIXDataRow
    '===================================
    '============= DataRow =============
    '===================================
#Region " DataRow "

    ''' <summary>
    ''' These constants are the one shared key used by the row properties, the table's column
    ''' accessors and InitClass, so changing one renames that column throughout.
    ''' </summary>
    Public Const COL_NAVIGATOR_ID As String = "NavigatorID"
    Public Const COL_LABEL_NAME As String = "LabelName"
    Public Const COL_FORM_NAME As String = "FormName"
    Public Const COL_FORM_DESC As String = "FormDesc"
    Public Const COL_NODE_TYPE As String = "NodeType"
    Public Const COL_NAVIGATOR_PARENTID As String = "NavigatorParentID"

    ''' <summary>
    ''' Each getter casts the cell with CType, so reading a cell that holds DBNull throws
    ''' InvalidCastException instead of returning 0 or Nothing.
    ''' </summary>
    Public Property NavigatorID() As Long
        Get
            Return CType(Me(COL_NAVIGATOR_ID), Long)
        End Get
        Set(ByVal Value As Long)
            Me(COL_NAVIGATOR_ID) = Value
        End Set
    End Property
    Public Property LabelName() As String
        Get
            Return CType(Me(COL_LABEL_NAME), String)
        End Get
        Set(ByVal value As String)
            Me(COL_LABEL_NAME) = value
        End Set
    End Property
    Public Property FormName() As String
        Get
            Return CType(Me(COL_FORM_NAME), String)
        End Get
        Set(ByVal value As String)
            Me(COL_FORM_NAME) = value
        End Set
    End Property
    Public Property FormDesc() As String
        Get
            Return CType(Me(COL_FORM_DESC), String)
        End Get
        Set(ByVal value As String)
            Me(COL_FORM_DESC) = value
        End Set
    End Property
    ''' <summary>
    ''' The column is stored as Integer and cast to the enum here, so a stored 2 reads as Form and 1
    ''' as Folder.
    ''' </summary>
    Public Property NodeType() As CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum
        Get
            Return CType(Me(COL_NODE_TYPE), CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum)
        End Get
        Set(ByVal value As CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum)
            Me(COL_NODE_TYPE) = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the NavigatorID of the parent node. The column default is 0, which no valid
    ''' NavigatorID can equal because CheckItem rejects values below 1.
    ''' </summary>
    Public Property NavigatorParentID() As Long
        Get
            Return CType(Me(COL_NAVIGATOR_PARENTID), Long)
        End Get
        Set(ByVal Value As Long)
            Me(COL_NAVIGATOR_PARENTID) = Value
        End Set
    End Property


#End Region

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Takes the DataRowBuilder that a DataTable passes when it creates rows.
    ''' </summary>
    Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    ''' <summary>
    ''' Returns an error text for the column, where an empty string means the value passed. For
    ''' example, NavigatorID 0 gives the message and 5 gives "".
    ''' </summary>
    Protected Overrides Function CheckItem(ByVal sColumnName As String, ByRef oValue As Object) As String

        Dim strResult As String = ""

        Select Case sColumnName

            '===================================================================
            '==================== Kontrollera NavigatorID ======================
            '===================================================================
            Case COL_NAVIGATOR_ID
                ' oValue is cast straight to Long, so this branch expects a numeric value.
                If CType(oValue, Long) < 1 Then
                    strResult = "Värdet måste vara större än 0"
                End If

            Case Else
                strResult = MyBase.CheckItem(sColumnName, oValue)

        End Select

        Return strResult
    End Function


End Class


''' <summary>
''' Typed table whose columns and primary key are created in InitClass; the column accessors and
''' FindRow depend on that having run.
''' </summary>
Public Class CYNORIXWinNavigatorDataTable
    Inherits CYNORIXDataTable(Of CYNORIXWinNavigatorDataRow)

    ''' <summary>
    ''' Passed to the base constructor as the table name, and used by the data set to find this
    ''' table in its Tables collection.
    ''' </summary>
    Public Const TXT_TABLENAME = "CYNORIXWinNavigator"
    Private _logger As NLog.Logger

#Region " Tabellkolumner"

    ''' <summary>
    ''' Looks the column up by name, so it returns Nothing until InitClass has added that column.
    ''' </summary>
    Public ReadOnly Property NavigatorIDColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_NAVIGATOR_ID)
        End Get
    End Property
    Public ReadOnly Property LabelNameColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_LABEL_NAME)
        End Get
    End Property
    Public ReadOnly Property FormNameColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_FORM_NAME)
        End Get
    End Property
    Public ReadOnly Property FormDescColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_FORM_DESC)
        End Get
    End Property
    Public ReadOnly Property NodeTypeColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_NODE_TYPE)
        End Get
    End Property
    Public ReadOnly Property NavigatorParentIDColumn() As DataColumn
        Get
            Return Columns(CYNORIXWinNavigatorDataRow.COL_NAVIGATOR_PARENTID)
        End Get
    End Property

#End Region

#Region " Constructors "

    Sub New()
        MyBase.New(TXT_TABLENAME)
        _logger = NLog.LogManager.GetCurrentClassLogger()
    End Sub

    Protected Sub New(ByVal table As DataTable)
        MyBase.New(table)
        _logger = NLog.LogManager.GetCurrentClassLogger()
    End Sub

    ''' <summary>
    ''' Deserialization constructor. Like the other two constructors, it sets the logger that
    ''' InitClass uses when it logs a failure.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        _logger = NLog.LogManager.GetCurrentClassLogger()
    End Sub

#End Region

#Region " Metoder "
    ''' <summary>
    ''' Builds a row from the given values plus two timestamps and adds it to the table. The new row
    ''' is both added and returned.
    ''' </summary>
    Public Function AddRow(ByVal NavigatorID As Long, _
                           ByVal LabelName As String, _
                           ByVal FormName As String, _
                           ByVal FormDesc As String, _
                           ByVal NodeType As CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum, _
                           ByVal NavigatorParentID As Long) As CYNORIXWinNavigatorDataRow

        ' DateTime.Now is read twice, so the two timestamps can differ by a few ticks.
        Dim dtCreationDate As DateTime = DateTime.Now
        Dim dtLastUpdateDate As DateTime = DateTime.Now

        Dim drRow As CYNORIXWinNavigatorDataRow
        drRow = NewRow()
        ' The position of each value must match the column order: the six values passed in come
        ' first, in the order InitClass adds them, and the two timestamps fill the next two
        ' positions.
        drRow.ItemArray = New Object() {NavigatorID,
                                        LabelName,
                                        FormName,
                                        FormDesc,
                                        NodeType,
                                        NavigatorParentID,
                                        dtCreationDate,
                                        dtLastUpdateDate}

        ' Rows.Add enforces the primary-key constraint, so a NavigatorID already in the table
        ' throws ConstraintException and the row is not added.
        Rows.Add(drRow)
        Return drRow
    End Function
    ''' <summary>
    ''' Rows.Find searches on the primary key set up in InitClass and returns Nothing when no row
    ''' has that id.
    ''' </summary>
    Public Overloads Function FindRow(ByVal CYNORIXWinNavigatorID As Long) As CYNORIXWinNavigatorDataRow
        Return CType(Rows.Find(New Object() {CYNORIXWinNavigatorID}), CYNORIXWinNavigatorDataRow)
    End Function

#End Region

    ''' <summary>
    ''' Adds the columns in the order AddRow expects, declares NavigatorID as the primary key, and
    ''' then runs the base initialisation.
    ''' </summary>
    Protected Overrides Sub InitClass()

        Try
            '=======================================================================
            '============================= NavigatorID =============================
            '-----------------------------------------------------------------------
            Dim col As DataColumn
            ' NavigatorID is a sequence counter column, so new ids can be drawn from
            ' CYNORIXSequenceCounter under this table's sequence name.
            col = New CYNORIXSequenceCounterColumn(CYNORIXWinNavigatorDataRow.COL_NAVIGATOR_ID,
                                               "NavigatorID",
                                               GetType(Long),
                                               1L,
                                               1,
                                               False,
                                               True,
                                               CYNORIXDataRow.OrderByEnum.None,
                                               0UI,
                                               Nothing,
                                               Nothing,
                                               True,
                                               MappingType.Element)
            Columns.Add(col)
            ' The last argument, True, makes this constraint the table's PrimaryKey, which
            ' Rows.Find in FindRow needs. The column must already be added before the constraint
            ' can be created.
            Constraints.Add(New UniqueConstraint("PK_CYNORIXWinNavigator", New DataColumn() {col}, True))

            '=======================================================================
            '============================= Label namn  =============================
            '-----------------------------------------------------------------------
            Columns.Add(New CYNORIXDataColumn(CYNORIXWinNavigatorDataRow.COL_LABEL_NAME,
                                            "Navigatorval",
                                            GetType(String),
                                            50,
                                            Nothing,
                                            False,
                                            True,
                                            True,
                                            False,
                                            True,
                                            CYNORIXDataRow.OrderByEnum.Asc,
                                            0UI,
                                            Nothing,
                                            True,
                                            Nothing,
                                            Nothing,
                                            MappingType.Element))
            '=======================================================================
            '============================= Form namn  =============================
            '-----------------------------------------------------------------------
            Columns.Add(New CYNORIXDataColumn(CYNORIXWinNavigatorDataRow.COL_FORM_NAME,
                                            "Formulärnamn",
                                            GetType(String),
                                            500,
                                            Nothing,
                                            True,
                                            True,
                                            True,
                                            False,
                                            True,
                                            CYNORIXDataRow.OrderByEnum.None,
                                            0UI,
                                            Nothing,
                                            True,
                                            Nothing,
                                            Nothing,
                                            MappingType.Element))
            '=======================================================================
            '============================= Beskrivning  =============================
            '-----------------------------------------------------------------------
            Columns.Add(New CYNORIXDataColumn(CYNORIXWinNavigatorDataRow.COL_FORM_DESC,
                                            "Beskrivning",
                                            GetType(String),
                                            100,
                                            Nothing,
                                            True,
                                            True,
                                            True,
                                            False,
                                            True,
                                            CYNORIXDataRow.OrderByEnum.None,
                                            0UI,
                                            Nothing,
                                            True,
                                            Nothing,
                                            Nothing,
                                            MappingType.Element))
            '=======================================================================
            '============================= Nodtyp  =============================
            '-----------------------------------------------------------------------
            Columns.Add(New CYNORIXDataColumn(CYNORIXWinNavigatorDataRow.COL_NODE_TYPE,
                                            "Nodtyp",
                                            GetType(Integer),
                                            -1,
                                            CYNORIXWinNavigatorNodeType.NavigatorNodeTypeEnum.Form,
                                            True,
                                            True,
                                            True,
                                            False,
                                            True,
                                            CYNORIXDataRow.OrderByEnum.None,
                                            0UI,
                                            Nothing,
                                            True,
                                            Nothing,
                                            Nothing,
                                            MappingType.Element))
            '===================================================================
            '==================== Under vilken nod skall detta ingå ============
            '-------------------------------------------------------------------
            Columns.Add(New CYNORIXDataColumn(CYNORIXWinNavigatorDataRow.COL_NAVIGATOR_PARENTID,
                                            "HuvudNod",
                                            GetType(Long),
                                            -1,
                                            0,
                                            False,
                                            True,
                                            True,
                                            False,
                                            True,
                                            CYNORIXDataRow.OrderByEnum.None,
                                            0UI,
                                            Nothing,
                                            True,
                                            Nothing,
                                            Nothing,
                                            MappingType.Element))

            ' Runs only after this table's own columns and key exist.
            MyBase.InitClass()

        Catch ex As Exception
            ' Logs the failure and then rethrows it, so a table that fails to initialise never
            ' goes unnoticed.
            _logger.ErrorException("Fel vid initiering av tabell CYNORIXWinNavigator.", ex)
            Throw ex
        End Try
    End Sub

End Class

Public Class CYNORIXWinNavigatorDataSet
    Inherits CYNORIXDataSet

    '===================================
    '============= DataSet =============
    '===================================
#Region " DataSet "

    ''' <summary>
    ''' Name given to the base InitClass for this data set.
    ''' </summary>
    Public Const TXT_DATASETNAME = "CYNORIXWinNavigatorDataSet"

#End Region

#Region " Dataset proeprties "
    Private _logger As NLog.Logger

    ''' <summary>
    ''' Backing field for TableName; the constructor sets it to the navigator table's name.
    ''' </summary>
    Private _TableName As String
    Public Overrides Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property

#End Region

#Region " Dataset columns "

    ''' <summary>
    ''' Finds the table by name through Tables. This returns Nothing if no table named TXT_TABLENAME
    ''' has been registered.
    ''' </summary>
    Public ReadOnly Property CYNORIXWinNavigator() As CYNORIXWinNavigatorDataTable
        Get
            Return CType(Tables(CYNORIXWinNavigatorDataTable.TXT_TABLENAME), CYNORIXWinNavigatorDataTable)

        End Get
    End Property

#End Region

#Region " Constructors "

    Sub New()
        MyBase.New()
        _logger = NLog.LogManager.GetCurrentClassLogger()
        ' Set after the base constructor has run, so the stored name is the navigator table's name
        ' once construction ends.
        TableName = CYNORIXWinNavigatorDataTable.TXT_TABLENAME
    End Sub

#End Region

#Region " DataSet Initialization "

    Protected Friend Overrides Sub InitClass()

        ' A new table and a new adapter are created on each call, so calling InitClass again
        ' registers fresh instances.
        Try
            '==========================================
            '= Grunduppsättning av formulärmenyn
            '-------------------------------------
            InitClass(TXT_DATASETNAME,
                      New CYNORIXWinNavigatorDataTable,
                      New Helpers.CYNORIXWinNavigatorDataSetTableAdapters.CYNORIXWinNavigatorTableAdapter,
                      False,
                      False,
                      False)

            ' Links NavigatorID to NavigatorParentID. This must run after the InitClass call
            ' above, because CYNORIXWinNavigator finds the table by name.
            AddRelation(CYNORIXWinNavigator.NavigatorIDColumn, CYNORIXWinNavigator.NavigatorParentIDColumn, True)

        Catch ex As Exception
            _logger.ErrorException("Fel vid initiering av dataset CYNORIXWinNavigatorDataSet.", ex)
            Throw ex
        End Try

    End Sub

#End Region

End Class

Namespace CYNORIXWinNavigatorDataSetTableAdapters
    ''' <summary>
    ''' All behaviour comes from CYNORIXTableAdapter; this type gives the data set a
    ''' navigator-specific adapter to create.
    ''' </summary>
    Public Class CYNORIXWinNavigatorTableAdapter
        Inherits CYNORIXTableAdapter

    End Class
End Namespace
''' <summary>
''' För att hantera vilken typ noden skall ha.
''' </summary>
Public Class CYNORIXWinNavigatorNodeType
    Inherits CYNORIXBindingList(Of Integer, String)

    ''' <summary>
    ''' The values are 0, 1 and 2. These integers are what the NodeType column stores, and they are
    ''' the keys of the display-name dictionary.
    ''' </summary>
    Public Enum NavigatorNodeTypeEnum
        None = 0
        Folder
        Form
    End Enum
    ''' <summary>
    ''' Varje enskild typ.
    ''' </summary>
    Private Shared dicCollection As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {
                                                                        {NavigatorNodeTypeEnum.None, "Inget"},
                                                                        {NavigatorNodeTypeEnum.Folder, "Mapp"},
                                                                        {NavigatorNodeTypeEnum.Form, "Formulär"}
                                                                        }
    ''' <summary>
    ''' Nodtyperna och deras namn.
    ''' </summary>
    Public Shared ReadOnly Property ToDictionary() As Dictionary(Of Integer, String)
        Get
            ' Returns the shared dictionary itself, not a copy, so any change a caller makes to it
            ' is seen by every user of this class.
            Return dicCollection
        End Get
    End Property

    ''' <summary>
    ''' Constructor, sätter nodtyperna.
    ''' </summary>
    Sub New()
        ' Each new list is filled from the same shared dictionary, so every instance offers the
        ' same three node types.
        MyBase.New(dicCollection)

    End Sub

End Class
