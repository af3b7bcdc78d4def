' Stand-in for the print spooler: each job that the Office stand-ins, the print helper and
' Redemption's PrintOut print is one line appended to jobs.log in the folder named by PRINT_SPOOL
' (else a print-spool folder in the temp folder): program, printer, file and options, tab-separated.
' The Windows stand-in (stubs/Win32) writes the same format.
Imports System.IO

Namespace PrintSpool
    Public Module SpoolLog
        Public Function SpoolFolder() As String
            Dim folder As String = Environment.GetEnvironmentVariable("PRINT_SPOOL")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "print-spool")
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        ' The printer a job goes to when none is named: PRINTER as set for this process, else
        ' the CUPS default that System.Drawing reads.
        Public Function DefaultPrinter() As String
            Dim name As String = Environment.GetEnvironmentVariable("PRINTER")
            If Not String.IsNullOrEmpty(name) Then Return name
            Try
                Return New System.Drawing.Printing.PrinterSettings().PrinterName
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Sub Write(ByVal program As String, ByVal printer As String, ByVal file As String, ByVal options As String)
            If String.IsNullOrEmpty(printer) Then printer = DefaultPrinter()
            Dim line As String = program & vbTab & printer & vbTab & file & vbTab & options.Replace(vbCr, " ").Replace(vbLf, " ") & Environment.NewLine
            SyncLock GetType(SpoolLog)
                System.IO.File.AppendAllText(Path.Combine(SpoolFolder(), "jobs.log"), line)
            End SyncLock
        End Sub
    End Module
End Namespace
