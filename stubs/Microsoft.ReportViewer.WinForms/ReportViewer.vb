' Stand-in for Microsoft.ReportViewer.WinForms (Microsoft.Reporting.WinForms): a plain control that holds its local and server
' report settings; it processes, shows and renders no report.
Imports System.Collections.ObjectModel
Imports System.IO

Namespace Microsoft.Reporting.WinForms
    Public Class ReportViewer
        Inherits System.Windows.Forms.Control

        Public Property BorderStyle As System.Windows.Forms.BorderStyle
        Public Property ProcessingMode As ProcessingMode
        Public Property ZoomMode As ZoomMode
        Public Property ZoomPercent As Integer
        Public ReadOnly Property LocalReport As New LocalReport
        Public ReadOnly Property ServerReport As New ServerReport

        ''' <summary>Back to the initial state: new, empty local and server reports and local processing.</summary>
        Public Sub Reset()
            _LocalReport = New LocalReport
            _ServerReport = New ServerReport
            ProcessingMode = ProcessingMode.Local
        End Sub

        ''' <summary>Processes and shows the report; the stand-in shows none, so nothing happens.</summary>
        Public Sub RefreshReport()
        End Sub

        ''' <summary>Switches between normal and print layout; the stand-in shows no report, so nothing changes.</summary>
        Public Sub SetDisplayMode(mode As DisplayMode)
        End Sub
    End Class

    Public Class LocalReport
        Public ReadOnly Property DataSources As New Collection(Of ReportDataSource)
        Public Property EnableExternalImages As Boolean

        ''' <summary>Takes the report definition; the stand-in has no processor to read it, so nothing happens.</summary>
        Public Sub LoadReportDefinition(report As TextReader)
        End Sub
    End Class

    Public Class ServerReport
        Public Property ReportServerUrl As Uri
        Public Property ReportPath As String

        ''' <summary>The data sources the server names for the report; the stand-in reaches no server, so there are none.</summary>
        Public Function GetDataSources() As Collection(Of ReportDataSourceInfo)
            Return New Collection(Of ReportDataSourceInfo)
        End Function

        ''' <summary>Sends the credentials to the report server; the stand-in reaches no server, so nothing happens.</summary>
        Public Sub SetDataSourceCredentials(credentials As IEnumerable(Of DataSourceCredentials))
        End Sub

        ''' <summary>Sends the parameter values to the report server; the stand-in reaches no server, so nothing happens.</summary>
        Public Sub SetParameters(parameters As IEnumerable(Of ReportParameter))
        End Sub

        ''' <summary>Renders the report on the report server; the stand-in reaches no server, so it refuses.</summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            Throw New NotSupportedException("The ReportViewer stand-in reaches no report server.")
        End Function
    End Class

    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ReportDataSourceInfo
        Public Property Name As String
    End Class

    Public Class DataSourceCredentials
        Public Property Name As String
        Public Property UserId As String
        Public Property Password As String
    End Class

    Public Class ReportParameter
        Private ReadOnly _Name As String
        Private ReadOnly _Value As String
        Private ReadOnly _Visible As Boolean
        Public Sub New(name As String, value As String, visible As Boolean)
            _Name = name
            _Value = value
            _Visible = visible
        End Sub
    End Class

    Public Class Warning
    End Class

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Enum DisplayMode
        Normal
    End Enum

    Public Enum ZoomMode
        Percent
    End Enum
End Namespace
