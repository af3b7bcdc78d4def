' Stand-in for the maker's print helpers PrintHelperGnostice.exe and PrintHelperAtalasoft.exe, which
' render a PDF or image named in a PrinterRequest XML file and print it. This one reads the request,
' and when the file to print is there and readable appends a spool line (PrintSpool.SpoolLog), clears
' PrintError in the request's Section and exits 0; else it saves PrintError "Error" there and exits 1.
Imports System.IO
Imports System.Text.RegularExpressions

Module PrintHelper
    ' The text of <name>...</name>, read tolerantly (one caller leaves "&" unescaped).
    Private Function Field(ByVal request As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(request, "<" & name & ">(.*?)</" & name & ">", RegexOptions.Singleline)
        Return If(m.Success, m.Groups(1).Value.Trim(), "")
    End Function

    Function Main(ByVal args() As String) As Integer
        Dim program As String = Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location)
        Dim request As String = ""
        Try
            request = File.ReadAllText(String.Join(" ", args).Trim(""""c, " "c))
        Catch ex As Exception
        End Try
        Dim section As String = Field(request, "Section")
        Dim target As String = Regex.Replace(Field(request, "FileToPrint"), "^CDATA\[(.*)\]$", "$1", RegexOptions.Singleline).Replace("&amp;", "&")
        Try
            If target <> "" Then
                Using s As New FileStream(target, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                End Using
                PrintSpool.SpoolLog.Write(program, "", target, "PrintStyle=" & Field(request, "PrintStyle") & "; PDF_DPI=" & Field(request, "PDF_DPI"))
                SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), If(section = "", "AutoPrint", section), "PrintError", "")
                Return 0
            End If
        Catch ex As Exception
        End Try
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), If(section = "", "AutoPrint", section), "PrintError", "Error")
        Return 1
    End Function
End Module
