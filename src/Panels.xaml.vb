' Code-behind for a header label that stands for a Panel and shows that panel's Texto. Clicking
' the label scrolls the panel into view. If the panel is M6Enabled, the click also expands it when
' it is collapsed and moves focus to the first visible, focusable m6Text, m6Check or m6CheckList
' it finds. The Panel property must be set before any click, because the handler reads _Panel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
''' <summary>
''' Interaction logic for PanelS.xaml
''' </summary>
Public Class PanelS
    Private _Panel As Panel = Nothing
    Public Property Panel As Panel
        Get
            Return _Panel
        End Get
        Set(ByVal Value As Panel)
            _Panel = Value
            ' The label text is copied only when Label is not -1; otherwise the label keeps its
            ' current content.
            If _Panel.Label <> -1 Then lbl.Content = _Panel.Texto
        End Set
    End Property
    Public Sub New()


        InitializeComponent()


    End Sub

    Private Sub lbl_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lbl.MouseLeftButtonUp

        _Panel.BringIntoView(New Rect(0.0, 0.0, 300.0, 300.0))
        If _Panel.M6Enabled Then
            If Not _Panel.IsExpanded Then
                _Panel.Expandir()
            End If

            ' Each child of pan is cast to StackPanel, so any other child type throws
            ' InvalidCastException.
            For Each l As StackPanel In _Panel.pan.Children

                For Each u As UIElement In l.Children
                    If u.Focusable And u.IsVisible Then
                        If TypeOf u Is m6Text Or TypeOf u Is m6Check Or TypeOf u Is m6CheckList Then
                            u.Focus()
                            DirectCast(u, Control).BringIntoView()
                            ' Returning here means only the first matching control gets focus.
                            Return
                        End If

                    End If


                Next


            Next

        End If


    End Sub


End Class
