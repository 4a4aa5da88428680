' Prints a PDF through Acrobat's COM automation and its JavaScript print parameters, then ends the
' process with a return code. Main reads the command-line arguments, opens the document hidden,
' sets silent shrink-to-fit printing and prints it the requested number of times. uAppRetCode
' starts at 0 and becomes 1 only after the print loop completes, and CloseApp passes it to
' ExitProcess.
Imports System.IO
Module Module1
    ''' <summary>
    ''' ExitProcess ends the process at once, so no code after a CloseApp call runs.
    ''' </summary>
    Private Declare Sub ExitProcess Lib "kernel32" ( _
        ByVal uExitCode As Long)

    Structure PagesRangeType
        Dim bPrintAll As Boolean, nPageFirst As Integer, nPageLast As Integer

        Sub New(ByVal all As Boolean, ByVal first As Integer, ByVal last As Integer)
            bPrintAll = all : nPageFirst = first : nPageLast = last
        End Sub
        ''' <summary>
        ''' The argument is ignored, and every call selects all pages.
        ''' </summary>
        Sub LoadFromString(ByVal str As String)
            bPrintAll = True 'All
        End Sub
    End Structure

    Dim uAppRetCode As Long = 0
    Dim sLogFilePath As String = "no"

    Private Sub _Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub

    Private Sub MsgToLog(ByVal msg As String)
        ' Logging is off until Main reads the log path, because the default value "no" returns
        ' here.
        If sLogFilePath = "no" Or sLogFilePath = "*" Then Exit Sub

        'Open the log file
        Try
            ' The file is reopened in append mode for each message. Errors are swallowed so that a
            ' logging failure never stops printing.
            Using w As StreamWriter = New StreamWriter(sLogFilePath, True, System.Text.Encoding.Unicode)
                _Log("<span>" + msg + "</span>", w)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CloseApp()
        MsgToLog("CloseApp()")

        'Close app
        ExitProcess(uAppRetCode)
    End Sub

    Sub Main()
        'Parsing parameters
        Dim Params() As String = System.Environment.GetCommandLineArgs()
        ' Params(0) is the executable path. Each failed check exits with code 0, so the indexes
        ' read below always exist.
        If Params.Length < 2 Then CloseApp()
        If Params(1).ToLower() <> "print" Then CloseApp()

        If Params.Length < 9 Then CloseApp()

        Dim sPdfFilePath As String = Params(2), _
            sPrinterName As String = Params(3), nRepeatPrintCount As Integer, _
            nPageFirst As Integer, _
            bPrintAsImage As Integer, pagesRange As PagesRangeType

        ' Convert.ToInt32 throws on non-numeric text, and nothing here catches it.
        nRepeatPrintCount = Convert.ToInt32(Params(4))
        nPageFirst = Convert.ToInt32(Params(5))
        bPrintAsImage = Convert.ToInt32(Params(6))
        pagesRange.LoadFromString(Params(7).ToLower())
        sLogFilePath = Params(8).ToLower()

        'Printing via Acrobat+Acrobat JS
        Dim avDoc As Object, AcroApp As Object
        AcroApp = CreateObject("AcroExch.App")
        AcroApp.Hide()

        'Open file
        avDoc = CreateObject("AcroExch.AVDoc")
        ' If Open fails, the document steps are skipped and the process exits with code 0.
        If avDoc.Open(sPdfFilePath, "") = True Then
            'Get pages count
            Dim pdDoc As Object, docPageCount As Object
            Try
                pdDoc = avDoc.GetPDDoc()
                docPageCount = pdDoc.GetNumPages()

                'Get JS object from document
                Dim jsObj As Object = pdDoc.GetJSObject()

                'Set parameters for printing
                Dim printParams As Object = jsObj.getPrintParams()

                'Show no dialog windows during printing
                printParams.interactive = printParams.constants.interactionLevel.silent
                'Resize pages
                printParams.pageHandling = printParams.constants.handling.shrink
                'Use postscript
                printParams.printAsImage = False
                'Rasterize pages
                If bPrintAsImage <> 0 Then
                    ' Pages are rasterized at 600 DPI only when the flag argument is nonzero.
                    printParams.printAsImage = True
                    printParams.bitmapDPI = 600
                End If
                'Pass printer name
                printParams.printerName = sPrinterName

                'Pass page range
                If pagesRange.bPrintAll = True Then
                    ' Page numbers are zero-based, so a 10-page document gives firstPage 0 and
                    ' lastPage 9.
                    printParams.firstPage = 0
                    printParams.lastPage = docPageCount - 1
                End If

                'Print the document 'nRepeatPrintCount' number of times
                Dim z As Integer
                ' A count of 0 or less prints nothing, yet the return code still becomes 1.
                For z = 1 To nRepeatPrintCount
                    jsObj.print(printParams)
                Next z
                uAppRetCode = 1

            Catch ex As Exception
                ' An exception leaves uAppRetCode at 0, so the exit code reports the failure.
                MsgToLog("Exception appears in the print method call: '" _
                                & ex.Message + "'")
            End Try

            ' Passing True closes the document without saving.
            avDoc.Close(True)
            avDoc = Nothing
            pdDoc = Nothing
        End If

        AcroApp.Exit()
        AcroApp = Nothing

        CloseApp()
    End Sub

End Module
