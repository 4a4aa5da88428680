' Stand-in for PowerPoint, which these machines lack: only the members that PPTHelper calls.
' It reads a .pptx as a zip; its printer writes a line to standard output, and its export writes a
' one-line file naming the slides and the format.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

<ProgId("PowerPoint.Application")>
Public Class PowerPointApplication
    Public Property DisplayAlerts As Integer
    Public ReadOnly Property Presentations As New PowerPointPresentations

    ''' <summary>
    ''' Quit does nothing here, while PowerPoint's Quit closes the application.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class PowerPointPresentations
    ''' <summary>Throws when the file is missing or is not a zip.</summary>
    Public Function Open(fileName As String, [readOnly] As Integer, untitled As Integer, withWindow As Integer) As PowerPointPresentation
        ' The readOnly, untitled and withWindow arguments are ignored here, so the file is opened
        ' the same way whatever they hold.
        Return New PowerPointPresentation(fileName)
    End Function
End Class

Public Class PowerPointPresentation
    Private ReadOnly m_sFileName As String

    ''' <summary>The presentation's "Mark as final" flag.</summary>
    Public Property Final As Boolean
    ''' <summary>The names of the slide entries in the package.</summary>
    Public ReadOnly Property Slides As New List(Of String)
    Public ReadOnly Property PrintOptions As New PowerPointPrintOptions

    Public Sub New(fileName As String)
        m_sFileName = fileName
        Using zip As ZipArchive = ZipFile.OpenRead(fileName)
            For Each entry As ZipArchiveEntry In zip.Entries
                If Regex.IsMatch(entry.FullName, "^ppt/slides/slide\d+\.xml$") Then Slides.Add(entry.FullName)
            Next
            Dim custom As ZipArchiveEntry = zip.GetEntry("docProps/custom.xml")
            If custom IsNot Nothing Then
                Using s As Stream = custom.Open()
                    For Each prop As XElement In XDocument.Load(s).Root.Elements()
                        If CStr(prop.Attribute("name")) = "_MarkAsFinal" AndAlso prop.Value.Trim().ToLower() = "true" Then Final = True
                    Next
                End Using
            End If
        End Using
    End Sub

    Public Sub Close()
    End Sub

    Public Sub PrintOut(from As Integer, [to] As Integer, Optional printToFile As String = "", Optional copies As Integer = 1, Optional collate As Boolean = True)
        Console.WriteLine("Printer '{0}': {1}, slides {2}-{3}, {4} copies, collate {5}",
                          PrintOptions.ActivePrinter, Path.GetFileName(m_sFileName), from, [to], copies, collate)
    End Sub

    ''' <summary>Type 2 is PDF (PDF/A with useISO19005_1), 1 is XPS; any other type throws.</summary>
    Public Sub ExportAsFixedFormat(path As String, fixedFormatType As Integer, Optional intent As Integer = 1,
                                   Optional frameSlides As Integer = 0, Optional handoutOrder As Integer = 1,
                                   Optional outputType As Integer = 1, Optional printHiddenSlides As Integer = 0,
                                   Optional printRange As PowerPointPrintRange = Nothing, Optional rangeType As Integer = 1,
                                   Optional slideShowName As String = "", Optional includeDocProperties As Boolean = False,
                                   Optional keepIRMSettings As Boolean = True, Optional docStructureTags As Boolean = True,
                                   Optional bitmapMissingFonts As Boolean = True, Optional useISO19005_1 As Boolean = False,
                                   Optional externalExporter As Object = Nothing)
        Dim format As String
        If fixedFormatType = 2 Then
            format = If(useISO19005_1, "PDF/A", "PDF")
        ElseIf fixedFormatType = 1 Then
            format = "XPS"
        Else
            Throw New ArgumentException("Unknown fixed format type " & fixedFormatType & ".")
        End If
        File.WriteAllText(path, String.Format("{0}: slides {1}-{2} as {3}{4}", IO.Path.GetFileName(m_sFileName),
                                              printRange.Start, printRange.End, format, Environment.NewLine))
    End Sub
End Class

Public Class PowerPointPrintOptions
    Private m_sActivePrinter As String

    Public Property PrintInBackground As Boolean
    Public Property NumberOfCopies As Integer
    Public Property Collate As Boolean
    Public ReadOnly Property Ranges As New PowerPointPrintRanges

    ''' <summary>An empty name is refused: there is no such printer.</summary>
    Public Property ActivePrinter As String
        Get
            Return m_sActivePrinter
        End Get
        Set(value As String)
            ' Only an empty name is refused here, while PowerPoint also refuses a non-empty name
            ' that matches no installed printer.
            If String.IsNullOrEmpty(value) Then Throw New ArgumentException("No such printer: '" & value & "'.")
            m_sActivePrinter = value
        End Set
    End Property
End Class

Public Class PowerPointPrintRanges
    Public Function Add(first As Integer, last As Integer) As PowerPointPrintRange
        ' The new range is returned but not kept in the collection, unlike PowerPoint, whose Add
        ' stores it among the presentation's print ranges.
        Return New PowerPointPrintRange With {.Start = first, .End = last}
    End Function
End Class

Public Class PowerPointPrintRange
    Public Property Start As Integer
    Public Property [End] As Integer
End Class
