' Wraps one System.Text.Encoding chosen by EncodingTypeEnum and passes every overridden Encoding
' member on to it, so the object can be used wherever an Encoding is expected. The shared Convert
' overloads turn text into bytes with one encoding and read those bytes back with another,
' creating both wrappers through GetEncoding. GetString(String) makes the same round trip with the
' instance's own encoding.
Imports System.Text

''' <summary>
''' Förenklar förståelsen av de olika textkodningarna.
''' </summary>
Public Class CYNORIXEncoding
    Inherits System.Text.Encoding

    #Region "Datadeklarationer"
    ''' <summary>
    ''' Set only by the constructors; the parameterless one chooses UTF-8.
    ''' </summary>
    Private oEncoding As Encoding
    Public Enum EncodingTypeEnum As Byte
        [Default]
        ASCII
        UTF7
        UTF8
        Unicode
        BigEndianUnicode
        UTF32
    End Enum
    #End Region 'Datadeklarationer

    #Region "Funktioner"
    #Region "Publika funktioner"
    Public Sub New()
        Me.oEncoding = New UTF8Encoding()
    End Sub

    Public Sub New(ByVal eEncoding As EncodingTypeEnum)
        ' A value outside the enum matches no Case and leaves oEncoding as Nothing.
        Select Case eEncoding
            Case EncodingTypeEnum.Default
                oEncoding = Encoding.Default
            Case EncodingTypeEnum.ASCII
                oEncoding = New ASCIIEncoding
            Case EncodingTypeEnum.UTF7
                oEncoding = New UTF7Encoding
            Case EncodingTypeEnum.UTF8
                oEncoding = New UTF8Encoding
            Case EncodingTypeEnum.Unicode
                oEncoding = New UnicodeEncoding
            Case EncodingTypeEnum.BigEndianUnicode
                oEncoding = Encoding.BigEndianUnicode
            Case EncodingTypeEnum.UTF32
                oEncoding = New UTF32Encoding
        End Select
    End Sub
    #Region "Konverteringar"
    ''' <summary>
    ''' Konverterar en text från en textkodning till en annan.
    ''' </summary>
    Public Shared Shadows Function Convert(ByVal srcEncoding As EncodingTypeEnum, ByVal dstEncoding As EncodingTypeEnum, ByVal sText As String) As String
        ' Null or empty text is returned unchanged. Bytes the destination can't read come back
        ' replaced: 'å' encoded as UTF8 and read back as ASCII becomes two '?' characters.
        If Not String.IsNullOrEmpty(sText) Then
            'Konverteringsmekanism
            Return GetEncoding(dstEncoding).GetString(GetEncoding(srcEncoding).GetBytes(sText))
        Else
            Return sText
        End If
    End Function

    ''' <summary>
    ''' Konverterar en del av en text, från ett index och med ett antal tecken,
    ''' från en textkodning till en annan.
    ''' Index börjar med noll, inte ett.
    ''' </summary>
    Public Shared Shadows Function Convert(ByVal srcEncoding As EncodingTypeEnum, ByVal dstEncoding As EncodingTypeEnum, ByVal sText As String, ByVal index As Integer, ByVal count As Integer) As String
        ' Out-of-range input returns the whole original text unconverted; otherwise only the
        ' selected part is converted and returned. With "abcdef", index 4 and count 10, count is
        ' cut to 2 and "ef" is converted.
        If Not String.IsNullOrEmpty(sText) AndAlso index < sText.Length AndAlso count > 0 Then
            ' A negative index is moved to 0 before count is clamped, so count is then measured
            ' from the start of the text.
            If index < 0 Then
                index = 0
            End If
            If count > sText.Length - index Then
                count = sText.Length - index
            End If

            'Konverteringsmekanism
            Return GetEncoding(dstEncoding).GetString(GetEncoding(srcEncoding).GetBytes(sText.Substring(index, count)))
        Else
            Return sText
        End If
    End Function

    Public Overrides Function GetByteCount(chars() As Char, index As Integer, count As Integer) As Integer
        Return Me.oEncoding.GetByteCount(chars, index, count)
    End Function

    ''' <summary>
    ''' Sträng som sänds in frångörs och konvertering till den aktuella
    ''' textkodningen sker
    ''' </summary>
    ''' <param name="sText">Ursprungssträng</param>
    Public Overloads Function GetString(ByVal sText As String) As String
        If Not String.IsNullOrEmpty(sText) Then
            ' Round-trips through the instance's own encoding, so characters it can't represent
            ' come back replaced; for example, ASCII turns 'å' into '?'.
            sText = oEncoding.GetString(oEncoding.GetBytes(sText))
        End If
        Return sText
    End Function
    #End Region 'Konverteringar
    #End Region 'Publika funktioner

    Public Overrides Function GetBytes(chars() As Char, charIndex As Integer, charCount As Integer, bytes() As Byte, byteIndex As Integer) As Integer
        Return Me.oEncoding.GetBytes(chars, charIndex, charCount, bytes, byteIndex)
    End Function

    Public Overrides Function GetCharCount(bytes() As Byte, index As Integer, count As Integer) As Integer
        Return Me.oEncoding.GetCharCount(bytes, index, count)
    End Function

    Public Overrides Function GetChars(bytes() As Byte, byteIndex As Integer, byteCount As Integer, chars() As Char, charIndex As Integer) As Integer
        Return Me.oEncoding.GetChars(bytes, byteIndex, byteCount, chars, charIndex)
    End Function

    Public Overrides Function GetMaxByteCount(charCount As Integer) As Integer
        Return Me.oEncoding.GetMaxByteCount(charCount)
    End Function

    Public Overrides Function GetMaxCharCount(byteCount As Integer) As Integer
        Return Me.oEncoding.GetMaxCharCount(byteCount)
    End Function
    ''' <summary>
    ''' Creates a new wrapper on every call; with no argument it uses UTF-8.
    ''' </summary>
    Public Shared Function GetEncoding(Optional ByVal eEncoding As EncodingTypeEnum = EncodingTypeEnum.UTF8) As CYNORIXEncoding
        Return New CYNORIXEncoding(eEncoding)
    End Function
    #End Region 'Funktioner

End Class
