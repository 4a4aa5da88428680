' Runs PowerPoint from the command line to print a presentation or export it to PDF, PDF/A or XPS,
' and then ends the process with an exit code. Main calls PPTHelperLoadCMD, which reads the
' arguments into module fields and parses the slide ranges into m_PagesRange. ProcessPPTFile then
' opens the file through late-bound COM automation and dispatches to PrintPPTFile or
' ConvertPPTFile. Both walk the same ranges, clamping each range to the slide count. Every step
' reports through MsgToLog, which writes nothing until the log path argument has been read.
Option Explicit On
Imports System

Module Module1
    Private Const sCOMServerName = "PowerPoint.Application"

    Private Const m_sPRINT As String = "print"
    Private Const m_sCONVERT As String = "convert"

    ''' <summary>
    ''' Lowercased first argument; ProcessPPTFile compares it with m_sPRINT or m_sCONVERT to choose
    ''' what to do.
    ''' </summary>
    Private m_sHelperAction As String
    Private m_sPrinterName As String
    Private m_bCollatePrintedCopies As Boolean
    Private m_sOutputFMT As String
    Private m_sOutputFilePath As String

    Private m_sPPTFile As String

    Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)

    Public Class CPagesRangeItem
        Public nPageFirst As Integer
        Public nPageLast As Integer
    End Class
    Public Class CPagesRange
        ''' <summary>
        ''' Items keep the order of the range string; both PrintPPTFile and ConvertPPTFile walk them
        ''' in this order.
        ''' </summary>
        Protected m_Items As New List(Of CPagesRangeItem)

        Public Function GetItemsQuantity() As Integer
            Return m_Items.Count
        End Function
        Public Function GetItem(i As Integer) As CPagesRangeItem
            If (i < 0) Or (i > GetItemsQuantity()) Then
                Throw New ApplicationException
            End If
            Return m_Items(i)
        End Function

        Public Sub Clear()
            m_Items.Clear()
        End Sub
        Public Sub Add(nFirst As Integer, nLast As Integer)
            Dim itm As New CPagesRangeItem
            itm.nPageFirst = nFirst
            itm.nPageLast = nLast
            m_Items.Add(itm)
        End Sub
        ''' <summary>
        ''' Returns 0 both when ch is absent and when ch is the first character; Add(String) treats
        ''' 0 as "take the rest of the string".
        ''' </summary>
        Public Function GetSeparatorPosition(ByRef s As String, ch As Char) As Integer
            Dim i As Integer = s.IndexOf(ch)
            If (i < 0) Then
                i = 0
            End If
            Return i
        End Function
        ''' <summary>
        ''' Parses a list such as "1-3;5,all", with ';' accepted as ',', into items. Traced: "1-3"
        ''' adds (1,3), "5" adds (5,5), and "all" adds (0,-1). Non-numeric parts make
        ''' Convert.ToInt32 throw.
        ''' </summary>
        Public Sub Add(sRange As String)
            Dim i As Integer = 0
            sRange = sRange.Replace(";", ",")

            While i < sRange.Length
                ' Each pass takes the text from i up to the next comma.
                Dim s As String = sRange.Substring(i)
                Dim len = GetSeparatorPosition(s, ","c)
                If (len = 0) Then
                    len = s.Length
                End If
                s = s.Substring(0, len).ToLower
                If s = "all" Then
                    ' (0,-1) stands for the whole deck: callers raise the first slide to 1 and
                    ' replace a negative last slide with the slide count.
                    Add(0, -1)
                Else
                    Dim k As Integer = s.IndexOf("-")
                    If k < 0 Then
                        Add(Convert.ToInt32(s), Convert.ToInt32(s))
                    Else
                        Dim s1 As String = s.Substring(0, k)
                        Dim s2 As String = s.Substring(k + 1, s.Length - k - 1)
                        Add(Convert.ToInt32(s1), Convert.ToInt32(s2))
                    End If
                End If

                ' The +1 steps over the comma. After the final part, this pushes i past the end
                ' and ends the loop.
                i += (len + 1)
            End While

        End Sub

    End Class

    Private m_nCopiesToPrint As Integer = 0
    Private m_bOverwriteExistingFile As Boolean = False

    Private m_PagesRange As New CPagesRange
    ''' <summary>
    ''' "no" (and "*") turn logging off, so MsgToLog writes nothing until PPTHelperLoadCMD stores
    ''' the seventh argument here.
    ''' </summary>
    Private m_sLogFilePath As String = "no"

    Public Function Minimum(ByVal n1 As Integer, ByVal n2 As Integer)
        If n1 > n2 Then
            Return n2
        End If
        Return n1
    End Function
    Public Function Maximum(ByVal n1 As Integer, ByVal n2 As Integer)
        If n1 > n2 Then
            Return n1
        End If
        Return n2
    End Function

    Private Sub _Log(ByVal logMessage As String, ByVal w As System.IO.TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub

    Private Sub MsgToConsole(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub
    Private Sub MsgToLog(ByVal msg As String)
        ' The path is lowercased when read, so these checks match "No" as well as "no".
        If (m_sLogFilePath = "no") Or (m_sLogFilePath = "*") Then
            Return
        End If
        Try
            ' Opens the file in append mode for every message, so the log grows across runs. Any
            ' I/O error is swallowed so logging can never stop the job.
            Using w As System.IO.StreamWriter = New System.IO.StreamWriter(m_sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log("<span>" & msg & "</span>", w)
            End Using
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' ExitProcess ends the process at once. Callers never return from here, and the exit code is 1
    ''' when rc is True and 0 otherwise.
    ''' </summary>
    Private Sub ClosePPTHelperApp(Optional ByVal rc As Boolean = False)
        If rc Then
            MsgToLog("ClosePPTHelperApp( 'success' )")
            MsgToLog("------------------------------")
            ExitProcess(1)
        Else
            MsgToLog("ClosePPTHelperApp( 'FAIL!' )")
            MsgToLog("------------------------------")
            ExitProcess(0)
        End If
    End Sub

    ''' <summary>
    ''' Argument errors go to the console because the log path is not known yet. Args(0) is the
    ''' program path, so both actions need at least 8 elements. Print expects file, printer, copies,
    ''' collate flag, ranges and log path. Convert expects file, format, ranges, output path,
    ''' overwrite flag and log path. Any other action returns False.
    ''' </summary>
    Private Function PPTHelperLoadCMD() As Boolean
        Dim _rc As Boolean = False
        Dim Args As String()

        Args = Environment.GetCommandLineArgs()

        If Args.Length < 2 Then
            MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        m_sHelperAction = Args(1).ToLower

        If m_sHelperAction = m_sPRINT Then

            Dim n As Integer = 8
            If Args.Length < n Then
                MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & Args.Length & " of " & n & ".")
                Return False
            End If

            m_sPPTFile = Args(2)
            m_sPrinterName = Args(3)
            m_nCopiesToPrint = Convert.ToInt32(Args(4))
            ' Flags arrive as integers: "0" gives False and any other number gives True. Text that
            ' is not a number throws here.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(Args(5)))
            m_PagesRange.Add(Args(6))
            m_sLogFilePath = Args(7).ToLower

            _rc = True
        ElseIf m_sHelperAction = m_sCONVERT Then
            Dim n As Integer = 8
            If Args.Length < n Then
                MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & Args.Length & " of " & n & ".")
                Return False
            End If

            m_sPPTFile = Args(2)
            m_sOutputFMT = Args(3).ToLower
            m_PagesRange.Add(Args(4))
            m_sOutputFilePath = Args(5)
            m_bOverwriteExistingFile = Convert.ToBoolean(Convert.ToInt32(Args(6)))
            m_sLogFilePath = Args(7).ToLower

            _rc = True

        End If

        MsgToLog("PPTHelperLoadCMD() succeed.")
        Return _rc
    End Function

    ''' <summary>
    ''' Returns False without calling an action when the application cannot be created or the file
    ''' cannot be opened. In the open failure case, it first quits the application.
    ''' </summary>
    Private Function ProcessPPTFile() As Boolean
        Dim _rc As Boolean = False
        Dim itfDocument As Object
        Dim itfApplication As Object
        Try
            itfApplication = CreateObject(sCOMServerName)
            MsgToLog("ProcessPPTFile(): Instance is created: 'PowerPoint.Application'.")
        Catch ex As Exception
            MsgToLog("ProcessPPTFile(): 'PowerPoint.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Try
            itfApplication.DisplayAlerts = 1
            itfDocument = itfApplication.Presentations.Open(m_sPPTFile, 1, 0, 0)
            MsgToLog("ProcessPPTFile(): Document is loaded: '" & m_sPPTFile & "'.")
        Catch ex As Exception
            MsgToLog("ProcessPPTFile(): '" & m_sPPTFile & "' file loading failed! Exception message: '" & ex.Message & "'.")
            itfApplication.Quit()
            Return False
        End Try

        ' A failure to clear the final mark is only logged, and processing goes on.
        Try
            If itfDocument.Final Then
                itfDocument.Final = False
                MsgToLog(" ProcessPPTFile(): 'Mark as final' feature is unchecked.")
            End If
        Catch ex As Exception
            MsgToLog(" ProcessPPTFile(): Failed in unchecking 'Mark as final' feature! Exception message = '" & ex.Message & "'.")
        End Try

        If (m_sHelperAction = m_sPRINT) Then
            _rc = PrintPPTFile(itfDocument)
        ElseIf (m_sHelperAction = m_sCONVERT) Then
            _rc = ConvertPPTFile(itfDocument)
        Else
            MsgToLog("ProcessPPTFile() error: Invalid action name: '" & m_sHelperAction & "'!")
        End If

        ' Close and Quit run after either action. Both actions catch their own exceptions, so
        ' these lines are reached after an action fails too.
        itfDocument.Close()
        itfApplication.Quit()

        Return _rc
    End Function

    ''' <summary>
    ''' Returns False when copies is below 1 or when setting print options or the printer throws.
    ''' Otherwise it returns True only if a PrintOut call ran and nothing threw afterwards.
    ''' </summary>
    Private Function PrintPPTFile(ByRef itfPresentation As Object) As Boolean
        Dim _rc As Boolean = False

        If (m_nCopiesToPrint < 1) Then
            MsgToLog(" PrintPPTFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        Try

            With itfPresentation.PrintOptions
                .PrintInBackground = False
                .NumberOfCopies = m_nCopiesToPrint
                .Collate = m_bCollatePrintedCopies
            End With
            MsgToLog(" PrintPPTFile(): Document settings are changed.")

        Catch ex As Exception
            MsgToLog(" PrintPPTFile(): Document settings changing failed! Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        Try

            itfPresentation.PrintOptions.ActivePrinter = m_sPrinterName
            MsgToLog(" PrintPPTFile(): ActivePrinter value is changed to '" & m_sPrinterName & "'.")

        Catch ex As Exception
            MsgToLog(" PrintPPTFile(): ActivePrinter value changing failed! Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        Try
            Dim nItemsQuantity As Integer = m_PagesRange.GetItemsQuantity()
            If (nItemsQuantity > 0) Then

                Dim nSlidesCount As Integer = itfPresentation.Slides.Count
                Dim nSlideFirst As Integer
                Dim nSlideLast As Integer

                ' With 10 slides: "3-20" prints 3..10, "all" prints 1..10, and "12" logs and stops
                ' the loop, skipping any later ranges.
                For i As Integer = 0 To (nItemsQuantity - 1)
                    nSlideFirst = Maximum(1, m_PagesRange.GetItem(i).nPageFirst)
                    nSlideLast = m_PagesRange.GetItem(i).nPageLast
                    If (nSlideFirst > nSlidesCount) Then
                        MsgToLog(" PrintPPTFile(): Slides range '" & nSlideFirst & "-" & nSlideLast & "' is out of the document!")
                        Exit For
                    ElseIf ((nSlideLast < 0) Or (nSlideLast > nSlidesCount)) Then
                        nSlideLast = nSlidesCount
                    End If
                    MsgToLog(" PrintPPTFile(): try call PrintOut( " & nSlideFirst & ", " & nSlideLast & ", , " & m_nCopiesToPrint & ", " & m_bCollatePrintedCopies & " )")
                    ' Each range is a separate PrintOut call with the full copy count, so two
                    ' ranges and 2 copies print every range twice.
                    itfPresentation.PrintOut(nSlideFirst, nSlideLast, , m_nCopiesToPrint, m_bCollatePrintedCopies)
                    _rc = True

                    MsgToLog(" PrintPPTFile(): PrintOut succeed")
                Next i
            Else
                MsgToLog(" PrintPPTFile(): Document printing failed! No page ranges to print!")
            End If
        Catch ex As Exception
            _rc = False
            MsgToLog(" PrintPPTFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return _rc
    End Function

    ''' <summary>
    ''' Appends " N" before the last extension until no file has that name. For example, if
    ''' "out.pdf" and "out 1.pdf" exist, it returns "out 2.pdf". The path needs a dot, because the
    ''' suffix starts at the last one.
    ''' </summary>
    Private Function CreateUniqueFileName(ByRef sSrcPath As String) As String
        Dim sSuffix As String = sSrcPath.Substring(sSrcPath.LastIndexOf("."))

        Dim sName As String = sSrcPath.Substring(0, sSrcPath.Length - sSuffix.Length)
        Dim sRes As String = sSrcPath
        Dim Index As Integer = 1
        While System.IO.File.Exists(sRes)
            sRes = sName & " " & Index & sSuffix
            Index += 1
        End While
        Return sRes
    End Function
    Private Function ExportPPTFile(ByRef itfPresentation As Object, ByRef slRange As Object) As Boolean
        Dim _rc As Boolean = False
        Dim _is_pdf_a As Boolean = False

        ' Every range exports to this same path. With overwrite off, each later range gets a
        ' numbered name from CreateUniqueFileName; with overwrite on, each later range replaces
        ' the file.
        Dim _file_to_save As String = m_sOutputFilePath
        Dim _file_format As Integer
        ' "pdf" and "pdf/a" both use format value 2, with PDF/A adding the _is_pdf_a flag, and
        ' "xps" uses 1. Any other format leaves the value at 0.
        If (m_sOutputFMT = "pdf") Then
            _file_format = 2
        ElseIf (m_sOutputFMT = "pdf/a") Then
            _file_format = 2
            _is_pdf_a = True
        ElseIf (m_sOutputFMT = "xps") Then
            _file_format = 1
        End If

        If (m_bOverwriteExistingFile = False) Then
            _file_to_save = CreateUniqueFileName(_file_to_save)
        End If

        Try
            itfPresentation.ExportAsFixedFormat(_file_to_save, _file_format, 2, 0, , , -1, slRange, 4, , , , , , _is_pdf_a, )

            _rc = True
        Catch ex As Exception
            MsgToLog("  ExportPPTFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        If _rc Then
            MsgToLog("  ExportPPTFile(): Document is exported to '" & _file_to_save & "'.")
        Else
            MsgToLog("  ExportPPTFile(): Document export attempt failed!'")
        End If
        Return _rc
    End Function
    ''' <summary>
    ''' Uses the same range clamping as PrintPPTFile. For each range it adds a range to the
    ''' presentation's PrintOptions and passes that object to ExportPPTFile. It stops at the first
    ''' export that fails, and its result reflects the last export attempted.
    ''' </summary>
    Private Function ConvertPPTFile(ByRef itfPresentation As Object) As Boolean
        Dim _rc As Boolean = False

        Try
            Dim nItemsQuantity As Integer = m_PagesRange.GetItemsQuantity()
            If (nItemsQuantity > 0) Then

                Dim nSlidesCount As Integer = itfPresentation.Slides.Count
                Dim nSlideFirst As Integer
                Dim nSlideLast As Integer

                For i As Integer = 0 To (nItemsQuantity - 1)
                    nSlideFirst = Maximum(1, m_PagesRange.GetItem(i).nPageFirst)
                    nSlideLast = m_PagesRange.GetItem(i).nPageLast
                    If (nSlideFirst > nSlidesCount) Then
                        MsgToLog(" ConvertPPTFile(): Slides range '" & nSlideFirst & "-" & nSlideLast & "' is out of the document!")
                        Exit For
                    ElseIf ((nSlideLast < 0) Or (nSlideLast > nSlidesCount)) Then
                        nSlideLast = nSlidesCount
                    End If
                    MsgToLog(" ConvertPPTFile(): try call ExportPPTFile() for slides range: '" & nSlideFirst & "-" & nSlideLast & "' )")

                    Dim slRange = itfPresentation.PrintOptions.Ranges.Add(nSlideFirst, nSlideLast)

                    _rc = ExportPPTFile(itfPresentation, slRange)
                    If Not _rc Then Exit For

                    MsgToLog(" ConvertPPTFile(): PrintOut succeed")
                Next i
            Else
                MsgToLog(" ConvertPPTFile(): Document converting failed! No page ranges to print!")
            End If
        Catch ex As Exception
            _rc = False
            MsgToLog(" ConvertPPTFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return _rc
    End Function

    Sub Main()
        ' When parsing succeeds, ClosePPTHelperApp exits the process, so the call after End If
        ' runs only when PPTHelperLoadCMD returns False.
        If PPTHelperLoadCMD() Then
            ClosePPTHelperApp(ProcessPPTFile())
        End If
        ClosePPTHelperApp()
    End Sub

End Module
