' Converts a 16-bit RGB565 BMP file into a two-plane e-paper image written as hex text.
' ReadRgb565BmpRleEpd reads the header and turns each pixel into a black/white bit and a
' red/yellow bit. It then emits a 4-byte big-endian width/height prefix, followed by each plane as
' one mode byte plus data. AppendBestPlane chooses, per plane, between a one-byte uniform marker,
' a packed bitmap and a run-length stream, and BytesToHexString renders the final byte list as
' comma-separated 0xNN literals.
Imports System.IO
Imports System.Text

Module EpdEncoder

    ''' <summary>
    ''' Mode bytes that precede each plane in the output; the two uniform modes are followed by no
    ''' data.
    ''' </summary>
    Private Const PLANE_BITMAP As Byte = 0
    Private Const PLANE_RLE As Byte = 1
    Private Const PLANE_ALL_ZERO As Byte = 2
    Private Const PLANE_ALL_ONE As Byte = 3

    Friend Sub ReadRgb565BmpRleEpd(ByVal bmpPath As String, ByRef BmpWidth As Integer, ByRef BmpHeight As Integer, ByRef HexString As String)
        Dim fileBytes() As Byte = File.ReadAllBytes(bmpPath)
        ' Header fields are read at fixed little-endian offsets: width at 18, signed height at 22,
        ' pixel data offset at 10 and bit depth at 28.
        BmpWidth = BitConverter.ToInt32(fileBytes, 18)

        Dim bmpHeightSigned As Integer = BitConverter.ToInt32(fileBytes, 22)
        Dim dataOffset As Integer = BitConverter.ToInt32(fileBytes, 10)

        Dim bitsPerPixel = BitConverter.ToInt16(fileBytes, 28)
        If bitsPerPixel <> 16 Then
            Throw New Exception("BMP is not 16bpp.")
        End If

        BmpHeight = Math.Abs(bmpHeightSigned)
        Dim topDown As Boolean = (bmpHeightSigned < 0)

        ' Stored rows are padded to a multiple of 4 bytes, so width 3 gives 6 bytes of pixels and
        ' a row size of 8.
        Dim rowSize As Integer = ((BmpWidth * 2 + 3) \ 4) * 4

        ' Each plane holds one byte per pixel, 0 or 1, in row-major order, and index fills both in
        ' step.
        Dim bwPlane(BmpWidth * BmpHeight - 1) As Byte
        Dim ryPlane(BmpWidth * BmpHeight - 1) As Byte

        Dim index As Integer = 0
        For y As Integer = 0 To BmpHeight - 1
            ' Output row y comes from stored row y when the height is positive, and from stored
            ' row height-1-y when it is negative.
            Dim srcY As Integer = If(topDown, BmpHeight - 1 - y, y)
            Dim rowStart As Integer = dataOffset + srcY * rowSize

            For x As Integer = 0 To BmpWidth - 1
                Dim pixelOffset As Integer = rowStart + x * 2
                ' Both bytes of the pixel must lie inside the file, so a truncated file stops here
                ' with this message before BitConverter reads past the end.
                If pixelOffset + 1 >= fileBytes.Length Then
                    Throw New Exception("Unexpected end of BMP pixel data.")
                End If

                Dim rgb565 As UInt16 = BitConverter.ToUInt16(fileBytes, pixelOffset)

                Dim bwBit As Byte = 0
                Dim ryBit As Byte = 0
                ClassifyRgb565ToEpdBits(rgb565, bwBit, ryBit)

                bwPlane(index) = bwBit
                ryPlane(index) = ryBit
                index += 1
            Next
        Next

        ' Width and height are each written high byte first, so 300 becomes 0x01,0x2C; only the
        ' low 16 bits of each are kept.
        Dim outBytes As New List(Of Byte)

        ' Add width and height first
        outBytes.Add(CByte((BmpWidth >> 8) And &HFF))
        outBytes.Add(CByte(BmpWidth And &HFF))
        outBytes.Add(CByte((BmpHeight >> 8) And &HFF))
        outBytes.Add(CByte(BmpHeight And &HFF))

        ' Now add both planes, each with their own mode byte
        AppendBestPlane(outBytes, bwPlane, BmpWidth, BmpHeight)
        AppendBestPlane(outBytes, ryPlane, BmpWidth, BmpHeight)

        HexString = BytesToHexString(outBytes)
    End Sub


    Private Sub AppendBestPlane(ByRef outBytes As List(Of Byte),
                            ByVal plane() As Byte,
                            ByVal BmpWidth As Integer,
                            ByVal BmpHeight As Integer)


        If plane Is Nothing OrElse plane.Length = 0 Then
            Throw New Exception("Plane is empty.")
        End If

        Dim allZero As Boolean = True
        Dim allOne As Boolean = True

        ' The scan stops as soon as the pixels seen prove the plane is neither all 0 nor all 1.
        For i As Integer = 0 To plane.Length - 1
            If plane(i) <> 0 Then allZero = False
            If plane(i) <> 1 Then allOne = False
            If (Not allZero) AndAlso (Not allOne) Then Exit For
        Next

        If allZero Then
            outBytes.Add(PLANE_ALL_ZERO)
            Exit Sub
        End If

        If allOne Then
            outBytes.Add(PLANE_ALL_ONE)
            Exit Sub
        End If

        Dim bitmapPlane As New List(Of Byte)
        AppendBitmapPlaneData(bitmapPlane, plane, BmpWidth, BmpHeight)

        Dim rlePlane As New List(Of Byte)
        AppendRlePlaneData(rlePlane, plane)

        ' Both encodings are built in full and the shorter one is kept; a tie goes to the bitmap,
        ' as with 12 ones then 12 zeros, where bitmap FF F0 00 and RLE 01 0C 0C are both 3 bytes.
        If bitmapPlane.Count <= rlePlane.Count Then
            outBytes.Add(PLANE_BITMAP)
            outBytes.AddRange(bitmapPlane)
        Else
            outBytes.Add(PLANE_RLE)
            outBytes.AddRange(rlePlane)
        End If
    End Sub

    Private Sub AppendBitmapPlaneData(ByRef outBytes As List(Of Byte),
                                 ByVal plane() As Byte,
                                 ByVal BmpWidth As Integer,
                                 ByVal BmpHeight As Integer)

        ' Pack plane into bitmap, row by row
        Dim bytesPerRow As Integer = (BmpWidth + 7) \ 8

        ' Each row starts on a fresh byte, most significant bit first, with unused tail bits left
        ' 0; a width-3 row of 1,0,1 packs to 0xA0.
        For y As Integer = 0 To BmpHeight - 1
            For x As Integer = 0 To bytesPerRow - 1
                Dim packed As Byte = 0
                For bit As Integer = 0 To 7
                    Dim px As Integer = x * 8 + bit
                    If px < BmpWidth Then
                        Dim planeIndex As Integer = y * BmpWidth + px
                        If plane(planeIndex) <> 0 Then
                            packed = packed Or CByte(1 << (7 - bit))
                        End If
                    End If
                Next
                outBytes.Add(packed)
            Next
        Next
    End Sub

    Private Sub AppendRlePlaneData(ByRef outBytes As List(Of Byte),
                               ByVal plane() As Byte)

        ' Only the first pixel's value is stored, followed by run lengths alone; because plane
        ' values are 0 or 1, each new run is the other value.
        Dim currentValue As Byte = plane(0)
        outBytes.Add(currentValue)

        Dim runLength As Integer = 1

        For i As Integer = 1 To plane.Length - 1
            If plane(i) = currentValue Then
                runLength += 1
            Else
                EmitRunLength(outBytes, runLength)
                currentValue = plane(i)
                runLength = 1
            End If
        Next

        ' Emit last run
        EmitRunLength(outBytes, runLength)
    End Sub

    Private Sub EmitRunLength(ByRef outBytes As List(Of Byte),
                          ByVal runLength As Integer)

        If runLength <= 0 Then
            Throw New Exception("RLE run length cannot be zero.")
        End If

        ' Runs over 255 are split as 255 followed by a zero-length run of the other value, which
        ' keeps the alternation aligned; 300 becomes FF 00 2D and 600 becomes FF 00 FF 00 5A,
        ' while exactly 255 stays a single FF.
        While runLength > 255
            outBytes.Add(255)
            outBytes.Add(0)
            runLength -= 255
        End While

        outBytes.Add(CByte(runLength))
    End Sub

    Private Function BytesToHexString(ByVal outBytes As List(Of Byte)) As String

        Dim sb As New StringBuilder(outBytes.Count * 6)

        Dim countLine As Integer = 0
        For i As Integer = 0 To outBytes.Count - 1
            sb.Append("0x")
            sb.Append(outBytes(i).ToString("X2"))
            If i < outBytes.Count - 1 Then
                sb.Append(",")
            End If
            countLine += 1
            ' After every 24th byte, except the last, an underscore and newline are appended,
            ' giving Visual Basic line continuation.
            If countLine = 24 Then
                If i < outBytes.Count - 1 Then
                    sb.AppendLine("_")
                    countLine = 0
                End If
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Strong red and strong yellow set both bits to 1; every other colour gets ryBit 0 and a
    ''' black/white bit from luminance, so white gives 1 and black gives 0.
    ''' </summary>
    Private Sub ClassifyRgb565ToEpdBits(rgb565 As UInt16, ByRef bwBit As Byte, ByRef ryBit As Byte)

        Dim r5 As Integer = (rgb565 >> 11) And &H1F
        Dim g6 As Integer = (rgb565 >> 5) And &H3F
        Dim b5 As Integer = rgb565 And &H1F

        ' Pure red
        If r5 >= 20 AndAlso g6 <= 18 AndAlso b5 <= 9 Then
            bwBit = 1
            ryBit = 1
            Exit Sub
        End If

        ' Pure yellow
        If r5 >= 20 AndAlso g6 >= 42 AndAlso b5 <= 9 Then
            bwBit = 1
            ryBit = 1
            Exit Sub
        End If

        ' Convert to 8-bit RGB
        Dim r As Integer = (r5 * 255 + 15) \ 31
        Dim g As Integer = (g6 * 255 + 31) \ 63
        Dim b As Integer = (b5 * 255 + 15) \ 31

        ' Luminance for B/W colors
        Dim luminance As Integer = (299 * r + 587 * g + 114 * b) \ 1000

        bwBit = If(luminance >= 128, 1, 0)
        ryBit = 0
    End Sub
End Module
