' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine): a report document that holds its settings;
' it loads, prints and exports nothing.
Imports System.Collections.ObjectModel
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Inherits System.ComponentModel.Component

        ''' <summary>The stand-in reads no report file, so a document has no connections of its own.</summary>
        Public ReadOnly Property DataSourceConnections As New Collection(Of IConnectionInfo)
        ''' <summary>The stand-in reads no report file, so a document has no subreports.</summary>
        Public ReadOnly Property Subreports As New Collection(Of ReportDocument)
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions

        ''' <summary>Opens a report file; the stand-in has no engine to read it, so nothing happens.</summary>
        Public Sub Load(filename As String)
        End Sub

        Public Sub Close()
        End Sub

        ''' <summary>Passes the logon to the report's database; no engine reads it here.</summary>
        Public Sub SetDatabaseLogon(user As String, password As String, server As String, database As String, ignoreCase As Boolean)
        End Sub

        ''' <summary>Passes a parameter value to the report; no engine reads it here.</summary>
        Public Sub SetParameterValue(name As String, val As Object)
        End Sub

        ''' <summary>Sends the report to the printer; the stand-in renders nothing, so nothing is printed.</summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
        End Sub

        ''' <summary>The exported file is the result the caller goes on to read or send; the stand-in cannot render it.</summary>
        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            Throw New NotSupportedException("The Crystal Reports stand-in renders no report: nothing can be exported.")
        End Sub
    End Class

    Public Class DataDefinition
        Public Property RecordSelectionFormula As String
    End Class

    Public Class PrintOptions
        Public Property PaperOrientation As PaperOrientation
        Public Property PaperSize As PaperSize
        Public Property PrinterName As String
    End Class
End Namespace
