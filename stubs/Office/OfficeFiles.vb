' Shared by the Office stand-ins (not an Office type): opening a document's file as the real
' program would, the "key=value; ..." options of a spool line, the text of an Office Open XML
' package, and one small PDF writer for "save/export as PDF".
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Core
    Friend Module OfficeFiles
        ' ANSI as a byte-for-byte code page.
        Friend ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        ' The full path of a file the program opens; a missing file fails as it does in Office.
        Friend Function CheckFile(ByVal program As String, ByVal file As String) As String
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
                Throw New System.Runtime.InteropServices.COMException(program & " cannot find the file '" & file & "'. It may have been moved, renamed or deleted.", &H80070002)
            End If
            Dim full As String = Path.GetFullPath(file)
            ' The stream is opened and closed at once only so that a file that exists but cannot
            ' be read fails here with a .NET exception, not with the COM error Office would raise.
            Using s As FileStream = IO.File.OpenRead(full)
            End Using
            Return full
        End Function

        ' "key=value; key=value" of the pairs given, leaving out values not given (Nothing or Missing).
        Friend Function Opts(ByVal ParamArray pairs() As Object) As String
            Dim parts As New List(Of String)
            For i As Integer = 0 To pairs.Length - 2 Step 2
                Dim value As Object = pairs(i + 1)
                If value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing Then
                    parts.Add(pairs(i) & "=" & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            Return String.Join("; ", parts)
        End Function

        ' The text of each package part whose name matches entryPattern (in the number order of
        ' the names): the <ns:t> runs, a line break for each </ns:p>.
        Friend Function ZipText(ByVal file As String, ByVal entryPattern As String, ByVal ns As String) As List(Of String)
            Dim result As New List(Of String)
            Using zip As New ZipArchive(IO.File.OpenRead(file), ZipArchiveMode.Read)
                Dim parts = zip.Entries.Where(Function(e) Regex.IsMatch(e.FullName, entryPattern)).OrderBy(Function(e) CLng("0" & Regex.Match(e.FullName, "\d+").Value))
                For Each part As ZipArchiveEntry In parts
                    Dim xml As String
                    Using reader As New StreamReader(part.Open())
                        xml = reader.ReadToEnd()
                    End Using
                    Dim text As New StringBuilder()
                    For Each m As Match In Regex.Matches(xml, "<" & ns & ":t(?:\s[^>]*)?>([^<]*)</" & ns & ":t>|</" & ns & ":p>")
                        text.Append(If(m.Groups(1).Success, WebUtility.HtmlDecode(m.Groups(1).Value), vbCr))
                    Next
                    result.Add(text.ToString())
                Next
            End Using
            Return result
        End Function

        ' A PDF of the given pages of text (Helvetica 10 pt, 1 inch margins); long lines wrap and
        ' full pages continue on the next one.
        Friend Sub WritePdf(ByVal file As String, ByVal pages As IEnumerable(Of String), ByVal width As Single, ByVal height As Single)
            Const size As Integer = 10, leading As Integer = 13, margin As Integer = 72
            Dim perPage As Integer = Math.Max(1, CInt(Math.Floor((height - 2 * margin) / leading)))
            ' The wrap width assumes every character is half the font size wide, so wrapping is
            ' only approximate; Office measures the real glyph widths.
            Dim perLine As Integer = Math.Max(10, CInt(Math.Floor((width - 2 * margin) / (size / 2))))
            Dim sheets As New List(Of List(Of String))
            For Each page As String In pages
                Dim sheet As New List(Of String)
                sheets.Add(sheet)
                For Each para As String In page.Split(New Char() {ChrW(13), ChrW(10), ChrW(11)})
                    Do
                        Dim cut As Integer = para.Length
                        If cut > perLine Then
                            cut = para.LastIndexOf(" "c, perLine)
                            If cut <= 0 Then cut = perLine
                        End If
                        If sheet.Count = perPage Then
                            sheet = New List(Of String)
                            sheets.Add(sheet)
                        End If
                        sheet.Add(para.Substring(0, cut))
                        para = para.Substring(cut).TrimStart()
                    Loop While para.Length > 0
                Next
            Next
            If sheets.Count = 0 Then sheets.Add(New List(Of String))

            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For Each sheet As List(Of String) In sheets
                Dim content As New StringBuilder("BT /F1 " & size & " Tf " & leading & " TL " & margin & " " & CInt(height - margin - size) & " Td")
                For Each line As String In sheet
                    content.Append(vbLf & "(")
                    For Each c As Char In line
                        ' Characters outside Latin-1 print as "?" because the standard Helvetica
                        ' font is not embedded, whereas Office's PDF export embeds its fonts and
                        ' keeps such text.
                        If AscW(c) > 255 Then
                            content.Append("?"c)
                        ElseIf AscW(c) < 32 Then
                            content.Append(" "c)
                        Else
                            If c = "\"c OrElse c = "("c OrElse c = ")"c Then content.Append("\"c)
                            content.Append(c)
                        End If
                    Next
                    content.Append(") Tj T*")
                Next
                content.Append(vbLf & "ET")
                objs.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & CInt(width) & " " & CInt(height) & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objs.Count & " 0 R >>")
                kids.Add(objs.Count & " 0 R")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"

            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objs.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            IO.File.WriteAllBytes(file, Latin1.GetBytes(pdf.ToString()))
        End Sub
    End Module
End Namespace
