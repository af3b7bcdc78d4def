' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint). There is no
' PowerPoint here: a presentation is the text of its slides (the <a:t> runs of a .pptx; for other
' files, which cannot be read without PowerPoint, the file's name). ExportAsFixedFormat writes a
' small PDF with one page per slide.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint
    Public Enum PpAlertLevel
        ppAlertsNone = 1
    End Enum

    Public Enum PpFixedFormatType
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Class Application
        Public Property DisplayAlerts As PpAlertLevel = PpAlertLevel.ppAlertsNone
        Public ReadOnly Property Presentations As New Presentations()

        ''' <summary>
        ''' Only forgets the open presentations; PowerPoint itself would also exit.
        ''' </summary>
        Public Sub Quit()
            Presentations.Opened.Clear()
        End Sub
    End Class

    Public Class Presentations
        Friend ReadOnly Opened As New List(Of Presentation)

        Public ReadOnly Property Count As Integer
            Get
                Return Opened.Count
            End Get
        End Property

        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Untitled As Boolean = False, Optional ByVal WithWindow As Boolean = True) As Presentation
            Dim show As New Presentation(Me, OfficeFiles.CheckFile("PowerPoint", FileName))
            Opened.Add(show)
            Return show
        End Function
    End Class

    Public Class Presentation
        Private ReadOnly m_shows As Presentations
        Private ReadOnly m_slides As List(Of String)

        Public Property Saved As Boolean = True

        Friend Sub New(ByVal shows As Presentations, ByVal file As String)
            m_shows = shows
            Try
                m_slides = OfficeFiles.ZipText(file, "^ppt/slides/slide\d+\.xml$", "a")
            Catch ex As System.IO.InvalidDataException
                m_slides = New List(Of String)
            End Try
            If m_slides.Count = 0 Then m_slides.Add(System.IO.Path.GetFileName(file))
        End Sub

        Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As PpFixedFormatType, Optional ByVal Intent As PpFixedFormatIntent = 1, Optional ByVal FrameSlides As Boolean = False, Optional ByVal HandoutOrder As PpPrintHandoutOrder = PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, Optional ByVal OutputType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides, Optional ByVal PrintHiddenSlides As Boolean = False, Optional ByVal PrintRange As Object = Nothing, Optional ByVal RangeType As PpPrintRangeType = PpPrintRangeType.ppPrintAll, Optional ByVal SlideShowName As String = "", Optional ByVal IncludeDocProperties As Boolean = False, Optional ByVal KeepIRMSettings As Boolean = True, Optional ByVal DocStructureTags As Boolean = True, Optional ByVal BitmapMissingFonts As Boolean = True, Optional ByVal UseISO19005_1 As Boolean = False)
            If FixedFormatType <> PpFixedFormatType.ppFixedFormatTypePDF Then Throw New NotSupportedException("Only PDF can be exported here.")
            ' All options but Path and the format are ignored, and every page is a fixed 720 by
            ' 540 points rather than the slide size.
            OfficeFiles.WritePdf(Path, m_slides, 720, 540)
        End Sub

        Public Sub Close()
            m_shows.Opened.Remove(Me)
        End Sub
    End Class
End Namespace
