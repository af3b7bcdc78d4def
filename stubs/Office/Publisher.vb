' Stand-in for Publisher's object model (Microsoft.Office.Interop.Publisher). There is no
' Publisher here: a publication is its file, which Open checks can be read. PrintOutEx appends one
' line to the print spool log to the default printer: options = copies, pages (From-To), collate,
' printtofile (when given) and style.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Publisher
    Public Enum PbSaveOptions
        pbDoNotSaveChanges = 3
    End Enum

    Public Enum PbPrintStyle
        pbPrintStyleDefault = 0
    End Enum

    Public Class Application
        Public Function Open(ByVal Filename As String, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal AddToRecentFiles As Boolean = True, Optional ByVal SaveChanges As PbSaveOptions = 1) As Document
            Return New Document(OfficeFiles.CheckFile("Publisher", Filename))
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_path As String

        Friend Sub New(ByVal file As String)
            m_path = file
        End Sub

        Public Sub PrintOutEx(Optional ByVal From As Integer = -1, Optional ByVal [To] As Integer = -1, Optional ByVal PrintToFile As String = "", Optional ByVal Copies As Integer = 1, Optional ByVal Collate As Boolean = True, Optional ByVal PrintStyle As PbPrintStyle = PbPrintStyle.pbPrintStyleDefault)
            PrintSpool.SpoolLog.Write("Publisher", "", m_path, OfficeFiles.Opts(
                "copies", Copies, "pages", From & "-" & [To], "collate", Collate,
                "printtofile", If(String.IsNullOrEmpty(PrintToFile), Nothing, PrintToFile), "style", PrintStyle))
        End Sub
    End Class
End Namespace
