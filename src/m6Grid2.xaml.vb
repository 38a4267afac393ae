' Declares the public surface of a WPF user control built around a DevExpress GridControl. It
' exposes events that consumers handle for grid actions such as double-click, code change,
' refresh, scrolling, layout save/delete/default, print/export and drop. It also exposes
' properties that feed data in: assigning a DataTable or DataSet stores it and immediately
' triggers display through Mostrar or MostrarDS. Any settings those methods read must therefore be
' set before the data is assigned.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Drawing.Printing

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting

Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Printing

Imports DevExpress.Export
Imports DevExpress.Utils
Imports DevExpress.Utils.MVVM
Imports DevExpress.Utils.Spreadsheet

Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Utils.Themes
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports DevExpress.Map.Kml.Model

Imports DevExpress.Xpf.Map
Imports DevExpress.Xpf.Gauges

Imports DevExpress.Mvvm
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.XtraPrinting.Native

#End Region

Partial Public Class m6Grid2
    Inherits System.Windows.Controls.UserControl

#Region "Declaraciones"

    ''' <summary>
    ''' Each event is typed by its own delegate, so a handler's signature must match that delegate;
    ''' consumers attach through Handles or AddHandler.
    ''' </summary>
    Public Event m6Grid_DobleClick As m6Grid_DobleClickEventHandler
    Public Event m6Grid_CódigoChanged As m6Grid_CódigoChangedEventHandler
    Public Event m6Grid_Refresh As m6Grid_RefreshEventHandler
    Public Event m6Grid_ShowText As m6Grid_ShowTextEventHandler
    Public Event m6Grid_KeyDown As m6Grid_KeyDownEventHandler
    Public Event m6Grid_ColChanged As m6Grid_ColChangedEventHandler
    Public Event m6Grid_Scroll As m6Grid_ScrollEventHandler
    Public Event m6Grid_Scrolled As m6Grid_ScrolledEventHandler
    Public Event m6Grid_SaveLayout As m6Grid_SaveLayoutEventHandler
    Public Event m6Grid_DeleteLayout As m6Grid_DeleteLayoutEventHandler
    Public Event m6Grid_DefaultLayout As m6Grid_DefaultLayoutEventHandler
    Public Event m6Grid_PrintExport As m6Grid_PrintExportEventHandler
    Public Event m6Grid_UpdAll As m6Grid_UpdAllEventHandler
    Public Event m6Grid_Drop As m6Grid_DropEventHandler



#Region "Mostrar"

    ''' <summary>
    ''' Declared WithEvents and created along with the control, so Handles clauses can bind its Tick
    ''' event; nothing here starts it.
    ''' </summary>
    Private WithEvents _Tm As New DispatcherTimer
    Private _TextShow As m6Text

#End Region

#Region "Exportar"

#End Region

    ''' <summary>
    ''' Exposed only through the read-only GC property, so only code inside the class can replace
    ''' the grid instance.
    ''' </summary>
    Private _GC As GridControl
    Private _CYV As String

    Public ReadOnly Property GC() As GridControl
        Get
            Return _GC
        End Get
    End Property
    ''' <summary>
    ''' Write-only: callers can set the value but cannot read it back through this property.
    ''' </summary>
    Public WriteOnly Property CYV() As String
        Set(ByVal value As String)
            _CYV = value
        End Set
    End Property
    Public Property FileTxt() As String
        Get
            Return _FileTxt
        End Get
        Set(ByVal value As String)
            _FileTxt = value
        End Set
    End Property

    Public ReadOnly Property CódigoDtg() As String
        Get
            Return _CódigoDtg
        End Get
    End Property

    Public Property Posicionant() As Boolean
        Get
            Return _Posicionant
        End Get
        Set(ByVal value As Boolean)
            _Posicionant = value
        End Set
    End Property

    Private _Table As DataTable
    Public Property Table() As DataTable
        Get
            Return _Table
        End Get
        Set(ByVal value As DataTable)
            ' Assigning Nothing is ignored, keeping the previous table and skipping the redraw.
            ' Any non-null value, even the same instance again, re-runs Mostrar.
            If IsNothing(value) = False Then
                _Table = value
                Mostrar()
            End If
        End Set
    End Property

    Private _DS As DataSet
    Public Property DS() As DataSet
        Get
            Return _DS
        End Get
        Set(ByVal value As DataSet)
            ' Same guard as Table: Nothing leaves _DS unchanged, and every non-null assignment
            ' calls MostrarDS.
            If IsNothing(value) = False Then
                _DS = value
                MostrarDS()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the collection object itself, not a copy, so callers that add or remove items change
    ''' the control's own column list.
    ''' </summary>
    Public ReadOnly Property Columns() As Collection
        Get
            Return _Columns
        End Get
    End Property

    Private _AParams As String()
    Private _Params As String
    Private _ShowToolbar As Boolean
    Private _Conexión As m6ConexiónDB

#End Region

#Region "Controles"


#End Region

End Class
