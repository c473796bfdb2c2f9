' Builds ESC/POS command strings for a receipt printer and sends raw bytes to a named Windows
' printer through the spooler functions in winspool.drv. Commands are assembled as strings from
' the AsciiControlChars constants, SetCountryChar and SetFont, and a bitmap becomes raster bands
' through CreateESCPOSlogo, which reads its pixels with bmpGetData. SendStringToPrinter and
' SendFileToPrinter put their bytes in unmanaged memory and pass them through SendBytesToPrinter
' to SendBytesToPrinterAsync. That last method opens the printer, wraps the bytes in one RAW
' document holding one page, and closes the handle. Failures inside the send path are logged to
' the console and come back as False rather than as exceptions.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Public Class ClassReceiptPrint_Spool

    'Structures needed for the API
    Public Structure PRINTER_DEFAULTS
        ''' <summary>
        ''' Mirrors the Win32 PRINTER_DEFAULTS layout for OpenPrinter; the code only sets
        ''' DesiredAccess and leaves both pointers at IntPtr.Zero.
        ''' </summary>
        Public pDatatype As IntPtr
        Public pDevMode As IntPtr
        Public DesiredAccess As Integer
    End Structure

    ''' <summary>
    ''' Unicode layout so it matches StartDocPrinterW; pOutputFile is left Nothing, which marshals
    ''' as a null pointer, so the job goes to the printer rather than to a file.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure DOCINFOW
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public pDataType As String
    End Structure

    'needed PRINTER_DEFAULTS flags flags
    Private Const DM_DUPLEX As Integer = &H1000
    'Duplex flag
    Private Const DM_IN_BUFFER As Integer = &H8S
    Private Const DM_OUT_BUFFER As Integer = &H2S
    Private Const PRINTER_ACCESS_ADMINISTER As Integer = &H4S
    Private Const PRINTER_ACCESS_USE As Integer = &H8S
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    ''' <summary>
    ''' Combined rights kept as a constant; SendBytesToPrinterAsync asks only for
    ''' PRINTER_ACCESS_USE.
    ''' </summary>
    Private Const PRINTER_ALL_ACCESS As Integer = (STANDARD_RIGHTS_REQUIRED Or
    PRINTER_ACCESS_ADMINISTER Or
    PRINTER_ACCESS_USE)
    '
    'Printer functions
    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", ExactSpelling:=True,
    CharSet:=CharSet.Ansi,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function OpenPrinter(ByVal pPrinterName As String,
    ByRef hPrinter As IntPtr,
    ByRef pDefault As PRINTER_DEFAULTS) As Boolean
    End Function
    '
    <DllImport("winspool.Drv", EntryPoint:="ClosePrinter",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    '
    <DllImport("winspool.Drv", EntryPoint:="StartDocPrinterW",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartDocPrinter(ByVal hPrinter As IntPtr,
    ByVal level As Int32,
    ByRef pDI As DOCINFOW) As Boolean
    End Function
    '
    <DllImport("winspool.Drv", EntryPoint:="EndDocPrinter",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    '
    <DllImport("winspool.Drv", EntryPoint:="StartPagePrinter",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    '
    <DllImport("winspool.Drv", EntryPoint:="EndPagePrinter",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' pBytes must point to dwCount bytes of unmanaged memory that stay valid for the whole call;
    ''' dwWritten receives the number actually accepted.
    ''' </summary>
    <DllImport("winspool.Drv", EntryPoint:="WritePrinter",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function WritePrinter(ByVal hPrinter As IntPtr,
    ByVal pBytes As IntPtr,
    ByVal dwCount As Int32,
    ByRef dwWritten As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Called after a failed send to put a Win32 error code in the console log.
    ''' </summary>
    <DllImport("kernel32.dll",
    EntryPoint:="GetLastError",
    ExactSpelling:=True,
    CharSet:=CharSet.Unicode,
    SetLastError:=True,
    CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function GetLastError() As Integer
    End Function

    Private Shared prvThePrinter As IntPtr

    ''' <summary>
    ''' Shared strings of control characters and ESC/POS sequences built from them, concatenated
    ''' into the text that is sent to the printer.
    ''' </summary>
    Structure AsciiControlChars
        Public Shared Null As String = Chr(0)
        Public Shared StartOfHeader As String = Chr(1)
        Public Shared StartofText As String = Chr(2)
        Public Shared EndOfTransmission As String = Chr(4)
        Public Shared XON As String = Chr(17)
        Public Shared Escape As String = Chr(27)

        Public Shared FileSperator As String = Chr(28)
        Public Shared GroupSeperator As String = Chr(29)
        ''' <summary>
        ''' CR LF; CreateESCPOSlogo ends each 24-dot band with it.
        ''' </summary>
        Public Shared NewLine As String = vbNewLine

        Public Shared ESCPOSBlackMarkGeneric As String = (GroupSeperator + "V")
        Public Shared ESCPOSBlackMarkCustomKube As String = (Chr(12)) '0C epson
        ''' <summary>
        ''' Sent on its own by SendOpenCashDrawer, which lets SendStringToPrinter append a line
        ''' feed.
        ''' </summary>
        Public Shared ESCPOS_OPEN_CASHDRAWER As String = Escape & "p0" & Chr(25) & Chr(250)
        Public Shared ESCPOSLINESPACEDEFAULT As String = Escape & "2"
        Public Shared ESCPOSLINESPACEBIG As String = Escape & "3P"
        Public Shared ESCPOSRESET As String = Escape & "@"
        Public Shared ESCPOSlogo As String = FileSperator & "p" & Chr(1) & Null
        Public Shared ESCPOSfontNormal As String = Escape & "!" & StartOfHeader
        Public Shared ESCPOSFontDoubleWidth As String = Escape & "!1"
        ''' <summary>
        ''' Same sequence as ESCPOSFontAHeightWidth, just as ESCPOSFontDoubleWidth equals
        ''' ESCPOSFontBHeightWidth.
        ''' </summary>
        Public Shared ESCPOSFontDoubleHeightAndWidth As String = Escape & "!0"
        ''' <summary>
        ''' ESCPOSBarcodeSuffix is one null character, so any data placed between this prefix and
        ''' that suffix ends up null-terminated.
        ''' </summary>
        Public Shared ESCPOSBarcodePrefix As String = GroupSeperator & "h(" & GroupSeperator & "w" &
                    StartofText & GroupSeperator & "k" & EndOfTransmission
        Public Shared ESCPOSBarcodeSuffix As String = Null
        Public Shared ESCPOSCut As String = Escape & "m"
        Public Shared ESCPOSBeep As String = Escape & "B" & Chr(1) & Chr(3)
        Public Shared ESCPOSFontB As String = Escape & "!" & Chr(1)
        Public Shared ESCPOSFontBWide As String = Escape & "!" & "!"
        Public Shared ESCPOSFontBHeight As String = Escape & "!" & Chr(17)
        Public Shared ESCPOSFontBHeightWidth As String = Escape & "!1" '31
        Public Shared ESCPOSFontB_Bold As String = Escape & "!" & Chr(9)
        Public Shared ESCPOSFontBWide_Bold As String = Escape & "!)"
        Public Shared ESCPOSFontBHeight_Bold As String = Escape & "!" & Chr(25) '/// 25
        Public Shared ESCPOSFontBHeightWidth_Bold As String = Escape & "!9"
        Public Shared ESCPOSFontA As String = Escape & "!" & Chr(0)
        Public Shared ESCPOSFontAWide As String = Escape & "!" & " " '// 20
        Public Shared ESCPOSFontAHeight As String = Escape & "!" & Chr(16)
        Public Shared ESCPOSFontAHeightWidth As String = Escape & "!0"
        Public Shared ESCPOSFontA_Bold As String = Escape & "!" & Chr(8)
        Public Shared ESCPOSFontAWide_Bold As String = Escape & "!("
        Public Shared ESCPOSFontAHeight_Bold As String = Escape & "!" & Chr(24)
        Public Shared ESCPOSFontAHeightWidth_Bold As String = Escape & "!8"

        Public Shared ESCPOSLineHeightsDBL As String = Escape & "3Z"
        ''' <summary>
        ''' Identical to ESCPOSLINESPACEDEFAULT.
        ''' </summary>
        Public Shared ESCPOSLineHeightsRESET As String = Escape & "2"
    End Structure

    ''' <summary>
    ''' Returns a header string for the country in PrinterSpoolServer.GLB_COUNTRY_CHAR: a
    ''' line-spacing reset followed by two escape sequences, "R" plus a per-country byte and "t"
    ''' plus a code byte.
    ''' </summary>
    Public Function SetCountryChar() As String
        Dim strCountry As String = String.Empty

        ' Trim and UCase make the match forgiving, so " it " selects the "IT" case; an empty or
        ' unknown code falls to Case Else, which builds the same bytes as "US".
        Select Case UCase(Trim(PrinterSpoolServer.GLB_COUNTRY_CHAR))
            Case "US" 'USA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(0) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "IT" 'ITALIA - WPC1252
                strCountry = AsciiControlChars.Escape & "R" & Chr(6) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "FR" 'FRANCE - WPC1252
                strCountry = AsciiControlChars.Escape & "R" & Chr(1) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "DE" 'GERMANY - WPC1252
                strCountry = AsciiControlChars.Escape & "R" & Chr(2) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "GB" 'UK - WPC1252
                strCountry = AsciiControlChars.Escape & "R" & Chr(3) & AsciiControlChars.Escape & "t" & Chr(19)
            Case "DK" 'DENMARK - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(4) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "SE" 'SWEDEN - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(5) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "ES" 'SPAIN - WPC1252
                strCountry = AsciiControlChars.Escape & "R" & Chr(7) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "JP" 'JAPAN - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(8) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "NO" 'NORWAY - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(9) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "KR" 'KOREA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(13) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "SI" 'SLOVENIA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(14) & AsciiControlChars.Escape & "t" & Chr(16)
            Case "CN" 'CHINA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(15) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "VN" 'VIETNAM - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(16) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "AE" 'ARBIA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(17) & AsciiControlChars.Escape & "t" & Chr(0)
            Case "EL" 'GREECE - ISO
                ' Unlike the other cases, these last entries keep the first byte at 0 and change
                ' only the byte after "t".
                strCountry = AsciiControlChars.Escape & "R" & Chr(0) & AsciiControlChars.Escape & "t" & Chr(15)
            Case "PO" 'PORTUGAL - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(0) & AsciiControlChars.Escape & "t" & Chr(3)
            Case "LA" 'LATVIA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(12) & AsciiControlChars.Escape & "t" & Chr(16)
            Case Else 'USA - ISO
                strCountry = AsciiControlChars.Escape & "R" & Chr(0) & AsciiControlChars.Escape & "t" & Chr(0)
        End Select

        ' The reset comes first, so line spacing is back to its default before the character
        ' settings apply.
        Return AsciiControlChars.ESCPOSLineHeightsRESET & strCountry
    End Function

    ''' <summary>
    ''' Maps a point-like size and a bold flag to one ESC/POS font sequence. The ranges are &lt;=7,
    ''' 8 through 13 one by one, and &gt;=14, so every integer hits exactly one branch and the
    ''' result is never empty. For example, SetFont(10, True) returns ESCPOSFontBHeight_Bold and
    ''' SetFont(20, False) returns ESCPOSFontAHeightWidth.
    ''' </summary>
    Public Function SetFont(iSize As Integer, bBold As Boolean) As String
        Dim strFont As String = String.Empty

        If iSize <= 7 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontB_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontB
            End If
        End If
        If iSize = 8 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontA_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontA
            End If
        End If

        ' The sizes alternate between the FontA and FontB constants rather than stepping through
        ' one family.
        If iSize = 9 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontBWide_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontBWide
            End If
        End If

        If iSize = 10 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontBHeight_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontBHeight
            End If
        End If

        If iSize = 11 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontAWide_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontAWide
            End If
        End If

        If iSize = 12 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontAHeight_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontAHeight
            End If
        End If

        If iSize = 13 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontBHeightWidth_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontBHeightWidth
            End If
        End If

        If iSize >= 14 Then
            If bBold = True Then
                strFont = strFont & AsciiControlChars.ESCPOSFontAHeightWidth_Bold
            Else
                strFont = strFont & AsciiControlChars.ESCPOSFontAHeightWidth
            End If
        End If

        Return strFont

    End Function

    ''' <summary>
    ''' Converts a bitmap into ESC/POS raster lines. Pixels are thresholded to black or white, then
    ''' the image is emitted in bands 24 dots tall, each band holding 3 bytes per column. On any
    ''' exception it shows a message box and returns an empty string. Byte values are carried as
    ''' characters through Chr.
    ''' </summary>
    Public Shared Function CreateESCPOSlogo(ByVal myBitmap As Bitmap) As String
        Dim nThreshold As Integer = 127
        Dim strPrint As String = String.Empty

        Try
            ' One Integer per pixel, row-major, in 32bpp ARGB, so pixel (x, y) sits at index y *
            ' Width + x.
            Dim myPixels As Integer() = bmpGetData(myBitmap)

            Dim i As Integer
            Dim bmp As New Bitmap(myBitmap.Width, myBitmap.Height, myBitmap.PixelFormat)
            Dim nPixel As Integer
            Dim nRed As Integer = 0
            Dim nGreen As Integer = 0
            Dim nBlue As Integer = 0
            Dim nGrayScale As Integer = 0

            'Do monochrome conversion
            For i = 0 To myPixels.GetUpperBound(0)
                nPixel = myPixels(i)

                ' extract red, green and blue channels
                nRed = (nPixel >> 16 And &HFF)
                ' Red is bits 16 to 23, green 8 to 15 and blue 0 to 7; the alpha byte is ignored.
                nGreen = (nPixel >> 8 And &HFF)
                nBlue = (nPixel And &HFF)

                'The following line converts the image in grayscale preserving relative color intensities
                nGrayScale = CInt((nRed * 0.3F + nGreen * 0.59F + nBlue * 0.11F))

                'this will perform a simple tresholding at "nThreshold" level
                myPixels(i) = If((nGrayScale < nThreshold), -1, 0)

            Next

            ' use the esc/pos command to move the color lines...this will reduce the number of vertical feeds (hopefully).
            strPrint = strPrint & AsciiControlChars.Escape & "3" & "!"

            ' Top pixel row of the current band; advances by 24 per pass, so it is always a
            ' multiple of 24.
            Dim vertLines As Integer = 0

            Do While vertLines < myBitmap.Height
                strPrint = strPrint & AsciiControlChars.Escape & "*" & "!"

                ' put the width in.	(1 byte unsigned)
                strPrint = strPrint & Chr((myBitmap.Width And &HFFL))

                ' put the high width in.(1 byte unsigned)
                strPrint = strPrint & Chr(CType(((myBitmap.Width And &HFF00L) / 256), Integer))

                For x As Integer = 0 To myBitmap.Width - 1

                    ' Selects which of the 3 vertical bytes (8 dots each) of this column is being
                    ' built.
                    Dim i3Value As Integer = 0
                    Do
                        ' fake for loop
                        ' build a bit this is repetative this time around.
                        Dim curByte As Byte = 0
                        Dim bit As Integer = 0
                        Do
                            ' Because vertLines is a multiple of 24, vertLines / 8 is exact and
                            ' the row is vertLines + i3Value * 8 + bit; e.g. vertLines 24, i3Value
                            ' 1, bit 2 gives row 34.
                            Dim rowStart As Integer = CType((((vertLines) / 8 + i3Value) * 8 + bit), Integer) * myBitmap.Width
                            Dim pos As Integer = rowStart + x
                            Dim bit_set As Boolean = False
                            ' Rows past the bottom of the image give indexes beyond the array and
                            ' stay blank, which pads the last band to 24 dots.
                            If pos < myPixels.Length Then
                                bit_set = (myPixels(pos) <> &H0)
                            End If
                            ' The topmost dot of each group of 8 goes into the most significant
                            ' bit.
                            curByte = curByte Or CType(If(bit_set, 1, 0) << (7 - bit), Byte)
                            bit += 1
                        Loop While bit <= 7
                        strPrint = strPrint & Chr(curByte)
                        i3Value += 1
                    Loop While i3Value <= 2
                Next
                ' Move the ypointer down 24 lines
                vertLines += 24
                ' print a new line
                strPrint = strPrint & AsciiControlChars.NewLine
            Loop

            ' Same bytes as ESCPOSLINESPACEDEFAULT, undoing the spacing set before the bands.
            strPrint = strPrint & AsciiControlChars.Escape & "2"
        Catch ix As Exception
            MsgBox("Error building ESCPOS logo string! (" + ix.Message + ")")
            Return String.Empty
        End Try

        Return strPrint

    End Function

    ''' <summary>
    ''' Copies all pixels into a managed array; LockBits converts any source format to
    ''' Format32bppArgb, whose rows are exactly Width * 4 bytes, so Width * Height integers cover
    ''' the image with no padding.
    ''' </summary>
    Public Shared Function bmpGetData(ByVal Map As Bitmap) As Integer()
        Dim MapBits As BitmapData = Nothing
        Dim Output() As Integer = Nothing

        MapBits = Map.LockBits(New Rectangle(0, 0, Map.Width, Map.Height), ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)

        Array.Resize(Of Integer)(Output, Map.Width * Map.Height)
        Marshal.Copy(MapBits.Scan0, Output, 0, Output.Length)
        ' Unlocked only after the copy, because Scan0 is valid only while the bits are locked.
        Map.UnlockBits(MapBits)

        Return Output
    End Function

    ''' <summary>
    ''' Wrapper that arms a 6000 ms cancellation and passes its token on; any exception from the
    ''' send is logged with the printer name and turned into False.
    ''' </summary>
    Public Shared Async Function SendBytesToPrinter(ByVal szPrinterName As String, ByVal pBytes As IntPtr, ByVal dwCount As Integer) As Task(Of Boolean)
        'Send Bytes To Printer (Version 1.0)
        Dim result As Boolean = False

        Dim cts = New System.Threading.CancellationTokenSource()

        Try
            cts.CancelAfter(6000)
            result = Await SendBytesToPrinterAsync(szPrinterName, pBytes, dwCount, cts.Token)
        Catch ex As Exception
            Console.WriteLine(String.Format("PRINTER ERROR! {0} - classReceiptPrint - {1}{2}", szPrinterName, ex.Message, Environment.NewLine))
            result = False
        Finally
            ' The token source is disposed on every path, success or failure.
            If cts IsNot Nothing Then cts.Dispose()
        End Try

        Return result


    End Function

    ''' <summary>
    ''' Sends a RAW byte buffer as one spooler document with one page. pos records how far the
    ''' sequence got (1 open, 2 opened, 3 doc started, 4 page started, 5 written, 6 page ended, 7
    ''' doc ended) for the logs and for cleanup in Finally. The result is True only when
    ''' WritePrinter returned True.
    ''' </summary>
    Public Shared Async Function SendBytesToPrinterAsync(ByVal szPrinterName As String, ByVal pBytes As IntPtr, ByVal dwCount As Integer, cancellationToken As System.Threading.CancellationToken) As Task(Of Boolean)
        'Send Bytes To Printer (Version 1.0)

        Dim printerHandle As IntPtr = IntPtr.Zero
        ' The RAW data type makes the spooler pass the bytes unchanged, so ESC/POS sequences reach
        ' the printer as built.
        Dim di As New DOCINFOW With {.pDocName = "SERVER_POS_RAW", .pDataType = "RAW"}
        Dim bSuccess As Boolean = False
        Dim pos As Integer = 1
        Try
            szPrinterName = szPrinterName.Trim()


            'Print raw data directly to the printer (RAW mode)
            ' Use access is all that printing needs, and an ordinary account has it.
            Dim pdf As PRINTER_DEFAULTS = New PRINTER_DEFAULTS With {.DesiredAccess = PRINTER_ACCESS_USE}
            ' OpenPrinterA marshals the name as ANSI; Normalize applies Unicode composition form C
            ' before that conversion.
            If (OpenPrinter(szPrinterName.Normalize(), printerHandle, pdf)) Then
                pos = 2
                If (StartDocPrinter(printerHandle, 1, di)) Then
                    pos = 3
                    If (StartPagePrinter(printerHandle)) Then
                        pos = 4
                        ' Write your printer-specific bytes to the printer.
                        Dim dwWritten As Integer = 0
                        ' bSuccess comes only from WritePrinter; the results of EndPagePrinter and
                        ' EndDocPrinter do not change it.
                        bSuccess = WritePrinter(printerHandle, pBytes, dwCount, dwWritten)
                        pos = 5
                        EndPagePrinter(printerHandle)
                        pos = 6
                    End If
                    EndDocPrinter(printerHandle)
                    pos = 7
                End If
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("ErrorEX {0} SendBytesToPrinter {1} - {2}{3}", pos, ex.Message, szPrinterName, Environment.NewLine))
        Finally
            ' Runs whenever OpenPrinter returned a handle, so the printer is closed on every path,
            ' including after an exception. A document that was started (pos 3) and not yet ended
            ' (pos 7) is ended here.
            If printerHandle <> IntPtr.Zero Then
                If pos > 2 And pos < 7 Then EndDocPrinter(printerHandle)
                ClosePrinter(printerHandle)
            End If
        End Try
        ' Logs the last step reached and the Win32 error code whenever nothing was written
        ' successfully, including when OpenPrinter failed.
        If (bSuccess = False) Then
            Dim dwError As Integer = GetLastError()
            Console.WriteLine(String.Format("Error {0} SendBytesToPrinter n: {1} - {2}{3}", pos, dwError, szPrinterName, Environment.NewLine))
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and sends it in one job. CInt(fs.Length) throws
    ''' OverflowException for files above Integer.MaxValue bytes, and a missing file throws from the
    ''' FileStream constructor, since neither sits inside a Try.
    ''' </summary>
    Public Shared Async Function SendFileToPrinter(ByVal szPrinterName As String, ByVal szFileName As String) As Task(Of Boolean)
        'Open the file, for reading only, and close it on every path.
        Using fs As New FileStream(szFileName, FileMode.Open, FileAccess.Read)

            'Create a BinaryReader on the file.
            Dim br = New BinaryReader(fs)

            'Read the contents of the file into the byte array.
            Dim bytes As Byte() = br.ReadBytes(CInt(fs.Length))

            'Allocate some unmanaged memory for those bytes.
            Dim pUnmanagedBytes As IntPtr = Marshal.AllocCoTaskMem(CInt(fs.Length))

            'Copy the managed byte array into the unmanaged array.
            Marshal.Copy(bytes, 0, pUnmanagedBytes, CInt(fs.Length))

            'Send the unmanaged bytes to the printer.
            Dim bSuccess As Boolean = Await SendBytesToPrinter(szPrinterName, pUnmanagedBytes, CInt(fs.Length))

            'Free the unmanaged memory that you allocated earlier.
            Marshal.FreeCoTaskMem(pUnmanagedBytes)

            'Close the file.
            br.Close()

            ' Returning inside Using still disposes the stream.
            Return bSuccess
        End Using
    End Function

    ''' <summary>
    ''' Returns -1 when the drawer command was written and 0 otherwise, following the VB convention
    ''' that True is -1.
    ''' </summary>
    Public Async Function SendOpenCashDrawer(ByVal szPrinterName As String) As Task(Of Integer)
        Dim bSuccess = Await SendStringToPrinter(szPrinterName, AsciiControlChars.ESCPOS_OPEN_CASHDRAWER)

        Return If(bSuccess, -1, 0)

    End Function

    ''' <summary>
    ''' Converts the text to ANSI bytes, appends a line feed (Chr(10)), and sends it as one RAW job.
    ''' A Nothing printer name throws at Trim before anything is allocated.
    ''' </summary>
    Public Async Function SendStringToPrinter(ByVal szPrinterName As String, ByVal szString As String) As Task(Of Boolean)
        szPrinterName = szPrinterName.Trim()

        Dim pBytes As IntPtr = IntPtr.Zero
        Dim dwCount As Integer = 0

        Dim bSuccess As Boolean = False

        Try

            Dim szFutureMessage As String

            szFutureMessage = szString + Chr(10)

            ' Allocates unmanaged memory using the system ANSI code page and adds a terminating
            ' null byte.
            pBytes = Marshal.StringToCoTaskMemAnsi(szFutureMessage)
            ' The count covers only the message bytes, so the terminating null added by
            ' StringToCoTaskMemAnsi is not sent.
            dwCount = System.Text.Encoding.Default.GetByteCount(szFutureMessage)

            'Send the converted ANSI string to the printer.
            bSuccess = Await SendBytesToPrinter(szPrinterName, pBytes, dwCount)

        Finally
            ' Frees the buffer even if the send throws; pBytes stays IntPtr.Zero when allocation
            ' never happened.
            If (pBytes <> IntPtr.Zero) Then
                Marshal.FreeCoTaskMem(pBytes)
            End If

        End Try

        Return bSuccess

    End Function

End Class
