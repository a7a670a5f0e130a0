Imports System.IO
Imports RennoRen.Helpers
Imports Xunit

Public Class EncodingTests

    <Fact>
    Public Sub Convert_ReadsTheTextsBytesInTheSecondEncoding()
        ' The two UTF-8 bytes of "ä" each become "?" when read as ASCII.
        Assert.Equal("r??ka", CYNORIXEncoding.Convert(CYNORIXEncoding.EncodingTypeEnum.UTF8, CYNORIXEncoding.EncodingTypeEnum.ASCII, "räka"))
        ' With the same encoding on both sides, the text comes back unchanged.
        Assert.Equal("räka", CYNORIXEncoding.Convert(CYNORIXEncoding.EncodingTypeEnum.UTF32, CYNORIXEncoding.EncodingTypeEnum.UTF32, "räka"))
        ' GetString of a text encodes it directly, so the single character ä gives a single "?".
        Assert.Equal("r?ka", CYNORIXEncoding.GetEncoding(CYNORIXEncoding.EncodingTypeEnum.ASCII).GetString("räka"))
        ' A null text gives Nothing.
        Assert.Null(CYNORIXEncoding.Convert(CYNORIXEncoding.EncodingTypeEnum.UTF8, CYNORIXEncoding.EncodingTypeEnum.ASCII, Nothing))
    End Sub

    <Fact>
    Public Sub Convert_OfAPart_ClipsTheRange_OrReturnsTheTextUnconverted()
        Dim ascii = CYNORIXEncoding.EncodingTypeEnum.ASCII
        Dim utf8 = CYNORIXEncoding.EncodingTypeEnum.UTF8

        ' Start and length count characters: start -2 is clipped to 0, so the first two characters
        ' are returned.
        Assert.Equal("äb", CYNORIXEncoding.Convert(utf8, utf8, "äbäb", -2, 2))
        ' Length 10 is clipped to the text's end, leaving "ä", whose two UTF-8 bytes become two
        ' "?".
        Assert.Equal("??", CYNORIXEncoding.Convert(utf8, ascii, "äbä", 2, 10))
        ' A start at the end, or a length of 0 below, returns the whole text unconverted.
        Assert.Equal("äbc", CYNORIXEncoding.Convert(utf8, ascii, "äbc", 3, 1))
        Assert.Equal("äbc", CYNORIXEncoding.Convert(utf8, ascii, "äbc", 0, 0))
    End Sub

    <Fact>
    Public Sub Instance_ServesAsTheEncodingOfAWriterAndReader()
        Dim stream As New MemoryStream()
        Using writer As New StreamWriter(stream, New CYNORIXEncoding(CYNORIXEncoding.EncodingTypeEnum.BigEndianUnicode))
            writer.Write("Aö")
        End Using
        ' There are two bytes per character, high byte first, with no byte order mark ahead of
        ' them.
        Assert.Equal({&H0, &H41, &H0, &HF6}, stream.ToArray().Select(Function(b) CInt(b)))
        Using reader As New StreamReader(New MemoryStream(stream.ToArray()), New CYNORIXEncoding(CYNORIXEncoding.EncodingTypeEnum.BigEndianUnicode), False)
            Assert.Equal("Aö", reader.ReadToEnd())
        End Using
        ' The default instance writes UTF-8.
        Assert.Equal({&HC3, &HB6}, New CYNORIXEncoding().GetBytes("ö").Select(Function(b) CInt(b)))
    End Sub

End Class
