' Code-behind for a button that holds an optional image and a text label, and raises its own Click
' event with itself as sender. That event comes from either the inner button or PerformClick.
' IsSelected colours the label red when true and with the Fore1 resource when false.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Interaction logic for RButton.xaml
''' </summary>
Public Class RButton


    Public Event Click(ByVal sender As Object)

    Friend Property IsSelected As Boolean

        Get
            Return _Selected
        End Get
        Set

            _Selected = Value

            If _Selected Then
                lbl.Foreground = New SolidColorBrush(Colors.Red)


            Else
                ' The Fore1 application resource goes into a SolidColorBrush constructor, so it
                ' must hold a Color.
                lbl.Foreground = New SolidColorBrush(Application.Current.Resources("Fore1"))

            End If

        End Set


    End Property
    Public Property Imagen As ImageSource
        Get
            Return pic.Source

        End Get
        Set

            pic.Source = Value
            ' Setting Nothing centres the text and collapses the image; setting an image
            ' left-aligns the text, which overrides any earlier TextoAlign value.
            If IsNothing(Value) Then

                lbl.TextAlignment = TextAlignment.Center
                pic.Visibility = Visibility.Collapsed
            Else
                lbl.TextAlignment = TextAlignment.Left
                pic.Visibility = Visibility.Visible
            End If


        End Set


    End Property

    Public Property Texto As String
        Get
            Return lbl.Text

        End Get
        Set
            lbl.Text = Value

        End Set


    End Property
    ''' <summary>
    ''' This alignment lasts only until Imagen is set again, because that setter resets it.
    ''' </summary>
    Public WriteOnly Property TextoAlign As TextAlignment

        Set(value As TextAlignment)
            lbl.TextAlignment = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' Assigning the field directly skips the IsSelected setter, so the label keeps its
        ' foreground from the XAML.
        _Selected = False

    End Sub
    Private Sub bt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bt.Click
        RaiseEvent Click(Me)

    End Sub


    Private _Selected As Boolean

    Public Sub PerformClick()
        ' Raises the same event as a real click, so handlers cannot tell the two apart.
        RaiseEvent Click(Me)

    End Sub

    Public Sub SetToolTip(ByVal sMsg As String)
        bt.ToolTip = sMsg
    End Sub


End Class
