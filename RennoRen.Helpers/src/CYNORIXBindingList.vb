Imports System.Windows.Forms

''' <summary>
''' Generell klass att använda sig av vid bindning av dictionary till en
''' BindingSource till en parameter. Den använder sig av en Dictionary som 
''' är ett n-tal KEY, VALUE-par som bindas till en BindingSource. Genom 
''' egenskaper kan den styras att använda sig av Key som text och Value för 
''' id. Innehållet, KEY VALUE, i listan går att läsa men inte ändra eller 
''' lägga till. Dessa funktioner finns tillgängliga i klassen.
''' </summary>
Public Class CYNORIXBindingList
    ''' <summary>
    ''' Keys run from iMinKey through iMaxKey inclusive, and each value is sValue followed by the
    ''' key. For example, (1, 3, "Rad ") gives {1: "Rad 1", 2: "Rad 2", 3: "Rad 3"}. If iMinKey is
    ''' greater than iMaxKey, the result is empty.
    ''' </summary>
    Public Shared Function CreateNumberedList(ByVal iMinKey As Integer, ByVal iMaxKey As Integer, ByVal sValue As String) As Dictionary(Of Integer, String)
        Dim dicReturn As New Dictionary(Of Integer, String)

        For iPos As Integer = iMinKey To iMaxKey
            dicReturn.Add(iPos, sValue + iPos.ToString)
        Next iPos

        Return dicReturn
    End Function
End Class
