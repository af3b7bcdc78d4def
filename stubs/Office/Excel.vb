' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel). There is no Excel here: a
' workbook is its file, which Open checks can be read. PrintOutEx appends one line to the print
' spool log: printer = the ActivePrinter given; options = copies, pages (From-To), collate,
' preview, printtofile, prtofilename, ignoreprintareas, each when given, and macros=ran when the
' workbook's open macros ran (a workbook with a VBA project, opened while automation security
' allowed macros).
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Public Property DisplayAlerts As Boolean = True
        Public Property ShowStartupDialog As Boolean = True
        Public Property ShowWindowsInTaskbar As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property Visible As Boolean
        ' Office programs started by automation allow macros unless told otherwise.
        Public Property AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityLow
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public Sub Quit()
            Workbooks.Opened.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly m_app As Application
        Friend ReadOnly Opened As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Opened.Count
            End Get
        End Property

        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToMru As Object = Nothing) As Workbook
            Dim book As New Workbook(Me, OfficeFiles.CheckFile("Excel", Filename))
            book.MacrosRan = m_app.AutomationSecurity <> MsoAutomationSecurity.msoAutomationSecurityForceDisable AndAlso HasVbaProject(book.Path)
            Opened.Add(book)
            Return book
        End Function

        Private Shared Function HasVbaProject(ByVal file As String) As Boolean
            Try
                Using zip As New IO.Compression.ZipArchive(IO.File.OpenRead(file), IO.Compression.ZipArchiveMode.Read)
                    Return zip.GetEntry("xl/vbaProject.bin") IsNot Nothing
                End Using
            Catch ex As IO.InvalidDataException
                Return False
            End Try
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_books As Workbooks
        Friend ReadOnly Path As String
        Friend MacrosRan As Boolean

        Public Property DoNotPromptForConvert As Boolean
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal books As Workbooks, ByVal file As String)
            m_books = books
            Path = file
        End Sub

        Public Sub PrintOutEx(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
            Dim pages As String = If(From Is Nothing AndAlso [To] Is Nothing, Nothing, CStr(From) & "-" & CStr([To]))
            PrintSpool.SpoolLog.Write("Excel", If(ActivePrinter Is Nothing, "", CStr(ActivePrinter)), Path, OfficeFiles.Opts(
                "copies", Copies, "pages", pages, "collate", Collate, "preview", Preview, "printtofile", PrintToFile,
                "prtofilename", PrToFileName, "ignoreprintareas", IgnorePrintAreas, "macros", If(MacrosRan, "ran", Nothing)))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_books.Opened.Remove(Me)
        End Sub
    End Class
End Namespace
