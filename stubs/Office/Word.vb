' Stand-in for Word's object model (Microsoft.Office.Interop.Word). There is no Word here: a
' document is the text of its file (HTML and MHTML reduced to text, .docx to its text runs, RTF
' stripped of control words), kept in memory with paragraph marks as vbCr and page breaks as
' Chr(12). PrintOut appends one line to the print spool log (a background print half a second
' later, unless the document is closed first); SaveAs wdFormatPDF writes a small PDF of the text.
' The options of the spool line: copies, range, pages, collate (as given), orientation, margins
' (points: top,left,right,bottom), pagenumbers (when added) and firstline.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word
    Public Enum WdAlertLevel
        wdAlertsAll = -1
        wdAlertsNone = 0
    End Enum

    Public Enum WdPrintOutRange
        wdPrintAllDocument = 0
        wdPrintSelection = 1
        wdPrintCurrentPage = 2
        wdPrintRangeOfPages = 4
    End Enum

    Public Enum WdUnits
        wdStory = 6
    End Enum

    Public Enum WdMovementType
        wdMove = 0
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
        wdOrientLandscape = 1
    End Enum

    Public Enum WdRelativeVerticalPosition
        wdRelativeVerticalPositionParagraph = 2
    End Enum

    Public Enum WdRelativeHorizontalSize
        wdRelativeHorizontalSizeMargin = 0
    End Enum

    Public Enum WdRelativeHorizontalPosition
        wdRelativeHorizontalPositionCharacter = 3
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum

    Public Enum WdPageNumberAlignment
        wdAlignPageNumberLeft = 0
        wdAlignPageNumberCenter = 1
        wdAlignPageNumberRight = 2
    End Enum

    Public Enum WdPreferredWidthType
        wdPreferredWidthPercent = 2
    End Enum

    Public Enum WdAutoFitBehavior
        wdAutoFitWindow = 2
    End Enum

    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum

    Public Class Application
        ' Word programs started and not yet quit, as a task list would show them.
        Private Shared s_running As Integer
        Private m_quit As Boolean
        Friend Printer As String = ""

        Public Property AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityLow
        Public Property DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll
        ''' <summary>
        ''' A fixed value; Word reports the version actually running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Options As New Options()
        Public ReadOnly Property Documents As New Documents(Me)
        ' Late-bound in the module: FilePrintSetup(Printer:=, DoNotSetAsSysDefault:=).
        Public ReadOnly Property WordBasic As Object = New WordBasicCommands(Me)

        Public Sub New()
            Threading.Interlocked.Increment(s_running)
        End Sub

        Public Shared ReadOnly Property Running As Integer
            Get
                Return s_running
            End Get
        End Property

        Public Function InchesToPoints(ByVal Inches As Single) As Single
            Return Inches * 72
        End Function

        ' Closes every document, which cancels their background print jobs, and ends the program.
        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            For Each doc As Document In Documents.Opened.ToList()
                doc.Close(SaveChanges)
            Next
            If Not m_quit Then Threading.Interlocked.Decrement(s_running)
            m_quit = True
        End Sub
    End Class

    ' What Application.WordBasic returns.
    Public Class WordBasicCommands
        Private ReadOnly m_app As Application

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        ' Word's printer for this instance; the system default printer is left alone.
        Public Sub FilePrintSetup(Optional ByVal Printer As Object = Nothing, Optional ByVal DoNotSetAsSysDefault As Object = Nothing)
            If Printer IsNot Nothing Then m_app.Printer = CStr(Printer)
        End Sub
    End Class

    ' The user's Word options: one set per user, so shared by every Application in the process.
    Public Class Options
        Private Shared s_spelling As Boolean = True
        Private Shared s_grammar As Boolean = True
        Private Shared s_grammarWithSpelling As Boolean = True

        Public Property CheckSpellingAsYouType As Boolean
            Get
                Return s_spelling
            End Get
            Set(ByVal value As Boolean)
                s_spelling = value
            End Set
        End Property

        Public Property CheckGrammarAsYouType As Boolean
            Get
                Return s_grammar
            End Get
            Set(ByVal value As Boolean)
                s_grammar = value
            End Set
        End Property

        Public Property CheckGrammarWithSpelling As Boolean
            Get
                Return s_grammarWithSpelling
            End Get
            Set(ByVal value As Boolean)
                s_grammarWithSpelling = value
            End Set
        End Property
    End Class

    Public Class Documents
        Friend ReadOnly App As Application
        Friend ReadOnly Opened As New List(Of Document)

        Friend Sub New(ByVal app As Application)
            Me.App = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Opened.Count
            End Get
        End Property

        Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            ' ConfirmConversions, ReadOnly, AddToRecentFiles and Visible are ignored; the file is
            ' read once into memory and is not kept open.
            Dim doc As New Document(Me, OfficeFiles.CheckFile("Word", CStr(FileName)))
            Opened.Add(doc)
            Return doc
        End Function

        Public Function OpenNoRepairDialog(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            ' Same as Open here: there is no repair dialog to suppress.
            Return Open(FileName, ConfirmConversions, [ReadOnly], AddToRecentFiles, Visible)
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_docs As Documents
        Private ReadOnly m_path As String
        Friend Body As String
        Friend SelStart, SelEnd As Integer
        Friend ReadOnly PageNumberPlaces As New List(Of String)
        Private m_background As Action

        Public ReadOnly Property ActiveWindow As Window
        Public ReadOnly Property PageSetup As New PageSetup()
        Public ReadOnly Property Sections As New Sections()
        Public ReadOnly Property Shapes As New Shapes()
        Public ReadOnly Property InlineShapes As New InlineShapes()
        Public ReadOnly Property Tables As New Tables()
        Public ReadOnly Property Sentences As Sentences
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal docs As Documents, ByVal file As String)
            m_docs = docs
            m_path = file
            ActiveWindow = New Window(Me)
            Sentences = New Sentences(Me)
            ' Always exactly one section, whatever the file holds; Word makes one for each section
            ' break.
            Sections.List.Add(New Section(Me))
            Dim html As String = Nothing
            Body = WordText.FromFile(file, html).Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            If Not Body.EndsWith(vbCr) Then Body &= vbCr
            If html IsNot Nothing Then ReadLayout(html)
        End Sub

        ' Images (width attribute, pixels) and tables (first row's cells) of an HTML document.
        Private Sub ReadLayout(ByVal html As String)
            Const opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            For Each img As Match In Regex.Matches(html, "<img\b[^>]*>", opts)
                ' Only width attributes in pixels are read (times 0.75 for points, so 200 becomes
                ' 150); percent widths, CSS and rows after the first are ignored, unlike Word's
                ' own HTML import.
                Dim w As Match = Regex.Match(img.Value, "\swidth\s*=\s*[""']?(\d+)(?![\d%])", opts)
                InlineShapes.List.Add(New InlineShape With {.Width = If(w.Success, CSng(w.Groups(1).Value) * 0.75F, 0)})
            Next
            For Each row As Match In Regex.Matches(html, "<table\b.*?<tr\b[^>]*>(.*?)</tr>", opts)
                Dim table As New Table(Me)
                For Each cell As Match In Regex.Matches(row.Groups(1).Value, "<t[dh]\b[^>]*>", opts)
                    Dim w As Match = Regex.Match(cell.Value, "\swidth\s*=\s*[""']?(\d+)(?![\d%])", opts)
                    table.Columns.List.Add(New Column With {.Width = If(w.Success, CSng(w.Groups(1).Value) * 0.75F, -1)})
                Next
                ' Columns without a width share what the page leaves them.
                Dim unknown = table.Columns.List.Where(Function(c) c.Width < 0).ToList()
                Dim known As Single = table.Columns.List.Where(Function(c) c.Width >= 0).Sum(Function(c) c.Width)
                For Each c As Column In unknown
                    c.Width = Math.Max(0, PageSetup.TextWidth - known) / unknown.Count
                Next
                Tables.List.Add(table)
            Next
        End Sub

        ' Replaces the characters start..end with value; returns the length inserted.
        Friend Function Replace(ByVal start As Integer, ByVal [end] As Integer, ByVal value As String) As Integer
            value = If(value, "").Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            start = Math.Max(0, Math.Min(start, Body.Length))
            [end] = Math.Max(start, Math.Min([end], Body.Length))
            Body = Body.Substring(0, start) & value & Body.Substring([end])
            Saved = False
            Return value.Length
        End Function

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Return New Range(Me, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, Body.Length, CInt([End])))
        End Function

        Public Sub SelectAllEditableRanges(Optional ByVal EditorID As Object = Nothing)
            ' Selects the whole text whatever the protection or EditorID, where Word selects only
            ' the ranges the user may edit.
            SelStart = 0
            SelEnd = Body.Length
        End Sub

        Public Sub PrintOut(Optional ByVal Background As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Pages As Object = Nothing, Optional ByVal Collate As Object = Nothing, Optional ByVal ActivePrinterMacGX As Object = Nothing)
            Dim p As PageSetup = PageSetup
            Dim margins As String = String.Join(",", New Single() {p.TopMargin, p.LeftMargin, p.RightMargin, p.BottomMargin}.Select(Function(m) m.ToString(Globalization.CultureInfo.InvariantCulture)))
            Dim firstLine As String = Body.Split(New Char() {ChrW(13), ChrW(11), ChrW(12)}).Select(Function(l) l.Trim()).FirstOrDefault(Function(l) l <> "")
            Dim printer As String = m_docs.App.Printer, options As String = OfficeFiles.Opts(
                "copies", Copies, "range", Range, "pages", Pages, "collate", Collate,
                "orientation", If(p.Orientation = WdOrientation.wdOrientLandscape, "landscape", "portrait"), "margins", margins,
                "pagenumbers", If(PageNumberPlaces.Count = 0, Nothing, String.Join(",", PageNumberPlaces)), "firstline", If(firstLine, ""))
            ' Nothing is printed: the job is only this spool line, and Range, Pages and Copies are
            ' recorded as given, not checked.
            Dim job As Action = Sub() PrintSpool.SpoolLog.Write("Word", printer, m_path, options)
            If Background Is Nothing OrElse Not CBool(Background) Then
                job()
            Else
                ' A background job reaches the spooler a moment later; closing the document first cancels it.
                m_background = job
                Threading.Tasks.Task.Delay(500).ContinueWith(Sub(t)
                                                                 If Threading.Interlocked.CompareExchange(m_background, Nothing, job) Is job Then job()
                                                             End Sub)
            End If
        End Sub

        Public Sub SaveAs(ByVal FileName As Object, Optional ByVal FileFormat As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing)
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = WdSaveFormat.wdFormatPDF Then
                OfficeFiles.WritePdf(CStr(FileName), Body.Split(ChrW(12)), PageSetup.PageWidth, PageSetup.PageHeight)
            Else
                ' Any format other than PDF writes the plain text with CRLF line ends, where Word
                ' writes the file in the format asked for; Saved is also left as it was, though
                ' Word sets it after saving.
                File.WriteAllText(CStr(FileName), Body.Replace(vbCr, vbCrLf))
            End If
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and changes are never written, whereas Word saves, prompts or
        ''' discards as told.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_background = Nothing
            m_docs.Opened.Remove(Me)
        End Sub
    End Class

    ' Reads a file as Word shows its text.
    Friend Module WordText
        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Friend Function FromFile(ByVal file As String, ByRef html As String) As String
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".htm", ".html"
                    html = IO.File.ReadAllText(file)
                Case ".mht", ".mhtml"
                    html = FromMime(IO.File.ReadAllText(file, OfficeFiles.Latin1))
                Case ".docx", ".docm", ".dotx", ".dotm"
                    Return String.Join(vbCr, OfficeFiles.ZipText(file, "^word/document\.xml$", "w"))
                Case ".rtf"
                    Dim rtf As String = Regex.Replace(IO.File.ReadAllText(file, OfficeFiles.Latin1), "\{\\(\*|fonttbl|colortbl|stylesheet|info)([^{}]|\{[^{}]*\})*\}|\r|\n", "")
                    rtf = Regex.Replace(rtf, "\\'([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
                    Return Regex.Replace(Regex.Replace(rtf, "\\par\b ?", vbCr), "\\[a-zA-Z]+-?\d* ?|[{}]", "")
                Case Else
                    ' Other files, .doc included, are read as plain text with control characters
                    ' removed; Word would parse the binary format instead.
                    Return Regex.Replace(IO.File.ReadAllText(file), "[\x00-\x08\x0E-\x1F]", "")
            End Select
            Dim text As String = Regex.Replace(html, "<(head|script|style)\b.*?</\1\s*>|<!--.*?-->", "", Opts)
            text = Regex.Replace(text, "\s+", " ")
            text = Regex.Replace(text, "<br\b[^>]*>|</(p|div|tr|li|h[1-6]|table)\s*>", vbCr, Opts)
            text = Regex.Replace(text, "</t[dh]\s*>", vbTab, Opts)
            text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))
            text = Regex.Replace(Regex.Replace(text, "[ \t]*\r[ \t]*", vbCr), "\r{3,}", vbCr & vbCr)
            Return text.Trim()
        End Function

        ' The HTML part of a MIME (MHTML) file read as Latin-1, decoded; a text part is made HTML.
        Private Function FromMime(ByVal raw As String) As String
            raw = raw.Replace(vbCrLf, vbLf)
            Dim boundary As Match = Regex.Match(raw, "boundary=""?([^"";\n]+)", Opts)
            Dim parts() As String = If(boundary.Success, raw.Split(New String() {"--" & boundary.Groups(1).Value}, StringSplitOptions.None), New String() {raw})
            Dim plain As String = Nothing
            For Each part As String In parts
                part = part.TrimStart(ChrW(10))
                Dim cut As Integer = part.IndexOf(vbLf & vbLf)
                If cut < 0 Then Continue For
                Dim head As String = part.Substring(0, cut), body As String = part.Substring(cut + 2)
                Dim type As Match = Regex.Match(head, "content-type:\s*text/(html|plain)", Opts)
                If Not type.Success Then Continue For
                Dim bytes As Byte()
                If Regex.IsMatch(head, "transfer-encoding:\s*base64", Opts) Then
                    bytes = Convert.FromBase64String(Regex.Replace(body, "\s", ""))
                ElseIf Regex.IsMatch(head, "transfer-encoding:\s*quoted-printable", Opts) Then
                    bytes = OfficeFiles.Latin1.GetBytes(Regex.Replace(body.Replace("=" & vbLf, ""), "=([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16))))
                Else
                    bytes = OfficeFiles.Latin1.GetBytes(body)
                End If
                Dim charset As Match = Regex.Match(head, "charset=""?([\w-]+)", Opts)
                Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
                Try
                    If charset.Success Then encoding = System.Text.Encoding.GetEncoding(charset.Groups(1).Value)
                Catch ex As ArgumentException
                End Try
                Dim text As String = encoding.GetString(bytes)
                If type.Groups(1).Value.ToLowerInvariant() = "html" Then Return text
                If plain Is Nothing Then plain = WebUtility.HtmlEncode(text).Replace(vbLf, "<br>")
            Next
            Return If(plain, System.Text.Encoding.UTF8.GetString(OfficeFiles.Latin1.GetBytes(raw)))
        End Function
    End Module

    Public Class Range
        Private ReadOnly m_doc As Document
        Private m_start, m_end As Integer

        Friend Sub New(ByVal doc As Document, ByVal start As Integer, ByVal [end] As Integer)
            m_doc = doc
            m_start = start
            m_end = [end]
            Fit()
        End Sub

        Private Sub Fit()
            m_start = Math.Max(0, Math.Min(m_start, m_doc.Body.Length))
            m_end = Math.Max(m_start, Math.Min(m_end, m_doc.Body.Length))
        End Sub

        ''' <summary>
        ''' A new Font for each Range that is not tied to the text: setting Bold, Name or Size
        ''' changes nothing in Body, unlike Word.
        ''' </summary>
        Public Property Font As New Font()

        Public Property Text As String
            Get
                Fit()
                Return m_doc.Body.Substring(m_start, m_end - m_start)
            End Get
            Set(ByVal value As String)
                Fit()
                m_end = m_start + m_doc.Replace(m_start, m_end, value)
            End Set
        End Property

        Public Sub [Select]()
            Fit()
            m_doc.SelStart = m_start
            m_doc.SelEnd = m_end
        End Sub

        Public Sub InsertAfter(ByVal Text As String)
            Fit()
            m_end += m_doc.Replace(m_end, m_end, Text)
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub

        Public Function Delete() As Integer
            Fit()
            Dim count As Integer = m_end - m_start
            m_doc.Replace(m_start, m_end, "")
            m_end = m_start
            Return count
        End Function
    End Class

    Public Class Font
        Public Property Name As String = "Calibri"
        Public Property Bold As Boolean
        Public Property Size As Single = 11
    End Class

    ' The sentences of the document as it is now: each ends after a paragraph mark, line or page
    ' break, or after ". ", "! ", "? " and the spaces that follow.
    Public Class Sentences
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Private Function Ends() As List(Of Integer)
            Dim result As New List(Of Integer)
            Dim t As String = m_doc.Body
            Dim i As Integer = 0
            Do While i < t.Length
                Dim c As Char = t(i)
                i += 1
                If c = vbCr OrElse c = vbLf OrElse c = ChrW(11) OrElse c = ChrW(12) Then
                    result.Add(i)
                ElseIf ".!?".IndexOf(c) >= 0 AndAlso i < t.Length AndAlso t(i) = " "c Then
                    Do While i < t.Length AndAlso t(i) = " "c
                        i += 1
                    Loop
                    result.Add(i)
                End If
            Loop
            If result.Count = 0 OrElse result(result.Count - 1) < t.Length Then result.Add(t.Length)
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Ends().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Dim e As List(Of Integer) = Ends()
                If Index < 1 OrElse Index > e.Count Then Throw New COMException("The requested member of the collection does not exist.")
                Return New Range(m_doc, If(Index = 1, 0, e(Index - 2)), e(Index - 1))
            End Get
        End Property
    End Class

    ' Word's collections, numbered from 1.
    Public Class WordItems(Of T)
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                If Index < 1 OrElse Index > List.Count Then Throw New COMException("The requested member of the collection does not exist.")
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class Window
        Public ReadOnly Property Selection As Selection
        Public ReadOnly Property View As New View()

        Friend Sub New(ByVal doc As Document)
            Selection = New Selection(doc)
        End Sub
    End Class

    Public Class View
        Public Property ReadingLayout As Boolean
    End Class

    Public Class Selection
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        ' Moves to the start of the story (wdMove collapses the selection there).
        Public Function HomeKey(Optional ByVal Unit As Object = Nothing, Optional ByVal Extend As Object = Nothing) As Integer
            Dim moved As Integer = m_doc.SelStart
            m_doc.SelStart = 0
            If Extend Is Nothing OrElse CInt(Extend) = WdMovementType.wdMove Then m_doc.SelEnd = 0
            Return moved
        End Function

        ' A page break in place of the selection.
        Public Sub InsertBreak(Optional ByVal Type As Object = Nothing)
            m_doc.SelStart += m_doc.Replace(m_doc.SelStart, m_doc.SelEnd, ChrW(12))
            m_doc.SelEnd = m_doc.SelStart
        End Sub
    End Class

    Public Class PageSetup
        Private m_orientation As WdOrientation = WdOrientation.wdOrientPortrait

        Public Property TopMargin As Single = 72
        Public Property BottomMargin As Single = 72
        Public Property LeftMargin As Single = 72
        Public Property RightMargin As Single = 72
        ''' <summary>
        ''' These are fixed defaults, not read from the opened file as Word does.
        ''' </summary>
        Public Property PageWidth As Single = 612
        Public Property PageHeight As Single = 792

        ' Turning the page swaps its width and height, as in Word.
        Public Property Orientation As WdOrientation
            Get
                Return m_orientation
            End Get
            Set(ByVal value As WdOrientation)
                If value <> m_orientation Then
                    Dim w As Single = PageWidth
                    PageWidth = PageHeight
                    PageHeight = w
                End If
                m_orientation = value
            End Set
        End Property

        Friend ReadOnly Property TextWidth As Single
            Get
                Return PageWidth - LeftMargin - RightMargin
            End Get
        End Property
    End Class

    Public Class Sections
        Inherits WordItems(Of Section)
    End Class

    Public Class Section
        Public ReadOnly Property Headers As HeadersFooters
        Public ReadOnly Property Footers As HeadersFooters

        Friend Sub New(ByVal doc As Document)
            Headers = New HeadersFooters(doc, "header")
            Footers = New HeadersFooters(doc, "footer")
        End Sub
    End Class

    ' Primary, first page and even pages.
    Public Class HeadersFooters
        Inherits WordItems(Of HeaderFooter)

        Friend Sub New(ByVal doc As Document, ByVal place As String)
            For i As Integer = 1 To 3
                List.Add(New HeaderFooter(doc, place))
            Next
        End Sub
    End Class

    Public Class HeaderFooter
        Public Property LinkToPrevious As Boolean
        Public ReadOnly Property PageNumbers As PageNumbers

        Friend Sub New(ByVal doc As Document, ByVal place As String)
            PageNumbers = New PageNumbers(doc, place)
        End Sub
    End Class

    Public Class PageNumbers
        Private ReadOnly m_doc As Document
        Private ReadOnly m_place As String

        Friend Sub New(ByVal doc As Document, ByVal place As String)
            m_doc = doc
            m_place = place
        End Sub

        ' Recorded on the document as e.g. "footer center".
        Public Sub Add(Optional ByVal PageNumberAlignment As Object = Nothing, Optional ByVal FirstPage As Object = Nothing)
            ' FirstPage is ignored and nothing is put into the header or footer text; only the
            ' place is recorded for the spool line.
            Dim alignment As WdPageNumberAlignment = If(PageNumberAlignment Is Nothing, WdPageNumberAlignment.wdAlignPageNumberRight, CType(PageNumberAlignment, WdPageNumberAlignment))
            m_doc.PageNumberPlaces.Add(m_place & " " & alignment.ToString().Replace("wdAlignPageNumber", "").ToLowerInvariant())
        End Sub
    End Class

    Public Class Shapes
        Inherits WordItems(Of Shape)

        ''' <summary>
        ''' The coordinates and Anchor are ignored: the shape keeps no position, unlike Word's
        ''' AddLine.
        ''' </summary>
        Public Function AddLine(ByVal BeginX As Single, ByVal BeginY As Single, ByVal EndX As Single, ByVal EndY As Single, Optional ByVal Anchor As Object = Nothing) As Shape
            Dim line As New Shape()
            List.Add(line)
            Return line
        End Function
    End Class

    Public Class Shape
        Public Property RelativeVerticalPosition As WdRelativeVerticalPosition
        Public Property TopRelative As Single
        Public Property RelativeHorizontalSize As WdRelativeHorizontalSize
        Public Property RelativeHorizontalPosition As WdRelativeHorizontalPosition
        Public Property LeftRelative As Single
        Public Property WidthRelative As Single
        Public ReadOnly Property Line As New LineFormat()
    End Class

    Public Class LineFormat
        Public ReadOnly Property ForeColor As New ColorFormat()
        Public Property Style As MsoLineStyle = MsoLineStyle.msoLineSingle
        Public Property Weight As Single = 0.75F
        Public Property Visible As Boolean = True
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    Public Class InlineShapes
        Inherits WordItems(Of InlineShape)
    End Class

    Public Class InlineShape
        Public Property Width As Single
        ''' <summary>
        ''' Setting ScaleWidth does not change Width here, whereas Word resizes the image.
        ''' </summary>
        Public Property ScaleWidth As Single = 100
    End Class

    Public Class Tables
        Inherits WordItems(Of Table)
    End Class

    Public Class Table
        Private ReadOnly m_doc As Document

        Public ReadOnly Property Columns As New Columns()
        Public ReadOnly Property Range As Range
        Public Property PreferredWidthType As WdPreferredWidthType
        Public Property PreferredWidth As Single
        Public Property AllowAutoFit As Boolean

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
            ' The range is empty at the start of the document rather than covering the table, so
            ' Select selects nothing and Range.Text is empty.
            Range = New Range(doc, 0, 0)
        End Sub

        Public Sub [Select]()
            Range.Select()
        End Sub

        ' wdAutoFitWindow: the columns share the text width (or the preferred percentage of it).
        Public Sub AutoFitBehavior(ByVal Behavior As WdAutoFitBehavior)
            ' Other behaviours do nothing here, where Word would fit to the contents or fix the
            ' widths.
            If Behavior <> WdAutoFitBehavior.wdAutoFitWindow OrElse Columns.Count = 0 Then Return
            Dim total As Single = m_doc.PageSetup.TextWidth
            If PreferredWidthType = WdPreferredWidthType.wdPreferredWidthPercent AndAlso PreferredWidth > 0 Then total = total * PreferredWidth / 100
            For Each c As Column In Columns.List
                c.Width = total / Columns.Count
            Next
        End Sub

        ''' <summary>
        ''' An empty body: no formatting is applied.
        ''' </summary>
        Public Sub UpdateAutoFormat()
        End Sub
    End Class

    Public Class Columns
        Inherits WordItems(Of Column)
    End Class

    Public Class Column
        Public Property Width As Single
    End Class
End Namespace
