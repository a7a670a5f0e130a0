' Extends DataColumn with column metadata kept in ExtendedProperties, each value stored under a
' boxed ExtendedPropertyEnum key. The typed properties read that collection with a fixed default
' when a key is absent, and add or replace the entry on write, so the metadata moves with the
' collection whenever it is copied. Four constructor overloads delegate to the full
' seventeen-argument constructor and take the caption from the column name. Clone and GetClone
' build a copy and then merge the extended properties over it with CopyExtendedProperties.
' SortExpression turns per-column OrderBy and SortOrder entries into a sort string, and
' SetDefaultValue normalizes a default before assigning DefaultValue.
Partial Public Class CYNORIXDataColumn
    Inherits DataColumn

#Region "Public Objects"

    ''' <summary>
    ''' Each member is the key under which one property's value is stored in ExtendedProperties.
    ''' PropertyCollection compares keys with Equals, and a boxed enum equals only a value of the
    ''' same enum type. An entry stored under a plain Byte or Integer 0 is therefore not found by
    ''' the Insertable lookup, so always use these members as keys.
    ''' </summary>
    Public Enum ExtendedPropertyEnum As Byte
        Insertable = 0
        Updateable = 1
        Selectable = 2
        ListOfValues = 3
        OrderBy = 4
        SortOrder = 5
        SourceName = 6
        SourceExpression = 7
        SequenceEnabled = 8
        SequenceStart = 9
        SequenceStep = 10
        SequenceGetMax = 11
        SequenceName = 12
        FiniteState = 13
        CreatedDate = 14
        RevisionDate = 15
        RowIndexNumber = 16
        IsIncrement = 17
        IsIdentity = 18
        IdentityStep = 19
        IdentitySeed = 20
        ColumnMapping = 21
    End Enum

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Like each Boolean property below, an absent key reads as False. The setter adds the entry on
    ''' the first write and replaces it afterwards, so Add never meets an existing key, which
    ''' PropertyCollection would reject.
    ''' </summary>
    Public Property Insertable() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Insertable) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.Insertable))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Insertable) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.Insertable) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.Insertable, value)
            End If
        End Set
    End Property

    Public Property Updateable() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Updateable) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.Updateable))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Updateable) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.Updateable) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.Updateable, value)
            End If
        End Set
    End Property

    Public Property Selectable() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Selectable) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.Selectable))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.Selectable) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.Selectable) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.Selectable, value)
            End If
        End Set
    End Property

    Public Property ListOfValues() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.ListOfValues) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.ListOfValues))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.ListOfValues) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.ListOfValues) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.ListOfValues, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored OrderByEnum value is converted through Byte and back to the enum, so its numeric
    ''' value must lie between 0 and 255. A missing key reads as OrderByEnum.None.
    ''' </summary>
    Public Property OrderBy() As CYNORIXDataRow.OrderByEnum
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.OrderBy) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.OrderBy), Byte)
            Else
                Return CYNORIXDataRow.OrderByEnum.None
            End If
        End Get
        Set(ByVal value As CYNORIXDataRow.OrderByEnum)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.OrderBy) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.OrderBy) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.OrderBy, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero, the value when nothing is stored, counts as unset; SortExpression moves such columns
    ''' behind every positioned column.
    ''' </summary>
    Public Property SortOrder() As UInteger
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SortOrder) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SortOrder), UInteger)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInteger)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SortOrder) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SortOrder) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SortOrder, value)
            End If
        End Set
    End Property

    Public Property SourceName() As String
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SourceName) Then
                Return CStr(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SourceName))
            Else
                ' Unlike SourceExpression, an absent key reads as an empty string rather than
                ' Nothing.
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SourceName) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SourceName) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SourceName, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parameter only affects reads; the setter stores the value unchanged whatever
    ''' bConnectionIsSql is.
    ''' </summary>
    Public Property SourceExpression(Optional ByVal bConnectionIsSql As Boolean = True) As String
        Get
            ' There is no Contains check here: a missing key makes Item return Nothing, and CStr
            ' keeps it Nothing.
            Dim sResult As String = CStr(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SourceExpression))
            ' With bConnectionIsSql False, any expression containing NVARCHAR(MAX) in any letter
            ' case is suppressed. "CAST(x AS nvarchar(max))" returns Nothing, while the same read
            ' with True returns it unchanged.
            If Not bConnectionIsSql AndAlso Not String.IsNullOrEmpty(sResult) AndAlso sResult.ToUpper().Contains("NVARCHAR(MAX)") Then
                sResult = Nothing
            End If
            Return sResult
        End Get
        Set(ByVal value As String)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SourceExpression) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SourceExpression) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SourceExpression, value)
            End If
        End Set
    End Property

    Public Property SequenceEnabled() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceEnabled) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceEnabled))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceEnabled) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceEnabled) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SequenceEnabled, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' SequenceStart, SequenceStep and SequenceName are only stored here and read back as 0, 0 and
    ''' an empty string when absent. This class attaches no further behaviour to them.
    ''' </summary>
    Public Property SequenceStart() As Long
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceStart) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceStart), Long)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Long)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceStart) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceStart) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SequenceStart, value)
            End If
        End Set
    End Property

    Public Property SequenceStep() As Integer
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceStep) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceStep), Integer)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceStep) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceStep) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SequenceStep, value)
            End If
        End Set
    End Property

    Public Property SequenceGetMax() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceGetMax) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceGetMax))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceGetMax) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceGetMax) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SequenceGetMax, value)
            End If
        End Set
    End Property

    Public Property SequenceName() As String
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceName) Then
                Return CStr(Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceName))
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.SequenceName) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.SequenceName) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.SequenceName, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' FiniteState, CreatedDate, RevisionDate and RowIndexNumber are all plain Boolean entries that
    ''' read False when absent.
    ''' </summary>
    Public Property FiniteState() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.FiniteState) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.FiniteState))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.FiniteState) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.FiniteState) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.FiniteState, value)
            End If
        End Set
    End Property

    Public Property CreatedDate() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.CreatedDate) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.CreatedDate))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.CreatedDate) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.CreatedDate) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.CreatedDate, value)
            End If
        End Set
    End Property

    Public Property RevisionDate() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.RevisionDate) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.RevisionDate))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.RevisionDate) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.RevisionDate) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.RevisionDate, value)
            End If
        End Set
    End Property

    Public Property RowIndexNumber() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.RowIndexNumber) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.RowIndexNumber))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.RowIndexNumber) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.RowIndexNumber) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.RowIndexNumber, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set to True by the CYNORIXAutoIncrementColumn constructor, which also drives DataColumn's
    ''' own AutoIncrementSeed and AutoIncrementStep.
    ''' </summary>
    Public Property IsIncrement() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IsIncrement) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.IsIncrement))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IsIncrement) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.IsIncrement) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.IsIncrement, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set to True by the CYNORIXAutoIdentityColumn constructor. That constructor also sets
    ''' DataColumn's AutoIncrementSeed and AutoIncrementStep to -1, so IdentitySeed and IdentityStep
    ''' below are kept apart from them.
    ''' </summary>
    Public Property IsIdentity() As Boolean
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IsIdentity) Then
                Return CBool(Me.ExtendedProperties.Item(ExtendedPropertyEnum.IsIdentity))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IsIdentity) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.IsIdentity) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.IsIdentity, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Long like DataColumn's seed, whereas IdentityStep is an Integer; both read 0 when absent.
    ''' </summary>
    Public Property IdentitySeed() As Long
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IdentitySeed) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.IdentitySeed), Long)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Long)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IdentitySeed) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.IdentitySeed) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.IdentitySeed, value)
            End If
        End Set
    End Property

    Public Property IdentityStep() As Integer
        Get
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IdentityStep) Then
                Return CType(Me.ExtendedProperties.Item(ExtendedPropertyEnum.IdentityStep), Integer)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.IdentityStep) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.IdentityStep) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.IdentityStep, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors the base mapping into ExtendedProperties, so any copy of the extended properties
    ''' carries it too.
    ''' </summary>
    Public Overrides Property ColumnMapping() As MappingType
        Get
            ' The base value is authoritative: every read overwrites the stored entry with it, so
            ' this getter changes ExtendedProperties as a side effect.
            Dim eResult As MappingType = MyBase.ColumnMapping
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.ColumnMapping) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.ColumnMapping) = eResult
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.ColumnMapping, eResult)
            End If
            Return eResult
        End Get
        Set(ByVal value As MappingType)
            ' The base is set first, so if DataColumn rejects the value the stored entry is left
            ' as it was.
            MyBase.ColumnMapping = value
            If Me.ExtendedProperties.Contains(ExtendedPropertyEnum.ColumnMapping) Then
                Me.ExtendedProperties.Item(ExtendedPropertyEnum.ColumnMapping) = value
            Else
                Me.ExtendedProperties.Add(ExtendedPropertyEnum.ColumnMapping, value)
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sColumnName As String, Optional ByVal oDefaultValue As Object = Nothing,
                   Optional ByVal bAllowDBNull As Boolean = True, Optional ByVal bInsertable As Boolean = True, Optional ByVal bUpdateable As Boolean = True,
                   Optional ByVal bReadOnly As Boolean = False, Optional ByVal bListOfValues As Boolean = True,
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, Optional ByVal iSortOrder As UInteger = 0,
                   Optional ByVal sSourceName As String = Nothing, Optional ByVal bSelectable As Boolean = True,
                   Optional ByVal sExpression As String = Nothing, Optional ByVal sSourceExpression As String = Nothing, Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' The caption equals the column name, DataType is Object and the maximum length is -1; the
        ' remaining arguments pass through in order.
        Me.New(sColumnName, sColumnName, GetType(Object), -1, oDefaultValue,
               bAllowDBNull, bInsertable, bUpdateable, bReadOnly, bListOfValues,
               eOrderBy, iSortOrder, sSourceName, bSelectable, sExpression, sSourceExpression, eColumnMapping)
    End Sub

    Public Sub New(ByVal sColumnName As String, ByVal dataType As System.Type, Optional ByVal iMaxLength As Integer = -1, Optional ByVal oDefaultValue As Object = Nothing,
                   Optional ByVal bAllowDBNull As Boolean = True, Optional ByVal bInsertable As Boolean = True, Optional ByVal bUpdateable As Boolean = True,
                   Optional ByVal bReadOnly As Boolean = False, Optional ByVal bListOfValues As Boolean = True,
                   Optional ByVal eOrderBy As CYNORIXDataRow.OrderByEnum = CYNORIXDataRow.OrderByEnum.None, Optional ByVal iSortOrder As UInteger = 0,
                   Optional ByVal sSourceName As String = Nothing, Optional ByVal bSelectable As Boolean = True,
                   Optional ByVal sExpression As String = Nothing, Optional ByVal sSourceExpression As String = Nothing, Optional ByVal eColumnMapping As MappingType = MappingType.Element)
        ' Same as the previous overload, but with an explicit DataType and maximum length.
        Me.New(sColumnName, sColumnName, dataType, iMaxLength, oDefaultValue,
               bAllowDBNull, bInsertable, bUpdateable, bReadOnly, bListOfValues,
               eOrderBy, iSortOrder, sSourceName, bSelectable, sExpression, sSourceExpression, eColumnMapping)
    End Sub

    Public Sub New(ByVal sColumnName As String, ByVal dataType As System.Type, ByVal sExpression As String)
        ' Shortcut for a computed column. It passes True in the bAllowDBNull, bInsertable,
        ' bUpdateable, bListOfValues and bSelectable positions, and literal 0 for order-by and
        ' sort order.
        Me.New(sColumnName, sColumnName, dataType, -1, Nothing, True, True, True, False, True, 0, 0, Nothing, True, sExpression, Nothing, MappingType.Element)
    End Sub

    Public Sub New(ByVal sColumnName As String, ByVal dataType As System.Type, ByVal sExpression As String, ByVal eColumnMapping As MappingType)
        ' Identical to the previous overload, except that the caller chooses the column mapping.
        Me.New(sColumnName, sColumnName, dataType, -1, Nothing, True, True, True, False, True, 0, 0, Nothing, True, sExpression, Nothing, eColumnMapping)
    End Sub

#End Region

#Region "Private or Friend Objects"

    ''' <summary>
    ''' Merges rather than replaces: every key from fromProperties overwrites or is added to
    ''' toProperties, and keys present only in toProperties stay. Both collections must be non-null.
    ''' </summary>
    Protected Friend Shared Sub CopyExtendedProperties(ByVal fromProperties As PropertyCollection, ByVal toProperties As PropertyCollection)
        Dim propertyEnumerator As Collections.IDictionaryEnumerator = fromProperties.GetEnumerator
        Dim property_ As Object
        While propertyEnumerator.MoveNext
            ' Each entry is a boxed DictionaryEntry, whose Key and Value are reached by late
            ' binding below.
            property_ = propertyEnumerator.Current
            If toProperties.Contains(property_.key) Then
                toProperties.Item(property_.key) = property_.value
            Else
                toProperties.Add(property_.key, property_.value)
            End If
        End While
    End Sub

    Public Overridable Function Clone() As CYNORIXDataColumn
        ' The result is always an CYNORIXDataColumn, even when the source is a derived column
        ' type. Reading Me.ColumnMapping here also refreshes the stored mapping before it is
        ' copied.
        Dim dcClone As System.Data.DataColumn = New CYNORIXDataColumn(Me.ColumnName, Me.Caption, Me.DataType, Me.MaxLength, Me.DefaultValue, Me.AllowDBNull, True, True, Me.ReadOnly, True, 0, 0, Nothing, True, Me.Expression, Nothing, Me.ColumnMapping)
        ' This overwrites keys the constructor already wrote, so every entry the source holds wins
        ' over the fixed True, 0 and Nothing arguments above. Only keys the source lacks keep what
        ' the constructor produced.
        CopyExtendedProperties(Me.ExtendedProperties, dcClone.ExtendedProperties)
        ' dcClone is typed DataColumn but holds the CYNORIXDataColumn created above, so the
        ' implicit narrowing on return succeeds.
        Return dcClone
    End Function

    ''' <summary>
    ''' A null argument gives Nothing. An argument typed DataColumn that holds a CYNORIXDataColumn
    ''' reaches its overridable Clone, so a derived class's override is used.
    ''' </summary>
    Public Shared Function GetClone(ByVal dcColumn As System.Data.DataColumn) As System.Data.DataColumn
        Dim dcResult As System.Data.DataColumn = Nothing
        If Not dcColumn Is Nothing Then
            Try
                ' A plain DataColumn makes this cast throw InvalidCastException. The Catch takes
                ' any exception, so one raised inside Clone also ends in the fallback.
                dcResult = CType(dcColumn, CYNORIXDataColumn).Clone
            Catch ex As Exception
                ' The fallback copies the main settings by hand into a column that belongs to no
                ' table, then merges ExtendedProperties with the same rule Clone uses.
                dcResult = New System.Data.DataColumn(dcColumn.ColumnName, dcColumn.DataType, dcColumn.Expression)
                dcResult.Caption = dcColumn.Caption
                dcResult.MaxLength = dcColumn.MaxLength
                dcResult.DefaultValue = dcColumn.DefaultValue
                dcResult.AllowDBNull = dcColumn.AllowDBNull
                dcResult.ReadOnly = dcColumn.ReadOnly
                dcResult.Expression = dcColumn.Expression
                dcResult.ColumnMapping = dcColumn.ColumnMapping
                CopyExtendedProperties(dcColumn.ExtendedProperties, dcResult.ExtendedProperties)
            End Try
        End If
        Return dcResult
    End Function

    ''' <summary>
    ''' This overload is picked at compile time for arguments typed as CYNORIXDataColumn, so no
    ''' cast or fallback is involved.
    ''' </summary>
    Public Shared Function GetClone(ByVal dcColumn As CYNORIXDataColumn) As CYNORIXDataColumn
        If dcColumn Is Nothing Then
            Return Nothing
        Else
            Return dcColumn.Clone
        End If
    End Function

    ''' <summary>
    ''' Matches by name, not by reference, ignoring letter case: a column named "ID" counts as a key
    ''' column when the table's key holds "id". Returns False for a detached column or a table with
    ''' no primary key.
    ''' </summary>
    Protected Friend Function IsPrimaryKey() As Boolean
        Dim bResult As Boolean = False
        Dim dcPrimaryKey As CYNORIXDataColumn
        If Not Me.Table Is Nothing AndAlso Not Me.Table.PrimaryKey Is Nothing AndAlso Me.Table.PrimaryKey.Length > 0 Then
            For Each dcPrimaryKeyColumn As System.Data.DataColumn In Me.Table.PrimaryKey
                ' Every primary-key column must be an CYNORIXDataColumn, otherwise this cast
                ' throws.
                dcPrimaryKey = CType(dcPrimaryKeyColumn, CYNORIXDataColumn)
                If Me.ColumnName.ToLower = dcPrimaryKey.ColumnName.ToLower Then
                    bResult = True
                    Exit For
                End If
            Next
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Groups ordered columns by SortOrder and joins the groups in ascending key order. Example: A
    ''' (SortOrder 2), B (0), C (1) and D (2), all with OrderBy set, give keys 1: C; 2: A, D;
    ''' UInteger.MaxValue: B. The result is "[C] x, [A] x, [D] x, [B] x", where x is each column's
    ''' OrderBy member name. A null table returns Nothing, and a table with no ordered column
    ''' returns an empty string.
    ''' </summary>
    Protected Friend Shared Function SortExpression(ByVal dtTable As System.Data.DataTable) As String
        Dim sortOrder As SortedDictionary(Of UInteger, String) = New SortedDictionary(Of UInteger, String)
        Dim dcColumn As CYNORIXDataColumn
        Dim sResult As String = Nothing
        Dim uiOrderPostion As UInteger
        If Not dtTable Is Nothing AndAlso Not dtTable.Columns Is Nothing Then
            For Each dcTableColumn As System.Data.DataColumn In dtTable.Columns
                ' Every column of the table must be an CYNORIXDataColumn, otherwise this cast
                ' throws.
                dcColumn = CType(dcTableColumn, CYNORIXDataColumn)
                ' Reads the raw entries rather than the OrderBy and SortOrder properties, so this
                ' comparison and the conversions below run late-bound on whatever object is
                ' stored.
                If dcColumn.ExtendedProperties(ExtendedPropertyEnum.OrderBy) <> CYNORIXDataRow.OrderByEnum.None Then
                    sResult = "[" & dcColumn.ColumnName & "] " & dcColumn.ExtendedProperties(ExtendedPropertyEnum.OrderBy).ToString
                    uiOrderPostion = dcColumn.ExtendedProperties(ExtendedPropertyEnum.SortOrder)
                    ' Zero means unset and is moved behind every positioned column. Ties share one
                    ' key and are joined in the table's column order.
                    If uiOrderPostion < 1 Then uiOrderPostion = UInteger.MaxValue
                    If sortOrder.ContainsKey(uiOrderPostion) Then
                        sortOrder(uiOrderPostion) = sortOrder(uiOrderPostion) & ", " & sResult
                    Else
                        sortOrder.Add(uiOrderPostion, sResult)
                    End If
                End If
            Next
            ' sResult still holds the last column's fragment; without this reset, that fragment
            ' would appear twice in the joined string.
            sResult = ""
            For Each uiOrderPostion In sortOrder.Keys
                sResult += CStr(IIf(String.IsNullOrEmpty(sResult), "", ", ")) & sortOrder.Item(uiOrderPostion)
            Next
        End If
        Return sResult
    End Function

    Protected Function SortExpression() As String
        ' A column not yet added to a table passes Nothing and gets Nothing back.
        Return SortExpression(Me.Table)
    End Function

    ''' <summary>
    ''' A null or DBNull default is kept as given, except on a Boolean column, which gets False. The
    ''' ElseIf pairs with the outer null check, so a non-null value for a Boolean column is assigned
    ''' unchanged.
    ''' </summary>
    Protected Friend Sub SetDefaultValue(ByVal oDefaultValue As Object)
        If Not oDefaultValue Is Nothing AndAlso Not oDefaultValue Is DBNull.Value Then
            ' Date defaults are clamped into the range from CYNORIXDataRow.SQL_MIN_DATE to
            ' SQL_MAX_DATE; a value below the minimum becomes the minimum, and one above the
            ' maximum becomes the maximum. CDate throws for a value it cannot convert.
            If Me.DataType Is GetType(Date) Then
                If CDate(oDefaultValue) < CYNORIXDataRow.SQL_MIN_DATE Then
                    oDefaultValue = CYNORIXDataRow.SQL_MIN_DATE
                ElseIf CDate(oDefaultValue) > CYNORIXDataRow.SQL_MAX_DATE Then
                    oDefaultValue = CYNORIXDataRow.SQL_MAX_DATE
                End If
            End If
        ElseIf Me.DataType Is GetType(Boolean) Then
            oDefaultValue = False
        End If
        ' DataColumn converts the value to DataType on assignment and throws if it cannot.
        Me.DefaultValue = oDefaultValue
    End Sub

#End Region

End Class
