Imports System.IO
Imports System.Text
Imports Xunit

Public Class AcrobatHelperTests
    Private ReadOnly h As New Helpers

    <Fact>
    Public Sub PrintPrintsTheRepeatCountAsAnImage()
        ' The count "2" gives two identical output lines and the third number "1" selects printing
        ' as an image, and exit code 1 marks success.
        Dim r = h.Run("AcrobatHelper", "print", h.MakePdf(3), "Office", "2", "1", "1", "all", "no")
        Assert.Equal(1, r.Code)
        ' With "all", the three-page file is printed as zero-based pages 0 to 2.
        Assert.Equal(Enumerable.Repeat("Printer 'Office': doc.pdf, pages 0-2, as an image at 600 dpi", 2), h.Lines(r.Output))
    End Sub

    <Fact>
    Public Sub PrintWithoutRasterizeGoesAsPostScript()
        Dim r = h.Run("AcrobatHelper", "print", h.MakePdf(3), "Office", "1", "1", "0", "all", "no")
        ' The tuple compares the whole output, so a count of 1 must give exactly one line ending
        ' in a line feed.
        Assert.Equal((1, "Printer 'Office': doc.pdf, pages 0-2, as PostScript" & vbLf), r)
    End Sub

    <Fact>
    Public Sub FilesThatAreNotPdfsPrintNothing()
        Dim notPdf = Path.Combine(h.Dir, "text.pdf")
        File.WriteAllText(notPdf, "plain text")
        For Each file In {notPdf, Path.Combine(h.Dir, "missing.pdf")}
            ' A file without the %PDF start and a missing file both fail to open, so the run
            ' prints nothing and exits 0.
            Assert.Equal((0, ""), h.Run("AcrobatHelper", "print", file, "Office", "1", "1", "1", "all", "no"))
        Next
    End Sub

    <Fact>
    Public Sub EmptyPrinterLogsTheExceptionInUtf16()
        Dim log = "print.log"
        Assert.Equal((0, ""), h.Run("AcrobatHelper", "print", h.MakePdf(1), "", "1", "1", "1", "all", log))
        ' The log is written as UTF-16 and carries the message of the exception raised for the
        ' empty printer name.
        Assert.Contains("Exception appears in the print method call: 'No such printer", File.ReadAllText(Path.Combine(h.Dir, log), Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub OtherVerbsAndTooFewArgumentsEndWithZero()
        Dim pdf = h.MakePdf(1)
        ' An unknown verb, too few arguments and no arguments all end with exit 0 and no output.
        Assert.Equal((0, ""), h.Run("AcrobatHelper", "show", pdf, "Office", "1", "1", "1", "all", "no"))
        Assert.Equal((0, ""), h.Run("AcrobatHelper", "print", pdf, "Office", "1"))
        Assert.Equal((0, ""), h.Run("AcrobatHelper"))
    End Sub
End Class
