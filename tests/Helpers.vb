Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression

''' <summary>Starts the built programs under mono in a folder of their own, and makes their input.</summary>
Public Class Helpers
    ''' <summary>
    ''' This is a field initializer, so each instance gets its own new temporary folder, and xUnit
    ''' builds a new instance for each test.
    ''' </summary>
    Public ReadOnly Dir As String = Directory.CreateTempSubdirectory("helpers").FullName

    Public Function Run(program As String, ParamArray args As String()) As (Code As Integer, Output As String)
        ' Running in Dir makes relative log names land there, and only standard output is
        ' captured.
        Dim start As New ProcessStartInfo("mono") With {.WorkingDirectory = Dir, .RedirectStandardOutput = True}
        ' The program is looked up in a bin folder four levels above the test output folder.
        start.ArgumentList.Add(Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../bin", program & ".exe")))
        For Each a In args
            start.ArgumentList.Add(a)
        Next
        Using p = Process.Start(start)
            ' Output is read to the end before waiting, so a child that fills the pipe cannot
            ' block the wait.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    Public Function Lines(output As String) As String()
        ' RemoveEmptyEntries drops the empty piece after the final line feed, so "a", LF, "b", LF
        ' gives two lines and empty output gives none.
        Return output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>A .pptx of the given number of slides, marked as final.</summary>
    Public Function MakeDeck(slides As Integer) As String
        Dim file = Path.Combine(Dir, "deck.pptx")
        Using zip = ZipFile.Open(file, ZipArchiveMode.Create)
            For i = 1 To slides
                Write(zip, "ppt/slides/slide" & i & ".xml", "<sld/>")
            Next
            ' The stub reads this property's text, "true", to set Final on the opened
            ' presentation.
            Write(zip, "docProps/custom.xml", "<Properties><property name=""_MarkAsFinal""><bool>true</bool></property></Properties>")
        End Using
        Return file
    End Function

    Private Sub Write(zip As ZipArchive, name As String, text As String)
        Using w As New StreamWriter(zip.CreateEntry(name).Open())
            w.Write(text)
        End Using
    End Sub

    ''' <summary>A PDF of the given number of page objects under one /Pages node.</summary>
    Public Function MakePdf(pages As Integer) As String
        Dim file = Path.Combine(Dir, "doc.pdf")
        ' Object 1 is the /Pages node and pages start at object 2. The stub's count skips "/Type
        ' /Pages" because \b fails before the s, so it finds exactly the number of pages asked
        ' for.
        Dim text = "%PDF-1.4" & vbLf & "1 0 obj << /Type /Pages /Count " & pages & " >> endobj" & vbLf
        For i = 1 To pages
            text &= (i + 1) & " 0 obj << /Type /Page /Parent 1 0 R >> endobj" & vbLf
        Next
        IO.File.WriteAllText(file, text & "%%EOF" & vbLf)
        Return file
    End Function
End Class
