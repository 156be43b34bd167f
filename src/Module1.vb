' Prints each image file named on the command line as its own page on the default printer, sized
' from its pixel count and the printer's resolution. Main consumes leading option arguments in a
' fixed order, which leaves intCurrentFile on the first file name, and then starts one print job.
' PrintPageHandler runs once per page: it prints the file at intCurrentFile, advances the index,
' and asks for another page until the last argument is reached. The module fields carry the parsed
' settings and this file cursor from Main to the handler.
Imports System.Math
Imports System.Drawing
Imports System.Text.RegularExpressions

Module Module1

    ''' <summary>
    ''' Holds the whole argument array, options included, so intCurrentFile must be moved past the
    ''' options before printing starts.
    ''' </summary>
    Dim strFileNames() As String
    Dim intCurrentFile As Integer
    Dim intDefaultRes As Integer
    ''' <summary>
    ''' Read only when boolFixedScale is True.
    ''' </summary>
    Dim sngFixedScale As Single
    Dim boolFixedScale As Boolean
    Dim boolAllowUpScale As Boolean

    ''' <summary>
    ''' Used both for image sizes in hundredths of an inch and for the drawing origin.
    ''' </summary>
    Private Structure SXY
        Dim X As Single
        Dim Y As Single
    End Structure

    Private Structure SPrinterDPI
        Dim DPIx As Single
        Dim DPIy As Single
    End Structure

    ''' <summary>
    ''' The Regex matches are not anchored, so any argument that contains an option's text counts as
    ''' that option.
    ''' </summary>
    <STAThread()> _
    Sub Main(ByVal args() As String)
        Dim PrintDoc As New Printing.PrintDocument

        If args.Length = 0 Then
            PrintHelp()
            Exit Sub
        End If
        strFileNames = args
        intCurrentFile = 0

        intDefaultRes = 200
        boolFixedScale = False
        boolAllowUpScale = False
        ' Options are recognised only in the order defaultdpi, fixedscale, allowupscale, license,
        ' each at most once and only at the current position; an option given out of order is
        ' treated as a file name.
        If Regex.Match(args(intCurrentFile), "-defaultdpi=[0-9]+", RegexOptions.IgnoreCase).Success Then
            ' For example, "-defaultdpi=300" yields 300, while "-defaultdpi=0" is rejected by the
            ' check below.
            intDefaultRes = Val(Regex.Match(args(intCurrentFile), "-defaultdpi=([0-9]+)", RegexOptions.IgnoreCase).Result("$1"))
            If intDefaultRes < 1 Then
                Console.WriteLine("Invalid DPI Value.")
                Exit Sub
            End If
            intCurrentFile += 1
        End If
        If intCurrentFile < args.Length AndAlso Regex.Match(args(intCurrentFile), "-fixedscale=[\.0-9]+", RegexOptions.IgnoreCase).Success Then
            sngFixedScale = Val(Regex.Match(args(intCurrentFile), "-fixedscale=([\.0-9]+)", RegexOptions.IgnoreCase).Result("$1"))
            boolFixedScale = True
            intCurrentFile += 1
        End If
        If intCurrentFile < args.Length AndAlso Regex.Match(args(intCurrentFile), "-allowupscale", RegexOptions.IgnoreCase).Success Then
            boolAllowUpScale = True
            intCurrentFile += 1
        End If
        If intCurrentFile < args.Length AndAlso Regex.Match(args(intCurrentFile), "-license", RegexOptions.IgnoreCase).Success Then
            PrintLicense()
            intCurrentFile += 1
            ' Exits here only when -license was the sole argument; otherwise the next check stops
            ' the program if no file names follow.
            If args.Length = 1 Then
                Exit Sub
            End If
        End If
        ' When only options were given, nothing is printed.
        If intCurrentFile = args.Length Then Exit Sub
        Console.WriteLine("Settings Parsed.")

        ' Print raises PrintPage again for as long as the handler leaves HasMorePages True.
        AddHandler PrintDoc.PrintPage, AddressOf PrintPageHandler
        PrintDoc.Print()
        RemoveHandler PrintDoc.PrintPage, AddressOf PrintPageHandler
    End Sub

    Private Sub PrintHelp()
        With My.Application.Info.Version
            Console.WriteLine("ImagePrint - Version " & .Major & "." & .Minor & "." & .Revision)
        End With
        Console.WriteLine(My.Application.Info.Copyright)
        Console.WriteLine("" & vbCrLf & _
"A command line tool thats prints an image file to the default printer." & vbCrLf & _
"It will auto fit (i.e. down-size) the image to the media specified in the " & vbCrLf & _
"printer settings." & vbCrLf & _
vbCrLf & _
"Usage:" & vbCrLf & _
vbCrLf & _
vbTab & "ImagePrint.exe [Options] [Image File to Print]" & vbCrLf & _
vbCrLf & _
"Options:" & vbCrLf & _
"-allowupscale" & vbTab & vbTab & "Allow image to be scaled up to fit page." & vbCrLf & _
vbTab & vbTab & vbTab & "(e.g. Prints larger than actual image size)" & vbCrLf & _
"-defaultdpi=xxx" & vbTab & vbTab & "Specify a default printer dpi if it's not available." & vbCrLf & _
vbTab & vbTab & vbTab & "Defaults to 200dpi." & vbCrLf & _
"-fixedscale=xx.xxx" & vbTab & "Use a fixed scale factor instead of auto fitting." & vbCrLf & _
"-License" & vbTab & vbTab & "Prints the license this program is distributed under.")

    End Sub

    Private Sub PrintLicense()
        With My.Application.Info.Version
            Console.WriteLine("ImagePrint - Version " & .Major & "." & .Minor & "." & .Revision)
        End With
        Console.WriteLine(My.Application.Info.Copyright)
        Console.WriteLine("All rights reserved." & vbCrLf & vbCrLf & _
"Redistribution and use in source and binary forms, with or without" & vbCrLf & _
"modification, are permitted provided that the following conditions are met:" & vbCrLf & _
"    * Redistributions of source code must retain the above copyright" & vbCrLf & _
"      notice, this list of conditions and the following disclaimer." & vbCrLf & _
"    * Redistributions in binary form must reproduce the above copyright" & vbCrLf & _
"      notice, this list of conditions and the following disclaimer in the" & vbCrLf & _
"      documentation and/or other materials provided with the distribution." & vbCrLf & _
"    * Neither the name of Example Software Group nor the" & vbCrLf & _
"      names of its contributors may be used to endorse or promote products" & vbCrLf & _
"      derived from this software without specific prior written permission." & vbCrLf & vbCrLf & _
"THIS SOFTWARE IS PROVIDED BY THE COPYRIGHT HOLDERS AND CONTRIBUTORS ""AS IS"" AND" & vbCrLf & _
"ANY EXPRESS OR IMPLIED WARRANTIES, INCLUDING, BUT NOT LIMITED TO, THE IMPLIED" & vbCrLf & _
"WARRANTIES OF MERCHANTABILITY AND FITNESS FOR A PARTICULAR PURPOSE ARE" & vbCrLf & _
"DISCLAIMED. IN NO EVENT SHALL Example Software Group or John Doe BE LIABLE FOR ANY" & vbCrLf & _
"DIRECT, INDIRECT, INCIDENTAL, SPECIAL, EXEMPLARY, OR CONSEQUENTIAL DAMAGES" & vbCrLf & _
"(INCLUDING, BUT NOT LIMITED TO, PROCUREMENT OF SUBSTITUTE GOODS OR SERVICES;" & vbCrLf & _
"LOSS OF USE, DATA, OR PROFITS; OR BUSINESS INTERRUPTION) HOWEVER CAUSED AND" & vbCrLf & _
"ON ANY THEORY OF LIABILITY, WHETHER IN CONTRACT, STRICT LIABILITY, OR TORT" & vbCrLf & _
"(INCLUDING NEGLIGENCE OR OTHERWISE) ARISING IN ANY WAY OUT OF THE USE OF THIS" & vbCrLf & _
"SOFTWARE, EVEN IF ADVISED OF THE POSSIBILITY OF SUCH DAMAGE." & vbCrLf)

    End Sub

    Private Sub PrintPageHandler(ByVal sender As Object, ByVal args As Printing.PrintPageEventArgs)
        ' UBound is the last index, so the index is compared before it is advanced. HasMorePages
        ' is set before the file check, so a missing file still takes up a page, which is left
        ' empty.
        If intCurrentFile = UBound(strFileNames) Then  'We're printing the last one still
            args.HasMorePages = False
        Else
            args.HasMorePages = True
        End If

        If Not IO.File.Exists(strFileNames(intCurrentFile)) Then
            Console.WriteLine("File not found: " & strFileNames(intCurrentFile))
            intCurrentFile += 1
            Exit Sub
        End If
        Dim sngScale As Single
        Dim sXYImage As SXY
        Dim sXYDraw As SXY
        ' Image.FromFile keeps the file open until the Dispose at the end of this handler.
        Dim imOriginal As Image = Image.FromFile(strFileNames(intCurrentFile))
        intCurrentFile += 1

        ' A wide image on tall paper, or a tall image on wide paper, is turned so that its long side
        ' lies along the paper's long side.
        If Sign(imOriginal.Width - imOriginal.Height) * Sign(args.PageSettings.PaperSize.Width - args.PageSettings.PaperSize.Height) < 0 _
            AndAlso Not args.PageSettings.Landscape Then
            imOriginal.RotateFlip(RotateFlipType.Rotate90FlipNone)
        End If
        Console.WriteLine(args.PageSettings.PaperSize.Width & " x " & args.PageSettings.PaperSize.Height)
        Dim printerDpi As New SPrinterDPI
        printerDpi.DPIx = 0
        printerDpi.DPIy = 0
        ' If several resolutions are of the Custom kind, the last one listed wins; if none is,
        ' both values stay 0.
        With args.PageSettings.PrinterSettings.PrinterResolutions
            Dim I As Integer
            For I = 0 To .Count - 1
                Console.Write(.Item(I).X & " " & .Item(I).Y & vbCrLf)
                If .Item(I).Kind = Printing.PrinterResolutionKind.Custom Then
                    printerDpi.DPIx = .Item(I).X
                    printerDpi.DPIy = .Item(I).Y
                End If
            Next
        End With
        Console.WriteLine("Printer DPI: " & printerDpi.DPIx & " x " & printerDpi.DPIy)
        ' A value below 20 on either axis, including the 0 left when nothing was found, falls back
        ' to intDefaultRes, which is 200 unless -defaultdpi was given.
        If printerDpi.DPIx < 20 Or printerDpi.DPIy < 20 Then
            printerDpi.DPIx = intDefaultRes
            printerDpi.DPIy = intDefaultRes
        End If
        Console.WriteLine("New Printer DPI: " & printerDpi.DPIx & " x " & printerDpi.DPIy)

        ' PaperSize is in hundredths of an inch, so pixels / dpi * 100 gives the natural print
        ' size in the same unit; for example, 2000 px at 200 dpi becomes 1000, which is ten
        ' inches.
        sXYImage.X = (imOriginal.Width / printerDpi.DPIx) * 100
        sXYImage.Y = (imOriginal.Height / printerDpi.DPIy) * 100
        Dim szPaper As Printing.PaperSize = args.PageSettings.PaperSize
        Dim sngLong, sngShort As Single
        If szPaper.Width > szPaper.Height Then
            sngLong = szPaper.Width
            sngShort = szPaper.Height
        Else
            sngLong = szPaper.Height
            sngShort = szPaper.Width
        End If
        Dim sXYimageL, sXYimageS As Single

        If sXYImage.X > sXYImage.Y Then
            sXYimageL = sXYImage.X
            sXYimageS = sXYImage.Y
        Else
            sXYimageL = sXYImage.Y
            sXYimageS = sXYImage.X
        End If
        ' The larger of the long-to-long and short-to-short ratios is taken so that both sides
        ' fit. For example, a 2200 x 1275 image on 1100 x 850 paper gives 2.0 and 1.5, so the
        ' scale is 2.0 and the image is drawn at 1100 x 637.5.
        sngScale = sXYimageL / sngLong
        If sngScale < sXYimageS / sngShort Then
            sngScale = sXYimageS / sngShort
        End If

        ' A ratio below 1 means the image is smaller than the paper; it is kept at natural size
        ' unless -allowupscale was given.
        If sngScale < 1 And Not boolAllowUpScale Then
            sngScale = 1
        End If
        ' A fixed scale replaces the computed value and skips the clamp above.
        If boolFixedScale Then
            sngScale = sngFixedScale
        End If

        Console.WriteLine("Scale Factor: " & sngScale)
        ' Sizes are divided by the scale, so a scale of 2 halves the image and a scale of 0.5
        ' doubles it.
        sXYDraw.X = sXYImage.X / sngScale
        sXYDraw.Y = sXYImage.Y / sngScale

        ' Centres the image on the paper. The offset goes negative when the drawn size is larger
        ' than the paper, which can happen with -fixedscale.
        sXYImage.X = (args.PageSettings.PaperSize.Width - sXYDraw.X) / 2
        sXYImage.Y = (args.PageSettings.PaperSize.Height - sXYDraw.Y) / 2
        Console.WriteLine("Draw Image (" & sXYImage.X & "," & sXYImage.Y & "," _
            & sXYDraw.X & "," & sXYDraw.Y & ")")
        args.Graphics.DrawImage(imOriginal, sXYImage.X, sXYImage.Y, _
            sXYDraw.X, sXYDraw.Y)
        ' Disposing the image releases the file it was loaded from.
        imOriginal.Dispose()
    End Sub
End Module
