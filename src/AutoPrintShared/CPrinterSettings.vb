' Loads, edits and saves printer and page settings as XML files in the application data folder,
' using XmlSerializer on PageSettings. FetchPageSettings and FetchPrinterSettings read a shared or
' email settings file and fall back to the system default printer. PageSetup and PrinterSetup work
' on a per-printer file, show a Windows Forms dialog on the loaded settings and write them back on
' OK. When a per-printer file fails to deserialize, RemoveUnicode masks its characters and the
' file is rewritten in its detected encoding and read once more; if that also fails, defaults with
' 50-unit margins are used. Each method reports errors through YSUtil_MsgBox with its iWhere step
' number instead of throwing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports ElnetoShared
Imports System.Drawing.Printing
Imports System.Text.Encoding

Namespace AutoPrintShared
Public Class CPrinterSettings
    ''' <summary>
    ''' Email chooses EmailPageSettings.xml instead of PageSettings.xml; neither is the per-printer
    ''' file that PageSetup and PrinterSetup write. The serializer is built from a fresh
    ''' PageSettings, so its type is known before any file is opened.
    ''' </summary>
    Public Function FetchPageSettings(ByVal Email As Boolean) As PageSettings
        On Error GoTo Error_Handler
        ' iWhere holds the last step reached (2, 4, 6, 8) and is used only in the error message.
        Dim iWhere As Integer = 2
        Dim page As PageSettings = Nothing
        Dim sr As StreamReader = Nothing
        iWhere = 4
        page = New PageSettings
        Dim myDeserializeObject As New System.Xml.Serialization.XmlSerializer(page.GetType)
        iWhere = 6
        Dim myPageSettingsFile As String
        If Email = True Then
            myPageSettingsFile = YSUtil_GetAppDataFolder() & "EmailPageSettings.xml"
        Else
            myPageSettingsFile = YSUtil_GetAppDataFolder() & "PageSettings.xml"
        End If
        ' With no file, the fresh PageSettings is returned after its printer is set to the system
        ' default; PageSettings.PrinterSettings is a reference, so the name set through
        ' objPrinterSettings lands on page.
        If File.Exists(myPageSettingsFile) = True Then
            iWhere = 8
            sr = New StreamReader(myPageSettingsFile)
            ' Because page is cleared first, a Deserialize error reaches the handler with page
            ' Nothing, and the handler makes a new PageSettings.
            page = Nothing
            ' TryCast gives Nothing if the XML holds something other than PageSettings, and that
            ' Nothing is returned to the caller.
            page = TryCast(myDeserializeObject.Deserialize(sr), PageSettings)
            sr.Close()
            sr.Dispose()
            sr = Nothing
        Else
            Dim objPrinterSettings As PrinterSettings = page.PrinterSettings
            objPrinterSettings.PrinterName = GetTheDefaultPrinter()
            objPrinterSettings = Nothing
        End If
        myDeserializeObject = Nothing
        Return page
' On error, this returns the printer's DefaultPageSettings rather than the page object being
' loaded, and closes the file if it was opened.
Error_Handler:
        YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.FetchPageSettings")
        If sr IsNot Nothing Then sr.Close()
        If page Is Nothing Then
            page = New PageSettings
        End If
        Return page.PrinterSettings.DefaultPageSettings
    End Function

    ''' <summary>
    ''' Takes the PrinterSettings from FetchPageSettings' result, so Email picks the file in the
    ''' same way. A new PrinterSettings on the default printer, uncollated with one copy, is used
    ''' only when that result or its PrinterSettings is Nothing. Errors return Nothing.
    ''' </summary>
    Public Function FetchPrinterSettings(ByVal Email As Boolean) As PrinterSettings
        On Error GoTo Error_Handler
        Dim iWhere As Integer = 2
        Dim pageSettings As PageSettings = Nothing
        Dim printerSettings As PrinterSettings = Nothing
        iWhere = 4
        pageSettings = FetchPageSettings(Email)
        iWhere = 6
        If pageSettings Is Nothing = False Then
            printerSettings = pageSettings.PrinterSettings
        End If
        If printerSettings Is Nothing Then
            printerSettings = New PrinterSettings
            printerSettings.PrinterName = GetTheDefaultPrinter()
            printerSettings.Collate = False
            printerSettings.Copies = 1
        End If
        Return printerSettings
