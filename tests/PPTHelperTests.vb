Imports System.IO
Imports Xunit

Public Class PPTHelperTests
    Private ReadOnly h As New Helpers

    <Fact>
    Public Sub PrintPrintsEachRangeAndLogs()
        Dim log = "print.log"
        ' After the file come printer, copies, a collate flag, ranges and log. The ranges
        ' "1-2;4,all" split on both ";" and ",", giving 1-2, 4-4 and 1-4 for four slides.
        Dim r = h.Run("PPTHelper", "print", h.MakeDeck(4), "Office", "2", "1", "1-2;4,all", log)
        Assert.Equal(1, r.Code)
        Assert.Equal({"Printer 'Office': deck.pptx, slides 1-2, 2 copies, collate True",
                      "Printer 'Office': deck.pptx, slides 4-4, 2 copies, collate True",
                      "Printer 'Office': deck.pptx, slides 1-4, 2 copies, collate True"}, h.Lines(r.Output))
        Dim text = File.ReadAllText(Path.Combine(h.Dir, log))
        ' MakeDeck marks the deck as final and the log reports that mark as unchecked. This log is
        ' read as plain text, unlike the UTF-16 Acrobat log.
        Assert.Contains("'Mark as final' feature is unchecked", text)
        Assert.Contains("ClosePPTHelperApp( 'success' )", text)
    End Sub

    <Fact>
    Public Sub ConvertWithoutOverwriteNumbersTheOutputs()
        Dim deck = h.MakeDeck(4), output = Path.Combine(h.Dir, "out.pdf")
        For run = 1 To 2
            ' With overwrite "0", each range of "1-2;3" gets its own file and taken names get the
            ' next free number: run one writes out.pdf and out 1.pdf, run two out 2.pdf and out
            ' 3.pdf.
            Assert.Equal(1, h.Run("PPTHelper", "convert", deck, "pdf", "1-2;3", output, "0", "no").Code)
        Next
        For Each f In {"out.pdf:1-2", "out 1.pdf:3-3", "out 2.pdf:1-2", "out 3.pdf:3-3"}
            Dim parts = f.Split(":"c)
            Assert.Equal("deck.pptx: slides " & parts(1) & " as PDF", File.ReadAllText(Path.Combine(h.Dir, parts(0))).Trim())
        Next
    End Sub

    <Fact>
    Public Sub ConvertReachesEachFormatAndOverwrites()
        Dim deck = h.MakeDeck(4)
        For Each fmt In {"xps:XPS", "pdf/a:PDF/A"}
            ' "pdf/a" writes to out.pdf, and the stale "old" text there is replaced because
            ' overwrite is "1".
            Dim parts = fmt.Split(":"c), output = Path.Combine(h.Dir, "out." & parts(0).Replace("/a", ""))
            File.WriteAllText(output, "old")
            Assert.Equal(1, h.Run("PPTHelper", "convert", deck, parts(0), "all", output, "1", "no").Code)
            Assert.Equal("deck.pptx: slides 1-4 as " & parts(1), File.ReadAllText(output).Trim())
        Next
        Dim log = "docx.log"
        ' An unsupported format exits 0, writes no file and logs the failure.
        Assert.Equal(0, h.Run("PPTHelper", "convert", deck, "docx", "all", Path.Combine(h.Dir, "out.docx"), "0", log).Code)
        Assert.False(File.Exists(Path.Combine(h.Dir, "out.docx")))
        Assert.Contains("Document export attempt failed", File.ReadAllText(Path.Combine(h.Dir, log)))
    End Sub

    <Fact>
    Public Sub RangesClampToTheLastSlideAndStopPastIt()
        Dim deck = h.MakeDeck(4)
        ' On four slides, 2-9 is clamped to 2-4, and 5 lies past the last slide, which stops
        ' processing so the trailing 1 is never printed. Collate "0" shows as False.
        Dim r = h.Run("PPTHelper", "print", deck, "Office", "1", "0", "2-9,5,1", "no")
        Assert.Equal(1, r.Code)
        Assert.Equal({"Printer 'Office': deck.pptx, slides 2-4, 1 copies, collate False"}, h.Lines(r.Output))
        ' When the first range is already past the end, nothing prints and the run exits 0.
        Assert.Equal(0, h.Run("PPTHelper", "print", deck, "Office", "1", "0", "5,1", "no").Code)
        ' A log argument of "no" leaves no log file behind.
        Assert.Equal({"deck.pptx"}, Directory.GetFiles(h.Dir).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub PrintFailuresEndWithZero()
        Dim deck = h.MakeDeck(2), notZip = Path.Combine(h.Dir, "text.pptx")
        File.WriteAllText(notZip, "not a zip")
        Dim log = Path.Combine(h.Dir, "fail.log")
        ' Copies of 0, an empty printer refused by ActivePrinter, a missing file and a non-zip
        ' rejected when the stub opens it each fail. The log is deleted first so each check sees
        ' only that run's log.
        For Each args In {({deck, "Office", "0"}), ({deck, "", "1"}), ({Path.Combine(h.Dir, "missing.pptx"), "Office", "1"}), ({notZip, "Office", "1"})}
            File.Delete(log)
            Dim r = h.Run("PPTHelper", "print", args(0), args(1), args(2), "1", "all", "fail.log")
            Assert.Equal((0, ""), r)
            Assert.Contains("ClosePPTHelperApp( 'FAIL!' )", File.ReadAllText(log))
        Next
        ' With only the file given, the helper prints a complaint on standard output and exits 0.
        Dim few = h.Run("PPTHelper", "print", deck)
        Assert.Equal(0, few.Code)
        Assert.Contains("Not enough quantity of arguments", few.Output)
    End Sub
End Class
