' Runs a single-instance console print server that polls a WAITING folder under GLB_DISCOLAVORO
' once a second and prints each job it finds there. The target printer is carried in the job's
' file name: the part before the first underscore is file-name-safe Base64 of the printer name in
' UTF-8, which RestorePrinterName decodes and SanitizePrinterName produces. PNG jobs go to
' StampaWatcher.ElaboraFileIMG for a Windows PrintDocument, and ESCPOS jobs go to ElaboraFileTXT
' as raw text for ClassReceiptPrint_Spool, each on a thread-pool task. A finished job is moved,
' under the same name, to PRINTED on success or to ERROR on failure, and leaving WAITING is what
' marks it done.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Module PrinterSpoolServer

    ' --------------------------------------------------------------------------------------------
    ' WRITE FILE TEMPORANEO
    ' --------------------------------------------------------------------------------------------
    Public GLB_PATH_PRINTER_SPOOL_WAITING As String = ""
    ''' <summary>
    ''' Set by AvviaServer before any job starts; the watcher tasks read these to choose where a
    ''' finished job goes.
    ''' </summary>
    Public GLB_PATH_PRINTER_SPOOL_PRINTED As String = ""
    Public GLB_PATH_PRINTER_SPOOL_ERROR As String = ""

    ''' <summary>
    ''' AvviaServer appends folder names directly, so the value must end with a backslash: "C:\"
    ''' gives C:\SPOOL_POS\WAITING.
    ''' </summary>
    Public GLB_DISCOLAVORO As String = "C:\" 'Default value
    ''' <summary>
    ''' Replaced at the start of AvviaServer by the two-letter code of the current region.
    ''' </summary>
    Public GLB_COUNTRY_CHAR As String = "IT" 'Default value

    Private Const SW_MINIMIZE As Integer = 6  ' Icona minimizzata (già nella taskbar)
    Private Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Private Declare Function GetConsoleWindow Lib "kernel32.dll" () As IntPtr

    ''' <summary>
    ''' Kept in a module field so the named mutex stays referenced while the server runs; its
    ''' existence is what stops a second instance.
    ''' </summary>
    Private myMutex As Mutex

    Sub Main()

        ' Minimizes this process's own console window before anything else runs.
        ShowWindow(GetConsoleWindow(), SW_MINIMIZE)


        ' Usa un nome globale per il mutex
        Dim mutexName As String = "Global\SpoolPrintServer_POS2025"

        Dim createdNew As Boolean
        ' Asks for initial ownership. The Global\ prefix puts the name in the machine-wide
        ' namespace, so createdNew is False whenever any session already has it, and in that case
        ' this process does not own it.
        myMutex = New Mutex(True, mutexName, createdNew)

        If Not createdNew Then
            ' Già in esecuzione
            Console.WriteLine("Already running.")
            ' lascia finire il messaggio, senza chiudere troppo di colpo
            Thread.Sleep(2000)
            ' Returns without ReleaseMutex, because a mutex this process opened but does not own
            ' cannot be released.
            Return
        End If

        ' AvviaServer loops forever, so this Finally runs only if it throws; its End statements
        ' stop the process without reaching it.
        Try
            AvviaServer()
        Finally
            myMutex.ReleaseMutex()
        End Try

    End Sub

    Public Sub AvviaServer()

        GLB_COUNTRY_CHAR = GetCountryISOCode()
        GLB_PATH_PRINTER_SPOOL_WAITING = GLB_DISCOLAVORO & "SPOOL_POS\WAITING"
        GLB_PATH_PRINTER_SPOOL_PRINTED = GLB_DISCOLAVORO & "SPOOL_POS\PRINTED"
        GLB_PATH_PRINTER_SPOOL_ERROR = GLB_DISCOLAVORO & "SPOOL_POS\ERROR"

        ' Each of the three folders is created if absent; failing to create any one ends the
        ' process through End, since jobs could not be moved without it.
        If Not Directory.Exists(GLB_PATH_PRINTER_SPOOL_WAITING) Then
            Try
                Directory.CreateDirectory(GLB_PATH_PRINTER_SPOOL_WAITING)
            Catch ex As Exception
                Console.WriteLine(ex.Message, vbCritical, "ERROR")
                End
            End Try
        End If

        If Not Directory.Exists(GLB_PATH_PRINTER_SPOOL_PRINTED) Then
            Try
                Directory.CreateDirectory(GLB_PATH_PRINTER_SPOOL_PRINTED)
            Catch ex As Exception
                Console.WriteLine(ex.Message, vbCritical, "ERROR")
                End
            End Try
        End If

        If Not Directory.Exists(GLB_PATH_PRINTER_SPOOL_ERROR) Then
            Try
                Directory.CreateDirectory(GLB_PATH_PRINTER_SPOOL_ERROR)
            Catch ex As Exception
                Console.WriteLine(ex.Message, vbCritical, "ERROR")
                End
            End Try
        End If

        Console.WriteLine("Starting Printer Server...")
        Console.WriteLine("Monitor path: " & GLB_PATH_PRINTER_SPOOL_WAITING)
        If Not Directory.Exists(GLB_PATH_PRINTER_SPOOL_WAITING) Then Directory.CreateDirectory(GLB_PATH_PRINTER_SPOOL_WAITING)

        ' One watcher serves every task; it has no fields, so concurrent jobs share no state
        ' through it.
        Dim watcher As New StampaWatcher()
        Dim avviati As New HashSet(Of String)


        Do
            Try
                ' A job leaves WAITING only when its task moves it, so each pass lists every file
                ' still there. Extensions other than .PNG and .ESCPOS are never moved. avviati
                ' holds the files already handed to a task, so a slow job is started only once;
                ' a file is forgotten when it has left WAITING.
                Dim files As String() = Directory.GetFiles(GLB_PATH_PRINTER_SPOOL_WAITING, "*.*")
                avviati.IntersectWith(files)
                For Each f In files
                    If Not avviati.Add(f) Then Continue For
                    Console.WriteLine("Printing: " & Path.GetFileName(f))

                    Try

                        ' Matching uses the upper-cased path, so .png and .Png match too; the loop
                        ' starts the task and does not wait for it.
                        If f.ToUpper().EndsWith(".PNG") Then
                            Task.Run(Sub() watcher.ElaboraFileIMG(f))
                        End If

                        If f.ToUpper().EndsWith(".ESCPOS") Then
                            ' ElaboraFileTXT is an Async Sub, so this task finishes at its first
                            ' Await while printing goes on, and its own Try handles its failures.
                            Task.Run(Sub() watcher.ElaboraFileTXT(f))
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error file: " & ex.Message)
                    End Try

                Next
            Catch ex As Exception
                Console.WriteLine("Error Server: " & ex.Message)
            End Try

            ' Della CPU
            Threading.Thread.Sleep(1000)
        Loop

    End Sub


    Public Function GetCountryISOCode() As String
        ' Follows the current user's regional settings, e.g. "IT" for Italy.
        Return System.Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName
    End Function

    Public Function SanitizePrinterName(originalName As String) As String
        ' Encodes to UTF-8 and then Base64, and makes it file-name safe: + becomes -, / becomes _,
        ' and = padding is dropped. For "AB", bytes 41 42 give "QUI=", which is returned as "QUI".
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(originalName)
        Dim base64 As String = Convert.ToBase64String(bytes)

        ' Rende il base64 compatibile con i filename
        Return base64.Replace("+", "-").Replace("/", "_").Replace("=", "")

    End Function

    Public Function RestorePrinterName(safeName As String) As String
        ' The encoded name ends at the first underscore, so "QUI_123.PNG" gives "QUI". If there is
        ' no underscore, IndexOf returns -1 and Substring throws, and the calling watcher then
        ' moves the job to ERROR.
        Dim index As Integer = safeName.IndexOf("_")
        Dim base64 As String = safeName.Substring(0, index)

        ' Ripristina simboli originali
        base64 = base64.Replace("-", "+").Replace("_", "/")

        ' Ripristina padding
        Dim padding As Integer = base64.Length Mod 4
        ' Base64 length must be a multiple of 4. "QUI" leaves 3, so one = is added. A remainder of
        ' 1 never comes from SanitizePrinterName; the three = added then make FromBase64String
        ' throw.
        If padding > 0 Then
            base64 = base64 & New String("="c, 4 - padding)
        End If

        Dim bytes As Byte() = Convert.FromBase64String(base64)
        Return Encoding.UTF8.GetString(bytes)

    End Function

End Module

''' <summary>
''' Per-job workers called by the server loop. Each moves its file out of WAITING when done, and
''' that lets the loop forget the file.
''' </summary>
Public Class StampaWatcher

    Public Sub ElaboraFileIMG(percorsoFileCompleto As String)
        Try
            ' Forza un piccolo ritardo per dare tempo al sistema di rilasciare il file
            Threading.Thread.Sleep(100) ' Aspetta 100 ms

            Dim nomeFile As String = Path.GetFileName(percorsoFileCompleto)
            ' A name that does not decode throws here, before anything is printed, and the job
            ' goes to ERROR.
            Dim nomeStampante As String = RestorePrinterName(nomeFile)

            ' Stampa usando la classe di stampa Windows
            StampaPNG(percorsoFileCompleto, nomeStampante)

            Dim destinazione As String = Path.Combine(GLB_PATH_PRINTER_SPOOL_PRINTED, Path.GetFileName(percorsoFileCompleto))
            ' Move keeps the file name and throws if PRINTED already has a file with that name, so
            ' such a printed job ends in ERROR.
            File.Move(percorsoFileCompleto, destinazione)

        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            ' A failed move to ERROR is ignored; the file then stays in WAITING, and while it
            ' stays the server loop does not start it again.
            Try
                Dim destinazione As String = Path.Combine(GLB_PATH_PRINTER_SPOOL_ERROR, Path.GetFileName(percorsoFileCompleto))
                File.Move(percorsoFileCompleto, destinazione)
            Catch
            End Try
        End Try
    End Sub

    Public Sub StampaPNG(percorsoFilePNG As String, nomeStampante As String)
        ' --------------------------------------------------------------------------------------------------------
        ' STAMPA FILE PNG
        ' --------------------------------------------------------------------------------------------------------
        Try

            ' FromFile keeps the file locked until disposal; Print is synchronous, so the Using
            ' has released the file before ElaboraFileIMG moves it.
            Using img As Image = Image.FromFile(percorsoFilePNG)

                Dim pd As New System.Drawing.Printing.PrintDocument()
                pd.PrinterSettings.PrinterName = nomeStampante

                ' Draws the image once and sets HasMorePages False, so each job prints a single
                ' page.
                AddHandler pd.PrintPage, Sub(sender, e)
                                             ' Ottieni l'area stampabile
                                             Dim printableArea As Rectangle = e.MarginBounds

                                             ' Calcola fattore di scala per stare nell'area stampabile
                                             Dim scale As Double = Math.Min(printableArea.Width / img.Width, printableArea.Height / img.Height)

                                             ' Nuove dimensioni proporzionate
                                             Dim scaledWidth As Integer = CInt(img.Width * scale)
                                             ' VB's / gives a Double even for Integer sizes, so
                                             ' the scale is fractional and keeps the aspect ratio.
                                             ' With margins 700 x 1000 and an image 350 x 1000,
                                             ' scale is Min(2, 1) = 1; a 100 x 100 image would be
                                             ' enlarged to 700 x 700.
                                             Dim scaledHeight As Integer = CInt(img.Height * scale)

                                             ' Centra se vuoi (facoltativo)
                                             Dim x As Integer = printableArea.Left + (printableArea.Width - scaledWidth) \ 2
                                             ' Centering uses integer division: in the first
                                             ' example x = Left + (700 - 350) \ 2 = Left + 175,
                                             ' and y = Top.
                                             Dim y As Integer = printableArea.Top + (printableArea.Height - scaledHeight) \ 2

                                             e.Graphics.DrawImage(img, x, y, scaledWidth, scaledHeight)
                                             e.HasMorePages = False
                                         End Sub

                pd.Print()
            End Using

        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            ' Passed on, so that ElaboraFileIMG moves the job to ERROR.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The caller cannot await an Async Sub, so failures must end here, in the Try, rather than
    ''' reach the caller.
    ''' </summary>
    Public Async Sub ElaboraFileTXT(percorsoFileCompleto As String)
        Try
            ' Forza un piccolo ritardo per dare tempo al sistema di rilasciare il file
            Threading.Thread.Sleep(50) ' Aspetta 50 ms

            Dim nomeFile As String = Path.GetFileName(percorsoFileCompleto)
            Dim nomeStampante As String = RestorePrinterName(nomeFile)

            ' Reads the whole job as one string, taking the encoding from a byte order mark and
            ' otherwise using UTF-8.
            Dim sTestoFile As String = File.ReadAllText(percorsoFileCompleto)

            ' STAMPA PRINCIPALE
            Await StampaTXT(sTestoFile, nomeStampante)

            Dim destinazione As String = Path.Combine(GLB_PATH_PRINTER_SPOOL_PRINTED, Path.GetFileName(percorsoFileCompleto))
            ' Reached only after the awaited send has returned True.
            File.Move(percorsoFileCompleto, destinazione)

        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Try
                Dim destinazione As String = Path.Combine(GLB_PATH_PRINTER_SPOOL_ERROR, Path.GetFileName(percorsoFileCompleto))
                File.Move(percorsoFileCompleto, destinazione)
            Catch
            End Try
        End Try
    End Sub

    Public Async Function StampaTXT(sTestoFile As String,
                           nomeStampante As String
                            ) As Task

        Try

            ' A new helper for each job, so concurrent jobs never share a helper instance.
            Dim printerHelper As New ClassReceiptPrint_Spool()
            ' A False result becomes an IOException, so it takes the same path to ERROR as any
            ' thrown failure.
            If Not Await printerHelper.SendStringToPrinter(nomeStampante, sTestoFile) Then
                Throw New IOException("The printer did not take the job: " & nomeStampante)
            End If


        Catch ex As Exception
            ' Passed on, so that ElaboraFileTXT logs it and moves the job to ERROR.
            Throw
        End Try

    End Function

End Class
