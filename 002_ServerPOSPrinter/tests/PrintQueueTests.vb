Imports System.Threading

''' <summary>
''' Runs ServerPOSPrinter.exe under Mono in a new working folder, beside the CUPS queue POS that
''' .ci/run sets up (stubs/cups-pos.sh); the queue's backend writes each job to a file.
''' </summary>
Public Class ServerProcessFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder, so spool folders left by earlier runs do not affect it.
    ''' </summary>
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "spool-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Output As String
    Private ReadOnly Server As Process

    Public Sub New()
        ' lpstat -v prints the queue's device URI. The part after "posfile:" is the folder the
        ' backend writes jobs to. A queue that is missing or has another URI makes the index (1)
        ' throw.
        Dim lpstat As Process = Process.Start(New ProcessStartInfo("lpstat", "-v " & PrintQueueTests.Queue) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Output = lpstat.StandardOutput.ReadToEnd().Split({"posfile:"}, StringSplitOptions.None)(1).Trim()
        Directory.CreateDirectory(WorkFolder)
        ' The server's working directory is the new folder, which is where its spool paths end up.
        Server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerPOSPrinter.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = WorkFolder})
    End Sub

    Public Function SpoolFolder(name As String) As String
        ' On Unix the Windows-style path is not rooted, so it becomes one entry inside WorkFolder
        ' whose name holds the colon and backslashes. That is where the tests wait for the
        ' server's folders to appear.
        Return Path.Combine(WorkFolder, "C:\SPOOL_POS\" & name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped and waited for before the folder it works in is deleted.
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(WorkFolder, True)
    End Sub
End Class

Public Class PrintQueueTests
    Implements IClassFixture(Of ServerProcessFixture)

    Public Const Queue As String = "POS"
    Private ReadOnly Server As ServerProcessFixture

    Public Sub New(server As ServerProcessFixture)
        Me.Server = server
    End Sub

    Private Shared Sub WaitUntil(condition As Func(Of Boolean), what As String)
        ' Each wait gives up after 30 seconds and throws with the name of the step it was waiting
        ' for.
        Dim limit As Date = Now.AddSeconds(30)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException(what)
            Thread.Sleep(100)
        Loop
    End Sub

    Private Function Printed() As String()
        ' The CUPS backend writes each job as a job-*.prn file in the folder read from lpstat.
        Return Directory.GetFiles(Server.Output, "job-*.prn")
    End Function

    ''' <summary>Drops a job into WAITING under its final name in one step.</summary>
    Private Sub Queue_Job(name As String, write As Action(Of String))
        ' The job is written outside the spool first, so the server never picks up a partly
        ' written file.
        Dim draft As String = Path.Combine(Server.WorkFolder, name)
        write(draft)
        ' The server creates WAITING itself, so moving the job before then would fail.
        WaitUntil(Function() Directory.Exists(Server.SpoolFolder("WAITING")), "server start")
        File.Move(draft, Path.Combine(Server.SpoolFolder("WAITING"), name))
    End Sub

    <Fact>
    Public Sub EscPosJobArrivesByteForByteAndMovesToPrinted()
        ' The server reads the target queue from the part of the name before the underscore. The
        ' GUID keeps names apart across tests.
        Dim name As String = SanitizePrinterName(Queue) & "_" & Guid.NewGuid().ToString("N") & ".ESCPOS"
        Dim text As String = "RECEIPT " & name & vbLf & ChrW(27) & "d" & ChrW(3)
        Queue_Job(name, Sub(f) File.WriteAllText(f, text))
        ' The printed output must equal the text plus one trailing line feed.
        WaitUntil(Function() Printed().Any(Function(f) File.ReadAllText(f) = text & vbLf), "receipt printed")
        WaitUntil(Function() File.Exists(Path.Combine(Server.SpoolFolder("PRINTED"), name)), "moved to PRINTED")
    End Sub

    <Fact>
    Public Sub PngJobComesOutAsPostScriptAndMovesToPrinted()
        ' The files present now are excluded, so only output from this job counts.
        Dim before As String() = Printed()
        Dim name As String = SanitizePrinterName(Queue) & "_" & Guid.NewGuid().ToString("N") & ".PNG"
        Queue_Job(name, Sub(f)
                            Using img As New Bitmap(40, 20)
                                Graphics.FromImage(img).FillRectangle(Brushes.Black, 5, 5, 10, 10)
                                img.Save(f, Imaging.ImageFormat.Png)
                            End Using
                        End Sub)
        ' The PNG must come out as PostScript, recognised by its %!PS header.
        WaitUntil(Function() Printed().Except(before).Any(Function(f) File.ReadAllText(f).StartsWith("%!PS")), "page printed")
        WaitUntil(Function() File.Exists(Path.Combine(Server.SpoolFolder("PRINTED"), name)), "moved to PRINTED")
    End Sub

    <Fact>
    Public Sub JobsThatCannotPrintMoveToErrorAndPrintNothing()
        Dim marker As String = "NO PRINTER " & Guid.NewGuid().ToString("N")
        Dim unknown As String = SanitizePrinterName("NO SUCH QUEUE") & "_" & Guid.NewGuid().ToString("N")
        ' The first name has no underscore, so no queue name can be restored from it. The other
        ' two name a queue that does not exist.
        Dim names As String() = {marker.Replace(" ", "") & ".ESCPOS", unknown & ".ESCPOS", unknown & ".PNG"}
        Queue_Job(names(0), Sub(f) File.WriteAllText(f, marker))
        Queue_Job(names(1), Sub(f) File.WriteAllText(f, marker))
        ' Call is needed to use a method of a New expression as a statement.
        Queue_Job(names(2), Sub(f) Call New Bitmap(4, 4).Save(f, Imaging.ImageFormat.Png))
        For Each name As String In names
            WaitUntil(Function() File.Exists(Path.Combine(Server.SpoolFolder("ERROR"), name)), "moved to ERROR: " & name)
        Next
        ' None of the three jobs may put the marker into any output file.
        Assert.DoesNotContain(Printed(), Function(f) File.ReadAllText(f).Contains(marker))
    End Sub

    ''' <summary>A job whose move fails stays in WAITING, and the next passes leave it alone.</summary>
    <Fact>
    Public Sub JobStillWaitingIsPrintedOnce()
        Dim name As String = SanitizePrinterName(Queue) & "_" & Guid.NewGuid().ToString("N") & ".ESCPOS"
        ' Same-named files already in PRINTED and ERROR make the server's move out of WAITING
        ' fail.
        For Each folder As String In {"PRINTED", "ERROR"}
            Directory.CreateDirectory(Server.SpoolFolder(folder))
            File.WriteAllText(Path.Combine(Server.SpoolFolder(folder), name), "")
        Next
        Queue_Job(name, Sub(f) File.WriteAllText(f, name))
        WaitUntil(Function() Printed().Any(Function(f) File.ReadAllText(f).Contains(name)), "printed")
        ' Three seconds gives later passes time to print the waiting job again, which
        ' Assert.Single would then catch.
        Thread.Sleep(3000)
        Assert.Single(Printed(), Function(f) File.ReadAllText(f).Contains(name))
    End Sub

    <Fact>
    Public Sub CashDrawerPulseGoesToTheQueueOnly()
        Dim printer As New ClassReceiptPrint_Spool()
        Dim before As String() = Printed()
        ' An unknown queue returns 0 and prints nothing, while the real queue returns -1.
        Assert.Equal(0, printer.SendOpenCashDrawer("NO SUCH QUEUE").Result)
        Assert.Equal(before, Printed())

        Assert.Equal(-1, printer.SendOpenCashDrawer(Queue).Result)
        ' The expected output is exactly these pulse bytes, encoded with Encoding.Default.
        Dim pulse As Byte() = Encoding.Default.GetBytes(ChrW(27) & "p0" & Chr(25) & Chr(250) & vbLf)
        WaitUntil(Function() Printed().Except(before).Any(Function(f) File.ReadAllBytes(f).SequenceEqual(pulse)), "pulse printed")
    End Sub

    <Fact>
    Public Sub FileBytesReachTheQueueUnchanged()
        ' All 256 byte values, so any byte changed or dropped on the way would show.
        Dim bytes As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bin")
        IO.File.WriteAllBytes(file, bytes)
        Dim before As String() = Printed()
        ' Another program that holds the file open for reading does not stop it.
        Using held As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(ClassReceiptPrint_Spool.SendFileToPrinter(Queue, file).Result)
        End Using
        WaitUntil(Function() Printed().Except(before).Any(Function(f) IO.File.ReadAllBytes(f).SequenceEqual(bytes)), "file printed")
    End Sub

End Class
