' Stand-in for Acrobat, which these machines lack: only the members that AcrobatHelper calls.
' It reads the PDF as text to count its pages; its printer writes a line to standard output.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

<ProgId("AcroExch.App")>
Public Class AcrobatApp
    Public Sub Hide()
    End Sub

    Public Sub [Exit]()
    End Sub
End Class

<ProgId("AcroExch.AVDoc")>
Public Class AcrobatAVDoc
    Private m_Doc As AcrobatPDDoc

    ''' <summary>True when the file exists and begins with "%PDF".</summary>
    Public Function Open(path As String, title As String) As Boolean
        If Not File.Exists(path) Then Return False
        Dim content As String = File.ReadAllText(path, Text.Encoding.GetEncoding("iso-8859-1"))
        If Not content.StartsWith("%PDF") Then Return False
        m_Doc = New AcrobatPDDoc With {.Path = path, .Text = content}
        Return True
    End Function

    Public Function GetPDDoc() As AcrobatPDDoc
        Return m_Doc
    End Function

    Public Sub Close(noSave As Boolean)
        m_Doc = Nothing
    End Sub
End Class

Public Class AcrobatPDDoc
    Public Path As String
    Public Text As String

    ''' <summary>Counts the page objects: "/Type /Page", not "/Type /Pages".</summary>
    Public Function GetNumPages() As Integer
        Return Regex.Matches(Text, "/Type\s*/Page\b").Count
    End Function

    Public Function GetJSObject() As AcrobatJSObject
        Return New AcrobatJSObject With {.Path = Path}
    End Function
End Class

Public Class AcrobatJSObject
    Public Path As String

    Public Function getPrintParams() As AcrobatPrintParams
        Return New AcrobatPrintParams
    End Function

    ''' <summary>An empty printer name throws: there is no such printer.</summary>
    Public Sub print(params As AcrobatPrintParams)
        If String.IsNullOrEmpty(params.printerName) Then Throw New ArgumentException("No such printer: ''.")
        Console.WriteLine("Printer '{0}': {1}, pages {2}-{3}, {4}", params.printerName, IO.Path.GetFileName(Path),
                          params.firstPage, params.lastPage,
                          If(params.printAsImage, "as an image at " & params.bitmapDPI & " dpi", "as PostScript"))
    End Sub
End Class

Public Class AcrobatPrintParams
    Public interactive As Integer
    Public pageHandling As Integer
    Public printAsImage As Boolean
    Public bitmapDPI As Integer
    Public printerName As String = ""
    Public firstPage As Integer
    Public lastPage As Integer
    Public ReadOnly constants As New AcrobatPrintConstants
End Class

Public Class AcrobatPrintConstants
    Public ReadOnly interactionLevel As New AcrobatInteractionLevel
    Public ReadOnly handling As New AcrobatPageHandling
End Class

Public Class AcrobatInteractionLevel
    Public ReadOnly silent As Integer = 2
End Class

Public Class AcrobatPageHandling
    Public ReadOnly shrink As Integer = 2
End Class
