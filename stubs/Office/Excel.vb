' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel). There is no Excel here: a
' workbook is its file, which Open checks can be read. PrintOutEx appends one line to the print
' spool log: printer = the ActivePrinter given; options = copies, pages (From-To), collate,
' preview, printtofile, prtofilename, ignoreprintareas, each when given.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Public Property DisplayAlerts As Boolean = True
        Public Property ShowStartupDialog As Boolean = True
        Public Property ShowWindowsInTaskbar As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New Workbooks()

        Public Sub Quit()
            Workbooks.Opened.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly Opened As New List(Of Workbook)

        Public ReadOnly Property Count As Integer
            Get
                Return Opened.Count
            End Get
        End Property

        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToMru As Object = Nothing) As Workbook
            Dim book As New Workbook(Me, OfficeFiles.CheckFile("Excel", Filename))
            Opened.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_books As Workbooks
        Private ReadOnly m_path As String

        Public Property DoNotPromptForConvert As Boolean
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal books As Workbooks, ByVal file As String)
            m_books = books
            m_path = file
        End Sub

        Public Sub PrintOutEx(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
            Dim pages As String = If(From Is Nothing AndAlso [To] Is Nothing, Nothing, CStr(From) & "-" & CStr([To]))
            PrintSpool.SpoolLog.Write("Excel", If(ActivePrinter Is Nothing, "", CStr(ActivePrinter)), m_path, OfficeFiles.Opts(
                "copies", Copies, "pages", pages, "collate", Collate, "preview", Preview, "printtofile", PrintToFile,
                "prtofilename", PrToFileName, "ignoreprintareas", IgnorePrintAreas))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_books.Opened.Remove(Me)
        End Sub
    End Class
End Namespace
