' Stand-in for the maker's report engine Fenbenex.AllPrint: Report, ReportProperties,
' ConnectionValues and EmailParameters as cDocuments.vb and Printers.vb call them. It prints
' nothing: ShowReport(folder) checks that the report file (folder + ReportProperties.ReportFullName)
' exists and appends what it would print to the text file beside it, named after the report file
' plus ".print.txt", whose path it gives back in PrintToScreenOutputPath.
Imports System.IO
Imports System.Text

Namespace Fenbenex.AllPrint

    Public Class Report
        Implements IDisposable

        ' Both name sets are used by the library: cDocuments the ReportDestination* names,
        ' Printers ToScreen / ToPrinter.
        Public Enum DestinationEnum
            ReportDestinationScreen
            ReportDestinationPrinter
            ReportDestinationFile
            ReportDestinationDocument
            ToScreen = ReportDestinationScreen
            ToPrinter = ReportDestinationPrinter
        End Enum

        Public Enum DocumentTypeEnum
            ReportTypeStandard
            ReportTypeNiceLabel
            FenbenexLabel
        End Enum

        Private ReadOnly c_oParameters As New List(Of KeyValuePair(Of String, Object))

        Public Property NiceLabelVerToUse As String = ""
        Public Property PrinterName As String = ""
        Public Property ScreenTitle As String = ""
        Public Property Destination As DestinationEnum = DestinationEnum.ReportDestinationScreen
        Public Property PaperSizeDefinedValue As String = ""
        Public Property Collated As Boolean
        Public Property NumberOfCopies As Short = 1
        Public Property FromBrowser As Boolean
        Public Property PrintJobID As String = ""
        Public ReadOnly Property PrintToScreenOutputPath As String = ""
        Public ReadOnly Property ReportProperties As New ReportProperties
        Public ReadOnly Property EmailParameters As New EmailParameters

        ''' <summary>Adds a report parameter; sExtract gets "name=value; " appended.</summary>
        Public Sub AssignParameter(ByVal sName As String, ByVal oValue As Object, ByRef sExtract As String)
            c_oParameters.Add(New KeyValuePair(Of String, Object)(sName, oValue))
            sExtract &= sName & "=" & Convert.ToString(oValue) & "; "
        End Sub

        ''' <summary>Returns 0, or -1 with sRtnErrMsg when the report file is missing or the record can't be written.</summary>
        Public Function ShowReport(ByVal sFolder As String, ByRef sRtnErrMsg As String) As Integer
            Dim sReportFile As String = Path.Combine(If(sFolder, ""), ReportProperties.ReportFullName)
            If Not File.Exists(sReportFile) Then
                sRtnErrMsg = "Report file " & sReportFile & " does not exist."
                Return -1
            End If
            Dim oText As New StringBuilder
            oText.AppendLine("Report: " & sReportFile)
            oText.AppendLine("Destination: " & Destination.ToString)
            oText.AppendLine("Printer: " & PrinterName)
            oText.AppendLine("Copies: " & NumberOfCopies)
            oText.AppendLine("Collated: " & Collated)
            oText.AppendLine("Paper size: " & PaperSizeDefinedValue)
            oText.AppendLine("Orientation: " & ReportProperties.PaperOrientation.ToString)
            oText.AppendLine("Screen title: " & ScreenTitle)
            oText.AppendLine("Print job: " & PrintJobID)
            oText.AppendLine("From browser: " & FromBrowser)
            oText.AppendLine("NiceLabel version: " & NiceLabelVerToUse)
            With ReportProperties.ConnectionValues
                oText.AppendLine("Data: " & .Server & " / " & .Database & " as " & .UserName)
            End With
            For Each oParameter As KeyValuePair(Of String, Object) In c_oParameters
                oText.AppendLine("Parameter " & oParameter.Key & " = " & Convert.ToString(oParameter.Value))
            Next
            oText.AppendLine()
            Try
                File.AppendAllText(sReportFile & ".print.txt", oText.ToString)
            Catch ex As Exception
                sRtnErrMsg = "Failed to write " & sReportFile & ".print.txt: " & ex.Message
                Return -1
            End Try
            _PrintToScreenOutputPath = sReportFile & ".print.txt"
            Return 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ReportProperties

        Public Enum PaperOrientationEnum
            NotApplicableOrientation
            PortraitOrientation
            LandScapeOrientation
        End Enum

        Public Property ReportFullName As String = ""
        Public Property PaperOrientation As PaperOrientationEnum = PaperOrientationEnum.NotApplicableOrientation
        Public ReadOnly Property ConnectionValues As New ConnectionValues

    End Class

    ''' <summary>The database that the report reads.</summary>
    Public Class ConnectionValues
        Public Property Server As String = ""
        Public Property Database As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
    End Class

    Public Class EmailParameters

        Private ReadOnly c_oRecipients As New List(Of String)

        Public Sub ClearAllRecipients()
            c_oRecipients.Clear()
        End Sub

    End Class

End Namespace
