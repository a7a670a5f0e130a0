' Exposes a dictionary as a BindingSource that also implements IDictionary, so controls can bind
' to its key/value pairs while code reads and changes entries by key. The dictionary is handed in
' once through DataSource and reached by late binding, so it must be a Dictionary(Of TKey, TValue)
' for Collection and GetData to work. Every change goes to the dictionary first and is gated by
' AllowNew, AllowDelete or AllowEdit, and a refused change is skipped without error. After each
' accepted change ResetList rebinds the dictionary so that List, which the index-based members
' read, matches it again.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' Generell klass att använda sig av vid bindning av dictionary till en
''' BindingSource till en parameter. Den använder sig av en Dictionary som 
''' är ett n-tal KEY, VALUE-par som bindas till en BindingSource. Genom 
''' egenskaper kan den styras att använda sig av Key som text och Value för 
''' id. Innehållet, KEY VALUE, i listan går att läsa men inte ändra eller 
''' lägga till. Dessa funktioner finns tillgängliga i klassen.
''' </summary>
Public MustInherit Class CYNORIXBindingList(Of TKey, TValue)
    Inherits BindingSource
    Implements IDictionary

    #Region "Funktioner"
    #Region "Publika funktioner"
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Goes through the shadowed DataSource setter, so the dictionary passed here can't be replaced
    ''' later by assigning DataSource.
    ''' </summary>
    Public Sub New(ByVal dicCollection As Object)
        DataSource = dicCollection
    End Sub

    Public Overloads Sub Add(ByVal item As KeyValuePair(Of TKey, TValue))
        ' Does nothing when AllowNew is False; a key already present makes Dictionary.Add throw
        ' before ResetList runs.
        If AllowNew Then
            DataSource.Add(item.Key, item.Value)
            ResetList()
        End If
    End Sub

    Public Overloads Sub Add(ByVal key As Object, ByVal value As Object) _
Implements System.Collections.IDictionary.Add
        If AllowNew Then
            DataSource.Add(key, value)
            ResetList()
        End If
    End Sub

    <Obsolete("Metoden AddNew är inte implementerad. Använd Add istället eftersom listan är nyckelbaserad.")> _
    Public Overloads Overrides Function AddNew() As Object
        Throw New ArgumentException("Metoden AddNew är inte implementerad. Använd Add istället eftersom listan är nyckelbaserad.")
    End Function

    Public Overrides Sub Clear() _
Implements System.Collections.IDictionary.Clear
        ' Gated by AllowDelete, as are both Remove overloads and RemoveAt.
        If AllowDelete Then
            DataSource.Clear()
            ResetList()
        End If
    End Sub

    Public Sub CopyTo(ByVal array() As KeyValuePair(Of TKey, TValue), ByVal arrayIndex As Integer)
        ' ToArray enumerates the dictionary into KeyValuePair elements, so the array gets the
        ' pairs in the dictionary's enumeration order, the same order List holds after a rebind.
        Collection.ToArray.CopyTo(array, arrayIndex)
    End Sub

    Public Overloads Function Contains(ByVal item As KeyValuePair(Of TKey, TValue)) As Boolean
        ' Matches the pair as a whole, so the key and the value must both be equal.
        Return Collection.Contains(item)
    End Function

    Public Overloads Function Contains(ByVal key As Object) As Boolean _
Implements System.Collections.IDictionary.Contains
        Return DataSource.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Tests a position only: with 3 entries, index 2 gives True and index 3 gives False, and any
    ''' negative index gives True. An Integer argument picks this overload, so Contains(3) on a list
    ''' with integer keys checks position 3, not key 3.
    ''' </summary>
    Public Overloads Function Contains(ByVal index As Integer) As Boolean
        Return DataSource.Count > index
    End Function

    ''' <summary>
    ''' Returns True or throws, never False, so it works as a guard rather than a test; ExistsKey
    ''' behaves the same for a key.
    ''' </summary>
    Public Function Exists(ByVal item As KeyValuePair(Of TKey, TValue)) As Boolean
        If Not Collection.Contains(item) Then
            Throw New ArgumentException("Värdet {" + item.Key.ToString + ", " + item.Value.ToString + "} saknas listan [" + GetListName() + "].")
        Else
            Return True
        End If
    End Function

    Public Function ExistsKey(ByVal key As TKey) As Boolean
        If Not DataSource.ContainsKey(key) Then
            Throw New ArgumentException("Värdet {" + key.ToString + "} saknas listan [" + GetListName() + "].")
        Else
            Return True
        End If
    End Function

    Public Function GetData() As Dictionary(Of TKey, TValue)
        Return DataSource
    End Function

    Public Shadows Function GetEnumerator() As System.Collections.IDictionaryEnumerator _
Implements System.Collections.IDictionary.GetEnumerator
        Return DataSource.GetEnumerator
    End Function

    Public Function GetListName() As String
        ' Gives the runtime type name of the dictionary, for example Dictionary`2 for
        ' Dictionary(Of Integer, String), which the Exists and ExistsKey messages use.
        Return DataSource.GetType().Name
    End Function

    ''' <summary>
    ''' Searches values, not keys or pairs, and gives -1 when the value is absent; with values
    ''' {"a","b"}, IndexOf("b") is 1. The position lines up with List because both follow the
    ''' dictionary's enumeration order.
    ''' </summary>
    Public Overrides Function IndexOf(ByVal value As Object) As Integer
        Return Array.IndexOf(Me.Collection.Values.ToArray, value)
    End Function

    <Obsolete("Metoden Insert är inte implementerad. Använd Add istället eftersom listan är nyckelbaserad.")> _
    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        Throw New ArgumentException("Metoden Insert är inte implementerad. Använd Add istället eftersom listan är nyckelbaserad.")
    End Sub

    ''' <summary>
    ''' Takes the first position holding the value and reads the key there from List; an absent
    ''' value gives -1, which List does not accept as a position.
    ''' </summary>
    Public Function KeyOf(ByVal value As Object) As Object
        Return List.Item(Array.IndexOf(Me.Collection.Values.ToArray, value)).Key
    End Function

    Public Function KeyOf(ByVal index As Integer) As Object
        Return List(index).Key
    End Function

    Public Overloads Function Remove(ByVal item As KeyValuePair(Of TKey, TValue)) As Boolean
        If AllowDelete Then
            ' Removes by key alone, so the value in item is not compared; the result of
            ' Dictionary.Remove is held in the function's return variable while ResetList runs.
            Remove = DataSource.Remove(item.Key)
            ResetList()
        Else
            Return False
        End If
    End Function

    Public Overloads Sub Remove(ByVal key As Object) _