Error_Handler:
        YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.FetchPrinterSettings")
        Return Nothing
    End Function

    ''' <summary>
    ''' printerName goes through YSUtil_MakeValidFileName to form the file name, so a printer named
    ''' X uses "PageSettings - X.xml" in the app data folder. Returns True after the dialog closes,
    ''' whether or not it was cancelled; on error, Return Nothing converts to False for a Boolean.
    ''' </summary>
    Public Function PageSetup(ByVal printerName As String) As Boolean
        On Error GoTo Error_Handler
        Dim iWhere As Integer = 2
        Dim pageSettings As PageSettings = Nothing
        Dim strValidPrinterName As String = YSUtil_MakeValidFileName(printerName)
        Dim myPageSettingsFile As String = YSUtil_GetAppDataFolder() & "PageSettings - " & strValidPrinterName & ".xml"
        If My.Computer.FileSystem.FileExists(myPageSettingsFile) = True Then
            ' ReadMyPageSettings returns Nothing on any failure, which triggers one cleanup of the
            ' file and one more read.
            pageSettings = ReadMyPageSettings(myPageSettingsFile)
            If pageSettings Is Nothing Then
                StripUnicodeCharacters(myPageSettingsFile)
                pageSettings = ReadMyPageSettings(myPageSettingsFile)
                If pageSettings Is Nothing Then
                    pageSettings = New PageSettings
                    ' Each read of DefaultPageSettings can give a new object, so the margins go on
                    ' the one kept.
                    pageSettings = pageSettings.PrinterSettings.DefaultPageSettings
                    ' Margins are in hundredths of an inch, so 50 gives half an inch on each side.
                    pageSettings.Margins.Top = 50
                    pageSettings.Margins.Left = 50
                    pageSettings.Margins.Right = 50
                    pageSettings.Margins.Bottom = 50
                End If
            End If
        Else
            pageSettings = New PageSettings
            pageSettings = pageSettings.PrinterSettings.DefaultPageSettings
            pageSettings.Margins.Top = 50
            pageSettings.Margins.Left = 50
            pageSettings.Margins.Right = 50
            pageSettings.Margins.Bottom = 50
        End If

        iWhere = 4
        Dim printerSettings As PrinterSettings = pageSettings.PrinterSettings
        ' Only when the loaded settings carry no PrinterSettings are Collate and Copies read
        ' through GetSetting under this application's title. The string "False" converts
        ' implicitly to Boolean, and CInt on non-numeric text raises an error that jumps to the
        ' handler.
        If printerSettings Is Nothing Then
            printerSettings = New PrinterSettings
            printerSettings.Collate = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "Collate", "False")
            printerSettings.Copies = CInt(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "NumberOfCopies", "1"))
            pageSettings.PrinterSettings = printerSettings
        End If

        iWhere = 6
        ' The dialog edits pageSettings and printerSettings in place, so nothing needs copying
        ' back on OK. AllowPrinter False hides the Printer button, so the printer cannot change
        ' here.
        Dim pageSetupDialog As New PageSetupDialog
        pageSetupDialog.PageSettings = pageSettings
        pageSetupDialog.PrinterSettings = printerSettings
        pageSetupDialog.EnableMetric = True
        pageSetupDialog.AllowMargins = True
        pageSetupDialog.AllowOrientation = True
        pageSetupDialog.AllowPaper = True
        pageSetupDialog.AllowPrinter = False
        pageSetupDialog.ShowNetwork = True

        Dim result As DialogResult = pageSetupDialog.ShowDialog

        iWhere = 8
        If result = Windows.Forms.DialogResult.OK Then
            ' PrintFileName is set just before serializing, so every file saved here carries
            ' "abc.txt".
            printerSettings.PrintFileName = "abc.txt"
            ' Mono leaves Duplex at 0, which is no member of Duplex and which XmlSerializer refuses to write.
            If Not [Enum].IsDefined(GetType(Duplex), printerSettings.Duplex) Then printerSettings.Duplex = Duplex.Default
            ' Without append, StreamWriter overwrites the per-printer file in its default UTF-8,
            ' whatever encoding the file was read in.
            Dim sw As New StreamWriter(myPageSettingsFile)
            Dim myserializeobject As New System.Xml.Serialization.XmlSerializer(pageSettings.GetType)
            myserializeobject.Serialize(sw, pageSettings)
            sw.Flush()
            sw.Close()
            sw.Dispose()
            sw = Nothing
        End If

        Return True
Error_Handler:
        YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.cmdEmailPageSetup")
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads and falls back exactly as PageSetup does, but shows a PrintDialog and returns a
    ''' printer name. On OK that is the name chosen in the dialog; otherwise it is printerName,
    ''' because the function value is set to it first and neither Exit Function nor the error
    ''' handler changes it.
    ''' </summary>
    Public Function PrinterSetup(ByVal printerName As String) As String
        On Error GoTo Error_Handler
        PrinterSetup = printerName
        Dim iWhere As Integer = 2
        Dim pageSettings As PageSettings = Nothing
        Dim sw As StreamWriter
        Dim strMyError As String
        Dim enc As Text.Encoding = Nothing
        Dim strValidPrinterName As String = YSUtil_MakeValidFileName(printerName)
        Dim myPageSettingsFile As String = YSUtil_GetAppDataFolder() & "PageSettings - " & strValidPrinterName & ".xml"
        If My.Computer.FileSystem.FileExists(myPageSettingsFile) = True Then
            pageSettings = ReadMyPageSettings(myPageSettingsFile)
            If pageSettings Is Nothing Then
                StripUnicodeCharacters(myPageSettingsFile)
                pageSettings = ReadMyPageSettings(myPageSettingsFile)
                If pageSettings Is Nothing Then
                    pageSettings = New PageSettings
                    pageSettings = pageSettings.PrinterSettings.DefaultPageSettings
                    pageSettings.Margins.Top = 50
                    pageSettings.Margins.Left = 50
                    pageSettings.Margins.Right = 50
                    pageSettings.Margins.Bottom = 50
                End If
            End If
        Else
            pageSettings = New PageSettings
            pageSettings = pageSettings.PrinterSettings.DefaultPageSettings
            pageSettings.Margins.Top = 50
            pageSettings.Margins.Left = 50
            pageSettings.Margins.Right = 50
            pageSettings.Margins.Bottom = 50
        End If

        iWhere = 6
        Dim printerSettings As PrinterSettings = pageSettings.PrinterSettings
        ' Unlike PageSetup, this fallback also sets PrintFileName, before the dialog is shown.
        If printerSettings Is Nothing Then
            printerSettings = New PrinterSettings
            printerSettings.Collate = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "Collate", "False")
            printerSettings.Copies = CInt(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "NumberOfCopies", "1"))
            printerSettings.PrintFileName = "abc.txt"
            pageSettings.PrinterSettings = printerSettings
        End If
        iWhere = 8
        ' The dialog's choices, including page range and print-to-file, land in printerSettings,
        ' which is the same object serialized through pageSettings.
        Dim printDialog As New PrintDialog

        printDialog.PrinterSettings = printerSettings
        printDialog.AllowCurrentPage = False
        printDialog.AllowPrintToFile = True
        printDialog.AllowSelection = False
        printDialog.AllowSomePages = True
        printDialog.ShowNetwork = True

        Dim result As DialogResult = printDialog.ShowDialog

        iWhere = 10
        If result = Windows.Forms.DialogResult.OK Then
            ' blnAppend False truncates the file instead of adding to it.
            Dim blnAppend As Boolean = False
            If Not (enc Is Nothing) Then
                sw = New StreamWriter(myPageSettingsFile, blnAppend, encoding:=enc)
            Else
                sw = New StreamWriter(myPageSettingsFile, blnAppend)
            End If
            printerSettings.PrintFileName = "abc.txt"
            ' Mono leaves Duplex at 0, which is no member of Duplex and which XmlSerializer refuses to write.
            If Not [Enum].IsDefined(GetType(Duplex), printerSettings.Duplex) Then printerSettings.Duplex = Duplex.Default
            Dim myserializeobject As New System.Xml.Serialization.XmlSerializer(pageSettings.GetType)
            myserializeobject.Serialize(sw, pageSettings)
            sw.Flush()
            sw.Close()
            sw.Dispose()
            sw = Nothing
            ' The name returned can differ from printerName, but the settings were saved to
            ' printerName's file, not to a file for the newly chosen printer.
            Return printerSettings.PrinterName
        End If
        Exit Function
Error_Handler:
        strMyError = Err.Description
        YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & strMyError, MsgBoxResult.Ok, "AutoPrint.cmdEmailPrinterSetup")
        ' After Err.Clear the function returns the value set at its start, printerName.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns the deserialized PageSettings, or Nothing when opening, decoding or deserializing
    ''' fails, since the handler ends without a Return. The reader uses the encoding that
    ''' YSUtil_GetFileEncoding reports for the file.
    ''' </summary>
    Private Function ReadMyPageSettings(ByVal myPageSettingsFile As String) As PageSettings
        On Error GoTo ErrorHandler
        Dim page As New PageSettings
        Dim mySerial As New System.Xml.Serialization.XmlSerializer(page.GetType)
        Dim sr As StreamReader

        Dim enc_Known As System.Text.Encoding = YSUtil_GetFileEncoding(myPageSettingsFile)

        sr = New StreamReader(myPageSettingsFile, enc_Known)
        page = TryCast(mySerial.Deserialize(sr), PageSettings)
        sr.Close()
        Return page
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.ReadMyPageSettings")
        Err.Clear()
        If sr IsNot Nothing Then
            sr.Close()
            sr.Dispose()
            sr = Nothing
        End If
    End Function

    ''' <summary>
    ''' Rewrites the file in place with RemoveUnicode's output, keeping the encoding it was read in
    ''' so the next ReadMyPageSettings decodes it the same way. Returns True on success and the
    ''' default False after an error message.
    ''' </summary>
    Private Function StripUnicodeCharacters(ByVal myPageSettingsFile As String) As Boolean
        On Error GoTo ErrorHandler
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim blnAppend As Boolean
        Dim strTemp As String
        Dim iWhere As Integer = 4
        Dim enc_Known As System.Text.Encoding = YSUtil_GetFileEncoding(myPageSettingsFile)

        sr = New StreamReader(myPageSettingsFile, enc_Known)
        strTemp = sr.ReadToEnd()
        sr.Close()
        sr.Dispose()
        sr = Nothing
        iWhere = 6
        strTemp = RemoveUnicode(strTemp)
        iWhere = 8
        blnAppend = False
        sw = New StreamWriter(myPageSettingsFile, blnAppend, enc_Known)
        sw.Write(strTemp)
        sw.Flush()
        sw.Close()
        sw.Dispose()
        sw = Nothing
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.StripUnicodeCharacters")
    End Function

    ''' <summary>
    ''' The class [^\x09-\x7E] matches each character outside tab through tilde, so tab, line feed,
    ''' carriage return and printable ASCII survive, while accented letters, other control
    ''' characters and DEL each become one "x"; "&amp;" is then replaced as well. For example, "Café
    ''' &amp; Co" gives "Cafx x Co". On error it returns Nothing.
    ''' </summary>
    Private Function RemoveUnicode(ByVal myInputString As String) As String
        On Error GoTo ErrorHandler
        Dim rx As New Regex("[^\x09-\x7E]")
        Dim Newstring As String = rx.Replace(myInputString, "x")
        Return Newstring.Replace("&", "x")
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.RemoveUnicode")
    End Function

    ''' <summary>
    ''' Asks winspool for the default printer's name into a 256-character buffer. size goes in as
    ''' the buffer's capacity and is passed ByRef so the API can update it. The buffer's text is
    ''' returned without looking at the API's Boolean result; the method returns Nothing only if an
    ''' exception occurs.
    ''' </summary>
    Private Function GetTheDefaultPrinter() As String
        On Error GoTo ErrorHandler
        Dim sb As New StringBuilder(256)
        Dim size As Integer = sb.Capacity
        SafeNativeMethods.GetDefaultPrinter(sb, size)
        Return sb.ToString()
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "AutoPrint.GetTheDefaultPrinter")
    End Function

    ''' <summary>
    ''' ExactSpelling makes the runtime bind only to the GetDefaultPrinterA entry point, and
    ''' CharSet.Ansi marshals the StringBuilder to match that ANSI entry point.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        <DllImport("winspool.drv", EntryPoint:="GetDefaultPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
        Friend Shared Function GetDefaultPrinter(ByVal szPrinter As StringBuilder, ByRef bufferSize As Integer) As Boolean
        End Function

    End Class
End Class
End Namespace
