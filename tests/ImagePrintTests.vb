Imports System.Diagnostics
Imports System.IO
Imports Xunit

' Runs the built ImagePrint.exe with mono, as a user does, against the stand-in printer of
' stubs/printer.sh; a page it prints is a "%%Page:" line in the ImagePrint queue's file.
Public Class ImagePrintTests
    ''' <summary>
    ''' Nothing makes Run leave PRINTER unset, so the job goes to whatever the system treats as its
    ''' default printer.
    ''' </summary>
    Const DefaultPrinter As String = Nothing
    Const PrintedFile As String = "/var/spool/imageprint/ImagePrint.ps"
    ''' <summary>
    ''' Climbs three levels up from the test binary's folder. Relative image names like "tall.png"
    ''' resolve against this folder because Run makes it the working directory.
    ''' </summary>
    Shared ReadOnly TestsDir As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../.."))

    Private Shared Function Run(printer As String, ParamArray args() As String) As String
        ' Deleting the queue file first means PrintedPages only ever sees output from this run,
        ' and reports -1 when this run printed nothing.
        File.Delete(PrintedFile)
        Dim info As New ProcessStartInfo("mono")
        ' ArgumentList passes each argument as its own entry, so names need no quoting.
        info.ArgumentList.Add(Path.Combine(TestsDir, "../src/bin/Debug/net48/ImagePrint.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.WorkingDirectory = TestsDir
        info.RedirectStandardOutput = True
        ' Removing the inherited PRINTER value keeps the developer's environment from choosing the
        ' printer.
        info.Environment.Remove("PRINTER")
        If printer IsNot Nothing Then info.Environment("PRINTER") = printer
        Using p = Process.Start(info)
            ' Reading all output before WaitForExit stops the child from blocking on a full pipe.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Every run must exit with 0, including ones that only print an error such as "Invalid
            ' DPI Value.".
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    ' Waits until CUPS has no pending job, then counts the pages that landed; -1 when no job did.
    Private Shared Function PrintedPages() As Integer
        ' Checks up to 300 times, 100 ms apart, so about 30 seconds at most. If jobs are still
        ' pending after that, it counts whatever file exists.
        For i = 1 To 300
            Dim lpstat = Process.Start(New ProcessStartInfo("lpstat", "-o") With {.RedirectStandardOutput = True})
            Dim pending = lpstat.StandardOutput.ReadToEnd()
            lpstat.WaitForExit()
            If pending.Trim() = "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        If Not File.Exists(PrintedFile) Then Return -1
        Return File.ReadAllLines(PrintedFile).Count(Function(l) l.StartsWith("%%Page:"))
    End Function

    <Fact>
    Sub NoArgumentsPrintsHelp()
        Dim output = Run(DefaultPrinter)
        Assert.StartsWith("ImagePrint - Version 1.0.0" & vbLf & "Copyright (c) Example Software Group" & vbLf, output)
        Assert.Contains("ImagePrint.exe [Options] [Image File to Print]", output)
    End Sub

    <Fact>
    Sub LicenseAlonePrintsLicenceAndNoJob()
        Dim output = Run(DefaultPrinter, "-license")
        Assert.StartsWith("ImagePrint - Version 1.0.0" & vbLf & "Copyright (c) Example Software Group" & vbLf & "All rights reserved.", output)
        Assert.Contains("Neither the name of Example Software Group", output)
        Assert.DoesNotContain("Settings Parsed.", output)
        ' With "-license" alone, no job may reach the queue.
        Assert.Equal(-1, PrintedPages())
    End Sub

    <Fact>
    Sub LargeImageShrinksToFitAndIsCentred()
        Dim output = Run(DefaultPrinter, "tall.png")
        Assert.Contains("850 x 1100", output)
        Assert.Contains("Printer DPI: 300 x 300", output)
        ' The page is 850 x 1100, and the image is drawn 733.3333 wide by 1100 tall. It is centred
        ' across, since (850 - 733.3333) / 2 = 58.33334.
        Assert.Contains("Scale Factor: 1.363636" & vbLf & "Draw Image (58.33334,0,733.3333,1100)", output)
        ' This checks the default-printer run. The "Wide" run below deletes the file again.
        Assert.Equal(1, PrintedPages())
        ' On wide paper the tall image is turned, and fits.
        Assert.Contains("Scale Factor: 1" & vbLf & "Draw Image (100,50,1500,1000)", Run("Wide", "tall.png"))
    End Sub

    <Fact>
    Sub PaperWidthLimitsASquareImage()
        ' Width limits the image to 850 x 850, centred down the page at (1100 - 850) / 2 = 125.
        Assert.Contains("Scale Factor: 1.568627" & vbLf & "Draw Image (0,125,850,850)", Run(DefaultPrinter, "square.png"))
    End Sub

    <Fact>
    Sub SeveralImagesOnePageEachWideTurnedMissingLeftEmpty()
        Dim output = Run(DefaultPrinter, "wide.png", "nope.png", "tall.png")
        Dim drawn = "Draw Image (58.33334,0,733.3333,1100)"
        ' Splitting on the text and subtracting one counts how often it occurs. Both the turned
        ' wide image and the tall one draw the same box.
        Assert.Equal(2, output.Split(drawn).Length - 1)
        ' The missing file is reported between the first and last images and does not stop the
        ' run.
        Assert.Contains(drawn & vbLf & "File not found: nope.png" & vbLf & "850 x 1100", output)
        Assert.Equal(3, PrintedPages())
    End Sub

    <Fact>
    Sub AllowUpScaleGrowsSmallImageElseNaturalSize()
        Assert.Contains("Scale Factor: 0.1818182" & vbLf & "Draw Image (150,0,550,1100)", Run(DefaultPrinter, "-allowupscale", "small.png"))
        ' Unscaled, the small image is centred at (850 - 100) / 2 = 375 and (1100 - 200) / 2 =
        ' 450.
        Assert.Contains("Scale Factor: 1" & vbLf & "Draw Image (375,450,100,200)", Run(DefaultPrinter, "small.png"))
        Assert.Equal("", Run(DefaultPrinter, "-allowupscale"))
        ' Only the last run, which named no file, is checked here.
        Assert.Equal(-1, PrintedPages())
    End Sub

    <Fact>
    Sub FixedScaleTwoPrintsHalfSize()
        ' Halving gives 50 x 100, centred at (850 - 50) / 2 = 400 and (1100 - 100) / 2 = 500.
        Assert.Contains("Scale Factor: 2" & vbLf & "Draw Image (400,500,50,100)", Run(DefaultPrinter, "-fixedscale=2", "small.png"))
    End Sub

    <Fact>
    Sub DefaultDpiStandsInForPrinterWithoutDpi()
        Dim output = Run("NoDpi", "-defaultdpi=100", "small.png")
        Assert.Contains("Printer DPI: 0 x 0" & vbLf & "New Printer DPI: 100 x 100" & vbLf & "Scale Factor: 1" & vbLf & "Draw Image (263.5,284.5,300,600)", output)
        Assert.Equal("Invalid DPI Value." & vbLf, Run(DefaultPrinter, "-defaultdpi=0", "small.png"))
        ' This checks that the run rejected for a DPI of 0 queued nothing.
        Assert.Equal(-1, PrintedPages())
    End Sub

    <Fact>
    Sub LicenseFollowedByFilePrintsLicenceThenFileOnPageOne()
        Dim output = Run(DefaultPrinter, "-license", "small.png")
        Assert.Contains("All rights reserved.", output)
        Assert.DoesNotContain("File not found", output)
        Assert.Contains("Draw Image (375,450,100,200)", output)
        Assert.Equal(1, PrintedPages())
    End Sub
End Class
