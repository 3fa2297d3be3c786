''' <summary>
''' Runs ReadRgb565BmpRleEpd, the encoding step of To_Hex_BW, on small BMP files laid out as
''' ffmpeg writes them for -pix_fmt rgb565le.
''' </summary>
Public Class EpdEncoderTests

    Private Const WHITE As UShort = &HFFFF
    Private Const BLACK As UShort = &H0
    Private Const RED As UShort = &HF800
    Private Const YELLOW As UShort = &HFFE0

    ''' <summary>
    ''' A 14-byte file header, a 40-byte info header with compression 3, the three colour masks
    ''' and the pixels from offset 66, each stored row padded to 4 bytes. pixels lists the stored
    ''' rows in file order; a top-down file stores a negative height.
    ''' </summary>
    Private Function MakeBmp(width As Integer, height As Integer, pixels As UShort(), Optional topDown As Boolean = False, Optional bitsPerPixel As Short = 16) As Byte()
        Dim rowSize As Integer = ((width * 2 + 3) \ 4) * 4
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(New Byte() {&H42, &H4D})
            w.Write(66 + rowSize * height)
            w.Write(0)
            w.Write(66)
            w.Write(40)
            w.Write(width)
            w.Write(If(topDown, -height, height))
            w.Write(CShort(1))
            w.Write(bitsPerPixel)
            w.Write(3)
            w.Write(rowSize * height)
            w.Write(2835)
            w.Write(2835)
            w.Write(0)
            w.Write(0)
            w.Write(&HF800)
            w.Write(&H7E0)
            w.Write(&H1F)
            For y As Integer = 0 To height - 1
                For x As Integer = 0 To width - 1
                    w.Write(pixels(y * width + x))
                Next
                w.Write(New Byte(rowSize - width * 2 - 1) {})
            Next
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function

    Private Function Encode(bmp As Byte(), Optional ByRef width As Integer = 0, Optional ByRef height As Integer = 0) As String
        Dim bmpPath As String = Path.GetTempFileName()
        Try
            File.WriteAllBytes(bmpPath, bmp)
            Dim hex As String = ""
            ReadRgb565BmpRleEpd(bmpPath, width, height, hex)
            Return hex
        Finally
            File.Delete(bmpPath)
        End Try
    End Function

    Private Function Rows(width As Integer, ParamArray rowColours As UShort()) As UShort()
        Return rowColours.SelectMany(Function(c) Enumerable.Repeat(c, width)).ToArray()
    End Function

    <Fact>
    Public Sub ToHexBwEncodesSizeThenBothPlanes()
        Dim width, height As Integer
        Dim hex As String = Encode(MakeBmp(300, 2, Rows(300, WHITE, BLACK)), width, height)

        Assert.Equal(300, width)
        Assert.Equal(2, height)
        ' 0x012C x 0x0002; black/white plane as RLE from 1: 300 ones, 300 zeros; red/yellow all zero.
        Assert.Equal("0x01,0x2C,0x00,0x02,0x01,0x01,0xFF,0x00,0x2D,0xFF,0x00,0x2D,0x02", hex)
    End Sub

    <Fact>
    Public Sub ColoursClassifyRedAndYellowAsBothPlanesAndGreyByLuminance()
        ' Red, yellow, luminance 128, luminance 127, white.
        Dim hex As String = Encode(MakeBmp(5, 1, {RED, YELLOW, CUShort(&H7C10), CUShort(&H7C0F), WHITE}))

        ' Black/white 1,1,1,0,1 and red/yellow 1,1,0,0,0, each a one-byte bitmap.
        Assert.Equal("0x00,0x05,0x00,0x01,0x00,0xE8,0x00,0xC0", hex)
    End Sub

    <Fact>
    Public Sub BitmapWinsATieWithRle()
        ' 12 ones then 12 zeros: bitmap FF F0 00 and RLE 01 0C 0C are both 3 bytes.
        Dim hex As String = Encode(MakeBmp(24, 1, Rows(12, WHITE, BLACK)))

        Assert.Equal("0x00,0x18,0x00,0x01,0x00,0xFF,0xF0,0x00,0x02", hex)
    End Sub

    <Fact>
    Public Sub RunOf255StaysWholeAndLongerRunsSplitWithZeroRuns()
        Dim hex As String = Encode(MakeBmp(855, 1, Enumerable.Repeat(WHITE, 255).Concat(Enumerable.Repeat(BLACK, 600)).ToArray()))

        Assert.Equal("0x03,0x57,0x00,0x01,0x01,0x01,0xFF,0xFF,0x00,0xFF,0x00,0x5A,0x02", hex)
    End Sub

    <Fact>
    Public Sub UniformPlanesAreOneModeByte()
        Assert.Equal("0x00,0x02,0x00,0x01,0x02,0x02", Encode(MakeBmp(2, 1, {BLACK, BLACK})))
        Assert.Equal("0x00,0x02,0x00,0x01,0x03,0x03", Encode(MakeBmp(2, 1, {YELLOW, RED})))
    End Sub

    <Fact>
    Public Sub TopDownFileIsReadFromItsLastStoredRow()
        Dim width, height As Integer
        Dim hex As String = Encode(MakeBmp(2, 2, Rows(2, WHITE, BLACK), topDown:=True), width, height)

        Assert.Equal(2, height)
        Assert.Equal("0x00,0x02,0x00,0x02,0x00,0x00,0xC0,0x02", hex)
    End Sub

    <Fact>
    Public Sub OddWidthRowsAreReadPastTheirPadding()
        ' Width 3 stores 6 bytes a row, padded to 8.
        Dim hex As String = Encode(MakeBmp(3, 2, {WHITE, BLACK, WHITE, BLACK, WHITE, BLACK}))

        Assert.Equal("0x00,0x03,0x00,0x02,0x00,0xA0,0x40,0x02", hex)
    End Sub

    <Fact>
    Public Sub HexTextBreaksAfter24BytesWithUnderscore()
        Dim hex As String = Encode(MakeBmp(8, 30, Rows(8, Enumerable.Range(0, 30).Select(Function(y) If(y Mod 2 = 0, WHITE, BLACK)).ToArray())))
        Dim bytes As String() = {"0x00", "0x08", "0x00", "0x1E", "0x00"}.Concat(Enumerable.Range(0, 30).Select(Function(y) If(y Mod 2 = 0, "0xFF", "0x00"))).Concat({"0x02"}).ToArray()

        Assert.Equal(String.Join(",", bytes.Take(24)) & ",_" & Environment.NewLine & String.Join(",", bytes.Skip(24)), hex)
    End Sub

    <Fact>
    Public Sub RejectsOtherDepthsAndShortPixelData()
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Encode(MakeBmp(2, 2, Rows(2, WHITE, BLACK), bitsPerPixel:=24)))
        Assert.Equal("BMP is not 16bpp.", ex.Message)

        Dim cut As Byte() = MakeBmp(2, 2, Rows(2, WHITE, BLACK)).Take(66 + 4 + 3).ToArray()
        ex = Assert.Throws(Of Exception)(Function() Encode(cut))
        Assert.Equal("Unexpected end of BMP pixel data.", ex.Message)
    End Sub

End Class