Implements System.Collections.IDictionary.Remove
        If AllowDelete Then
            DataSource.Remove(key)
            ResetList()
        End If
    End Sub

    Public Shadows Sub RemoveAt(ByVal index As Integer)
        ' Reads the key at that position from List and goes through Remove(key), so AllowDelete
        ' applies and nothing is removed when it is False.
        Remove(List(index).key)
    End Sub

    Public Function TryGetValue(ByVal key As Object, ByRef value As Object) As Boolean
        ' value travels ByRef through the late-bound call, so it receives the found value, or the
        ' type's default when the key is missing.
        Return DataSource.TryGetValue(key, value)
    End Function

    Private Sub ResetList()
        ' The base holds a copy of the pairs taken when the dictionary was bound. Binding it anew
        ' takes a fresh copy, so List, positions and bound controls follow the dictionary.
        Dim dicCollection As Object = MyBase.DataSource
        ' Goes to MyBase directly because the shadowed setter below ignores assignments while a
        ' source is set.
        MyBase.DataSource = Nothing
        MyBase.DataSource = dicCollection
    End Sub
    #End Region 'Publika funktioner
    #End Region 'Funktioner

    #Region "Egenskaper"
    ''' <summary>
    ''' Avgör om poster får tas bort från listan
    ''' </summary>
    ''' <value>True eller False</value>
    <DefaultValue(False)> _
    Public Property AllowDelete As Boolean = False

    ''' <summary>
    ''' Avgör om den existerande listan får editeras
    ''' </summary>
    ''' <value>True eller False</value>
    <DefaultValue(False)> _
    Public Property AllowEdit As Boolean = False

    ''' <summary>
    ''' Avgör om poster får läggas till i listan
    ''' </summary>
    ''' <value>True eller False</value>
    <DefaultValue(False)> _
    Public Overloads Property AllowNew As Boolean
        Get
            Return MyBase.AllowNew
        End Get
        Set(ByVal value As Boolean)
            MyBase.AllowNew = value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the live dictionary; changes made through it skip the Allow checks and ResetList,
    ''' so List and bound controls keep the old pairs until the next accepted change.
    ''' </summary>
    Public ReadOnly Property Collection As Dictionary(Of TKey, TValue)
        Get
            Return DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property Count As Integer
        Get
            ' Counts the dictionary rather than the base list, and gives 0 before any source is
            ' set.
            If DataSource Is Nothing Then
                Return 0
            Else
                Return DataSource.Count
            End If
        End Get
    End Property

    <Browsable(False)> _
    Public Overloads Property DataMember As String
        Get
            Return MyBase.DataMember
        End Get
        Set(ByVal value As String)
            MyBase.DataMember = value
        End Set
    End Property

    <Browsable(False)> _
    Public Overloads Property DataSource As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal value As Object)
            ' Accepts a source only once; later assignments are ignored while one is set.
            If MyBase.DataSource Is Nothing Then
                MyBase.DataSource = value
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property IsFixedSize As Boolean _
Implements System.Collections.IDictionary.IsFixedSize
        Get
            Return MyBase.IsFixedSize
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean _
Implements System.Collections.IDictionary.IsReadOnly
        Get
            ' True only when all three Allow flags are False; setting any one flag makes the list
            ' writable in that way.
            Return Not AllowDelete AndAlso Not AllowEdit AndAlso Not AllowNew
        End Get
    End Property

    Default Public Overloads Property Item(ByVal key As Object) As Object _
Implements System.Collections.IDictionary.Item
        Get
            ' A missing key makes the dictionary indexer throw KeyNotFoundException.
            Return DataSource(key)
        End Get
        Set(ByVal value As Object)
            If AllowEdit Then
                ' The dictionary indexer also adds a missing key, so with AllowEdit True a new
                ' entry can appear here even when AllowNew is False.
                DataSource(key) = value
                ResetList()
            End If
        End Set
    End Property

    ''' <summary>
    ''' An Integer argument picks this overload, so with integer keys Item(5) means the entry at
    ''' position 5, not key 5.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer) As Object
        Get
            Return List(index).Value
        End Get
        Set(ByVal value As Object)
            If AllowEdit Then
                ' Finds the key at that position in List and writes the dictionary by key, so
                ' index must be below Count.
                DataSource(List(index).Key) = value
                ResetList()
            End If
        End Set
    End Property

    Public ReadOnly Property Keys As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
        Get
            ' Returns the dictionary's live key collection, which reflects later changes.
            Return DataSource.Keys
        End Get
    End Property

    Public ReadOnly Property Values As System.Collections.ICollection Implements System.Collections.IDictionary.Values
        Get
            Return DataSource.Values
        End Get
    End Property
    #End Region 'Egenskaper
End Class
