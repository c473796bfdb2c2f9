Imports Esc = Server_POS_Printer.ClassReceiptPrint_Spool.AsciiControlChars

Public Class SpoolCommandTests

    <Fact>
    Public Sub PrinterNameRoundTripsThroughTheFileName()
        ' The encoded name must not contain a slash, so it can safely be used as part of a file
        ' name.
        Dim encoded As String = SanitizePrinterName("POS 80")
        Assert.DoesNotContain("/", encoded)
        ' Everything from the last underscore onward is dropped before decoding, so "_42.ESCPOS"
        ' does not affect the result.
        Assert.Equal("POS 80", RestorePrinterName(encoded & "_42.ESCPOS"))
    End Sub

    <Fact>
    Public Sub FileNameWithoutUnderscoreThrows()
        ' Without an underscore no name part can be cut out, and an ArgumentException or a
        ' subclass of it is expected.
        Assert.ThrowsAny(Of ArgumentException)(Function() RestorePrinterName("UE9T.ESCPOS"))
    End Sub

    <Theory>
    <InlineData("it", 6, 16)>
    <InlineData("XX", 0, 0)>
    Public Sub CountryCharFollowsTheLineSpacingReset(country As String, charSet As Integer, codeTable As Integer)
        ' GLB_COUNTRY_CHAR is shared state. An unknown code such as "XX" selects character set 0
        ' and code table 0.
        GLB_COUNTRY_CHAR = country
        Assert.Equal(Esc.Escape & "2" & Esc.Escape & "R" & Chr(charSet) & Esc.Escape & "t" & Chr(codeTable),
                     New ClassReceiptPrint_Spool().SetCountryChar())
    End Sub

    ''' <summary>Each size band gives one ESC ! print mode; bold adds 8 to it.</summary>
    <Theory>
    <InlineData(7, 1)>
    <InlineData(8, 0)>
    <InlineData(9, 33)>
    <InlineData(10, 17)>
    <InlineData(11, 32)>
    <InlineData(12, 16)>
    <InlineData(13, 49)>
    <InlineData(14, 48)>
    Public Sub FontSizeBandsMapToPrintModes(size As Integer, mode As Integer)
        Dim printer As New ClassReceiptPrint_Spool()
        ' Bold adds 8 to the mode. For example, size 9 gives 33 plain and 41 bold.
        Assert.Equal(Esc.Escape & "!" & Chr(mode), printer.SetFont(size, False))
        Assert.Equal(Esc.Escape & "!" & Chr(mode + 8), printer.SetFont(size, True))
    End Sub

    ''' <summary>
    ''' A 30 x 30 logo with a black square on columns 10-14, rows 20-27: the square crosses from
    ''' the first 24-dot band into the second.
    ''' </summary>
    <Fact>
    Public Sub LogoBecomesOneBitImageBandPer24Rows()
        ' The expected string starts by setting the line spacing with ESC 3 before the bands.
        Dim expected As String = Esc.Escape & "3!"
        Using logo As New Bitmap(30, 30)
            Using g As Graphics = Graphics.FromImage(logo)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 10, 20, 5, 8)
            End Using
            ' Each column of a band holds 24 dots in three bytes, most significant bit on top.
            ' Rows 20 to 23 are the last four bits of band one's third byte (&HF), and rows 24 to
            ' 27 are the first four bits of band two's first byte (&HF0).
            For Each darkBytes As Integer() In {New Integer() {0, 0, &HF}, New Integer() {&HF0, 0, 0}}
                ' ESC * with the width as a low and a high byte: 30 columns, so Chr(30) and
                ' Chr(0).
                expected &= Esc.Escape & "*!" & Chr(30) & Chr(0)
                For x As Integer = 0 To 29
                    Dim inSquare As Boolean = x >= 10 AndAlso x <= 14
                    For Each b As Integer In darkBytes
                        expected &= Chr(If(inSquare, b, 0))
                    Next
                Next
                expected &= vbCrLf
            Next
            ' The band for rows 24 to 47 extends past the 30-row image and stays white below it.
            ' The sequence ends with ESC 2, which sets the line spacing again.
            Assert.Equal(expected & Esc.Escape & "2", ClassReceiptPrint_Spool.CreateESCPOSlogo(logo))
        End Using
    End Sub

End Class
