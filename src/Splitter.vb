' Plain holder tying an Integer Form value to a vertical and a horizontal GridSplitter, plus Cols
' and Rows counts. No logic runs in the setters, so the splitters start as Nothing and the numbers
' at 0 until a caller assigns them.
Imports System.Windows.Controls


Public Class Splitter
  Private _Form As Integer = 0
  Public Property Form() As Integer
    Get
      Return _Form
    End Get
    Set(ByVal value As Integer)
      _Form = value
    End Set
  End Property
  Private _VSplit As GridSplitter = Nothing
  Public Property VSplit() As GridSplitter
    Get
      Return _VSplit
    End Get
    Set(ByVal value As GridSplitter)
      _VSplit = value
    End Set
  End Property

  Private _HSplit As GridSplitter = Nothing
  Public Property HSplit() As GridSplitter
    Get
      Return _HSplit
    End Get
    Set(ByVal value As GridSplitter)
      _HSplit = value
    End Set
  End Property

  Private _Cols As Integer = 0
  Public Property Cols() As Integer
    Get
      Return _Cols
    End Get
    Set(ByVal value As Integer)
      _Cols = value
    End Set
  End Property

  Private _Rows As Integer = 0
  Public Property Rows() As Integer
    Get
      Return _Rows
    End Get
    Set(ByVal value As Integer)
      _Rows = value
    End Set
  End Property
End Class
