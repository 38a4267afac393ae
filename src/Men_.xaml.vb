' Drop-down menu control: a linked Button1 toggles the panel between shown and collapsed and
' switches the button's Tipo between "Up" and "Down". The list holds ItemMenú entries; choosing
' one while the panel is visible, or calling PerformClick, raises Click with that item's Key,
' SubKey and title values. Adding or setting a default item first clears the flag on every other
' item, and Defecto and PerformClick() both act on the first flagged item. Abrir and Cerrar call
' the toggle handler only when the state differs.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class Menú
    Public Delegate Sub ClickEventHandler(ByVal sender As Object, ByVal sKey As String, ByVal nSubKey As Integer, ByVal sTítulo As String, ByVal nTítulo As Integer)

    Public Event Click As ClickEventHandler

    Public ReadOnly Property Abierto As Boolean
        Get
            Return _Abierto
        End Get
    End Property

    ''' <summary>
    ''' Because _Button is declared WithEvents, assigning a new button detaches the handler from the
    ''' old one and attaches it to the new one's Button1_Click.
    ''' </summary>
    Public Property Button As Button1
        Get
            Return _Button
        End Get
        Set(value As Button1)
            _Button = value
        End Set
    End Property

    Public ReadOnly Property Items As ItemCollection
        Get
            Return lst.Items
        End Get
    End Property

    ''' <summary>
    ''' Only the toggle handler changes this flag, and it changes Visibility at the same time.
    ''' </summary>
    Private _Abierto As Boolean = False

    Private WithEvents _Button As Button1

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The sender is never read, which is why Abrir and Cerrar can pass Nothing.
    ''' </summary>
    Private Sub _Button_Button1_Click(sender As Object) Handles _Button.Button1_Click
        _Abierto = Not _Abierto
        If _Abierto Then
            Visibility = Visibility.Visible
            _Button.Tipo = "Up"
        Else
            Visibility = Visibility.Collapsed
            _Button.Tipo = "Down"
        End If
    End Sub

    Private Sub lst_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lst.SelectionChanged
        Dim lti As ItemMenú
        ' The Visibility test stops a selection change made while the panel is collapsed from
        ' raising Click.
        If IsNothing(lst.SelectedItem) = False And Visibility = Visibility.Visible Then
            lti = lst.SelectedItem
            RaiseEvent Click(Me, lti.Key, lti.SubKey, lti.TítuloS, lti.TítuloN)
            ' Blocks the calling thread for 100 ms after the Click handlers have returned.
            Thread.Sleep(100)
        End If
    End Sub

    Public Sub Abrir()
        If _Abierto = False Then _Button_Button1_Click(Nothing)
    End Sub

    Public Sub AddItem(ByVal sTexto As String, ByVal sKey As String, ByVal msImagen As MemoryStream, Optional ByVal lDefecto As Boolean = False, Optional ByVal nSubKey As Integer = 0, Optional ByVal lMark As Boolean = False)
        Dim li As New ItemMenú

        ' Clearing the flag before adding keeps at most one item marked as default.
        If lDefecto = True Then NoDefecto()
        With li
            .Texto = sTexto
            .Key = sKey
            .SubKey = nSubKey
            .TítuloS = ""
            .TítuloN = 0
            .Defecto = lDefecto
            .Mark = lMark
            ' A Nothing stream leaves the item without an image; otherwise the bitmap is decoded
            ' from the stream.
            If IsNothing(msImagen) Then .Imagen = Nothing Else .Imagen = BitmapFrame.Create(msImagen)
        End With
        lst.Items.Add(li)
    End Sub

    ''' <summary>
    ''' This overload fills both title fields but never sets Mark.
    ''' </summary>
    Public Sub AddItem(ByVal sTexto As String, ByVal sKey As String, ByVal lDefecto As Boolean, ByVal nSubKey As Integer, ByVal sTítulo As String, ByVal nTítulo As Integer, ByVal msImagen As MemoryStream)
        Dim li As New ItemMenú

        If lDefecto = True Then NoDefecto()
        With li
            .Texto = sTexto
            .Key = sKey
            .SubKey = nSubKey
            .TítuloS = sTítulo
            .TítuloN = nTítulo
            .Defecto = lDefecto
            If IsNothing(msImagen) Then .Imagen = Nothing Else .Imagen = BitmapFrame.Create(msImagen)
        End With
        lst.Items.Add(li)
    End Sub

    ''' <summary>
    ''' This overload leaves the item with no image, SubKey 0 and no default flag.
    ''' </summary>
    Public Sub AddItem(ByVal sTexto As String, ByVal sKey As String)
        Dim li As New ItemMenú With {.Texto = sTexto, .Key = sKey, .TítuloS = "", .TítuloN = 0, .Defecto = False}
        lst.Items.Add(li)
    End Sub

    Public Sub Cerrar()
        If _Abierto = True Then _Button_Button1_Click(Nothing)
    End Sub

    Public Sub ClearItems()
        lst.Items.Clear()
    End Sub

    ''' <summary>
    ''' Returns the first item whose Defecto is True, or Nothing if no item is flagged.
    ''' </summary>
    Public Function Defecto() As ItemMenú
        Dim li As ItemMenú = Nothing

        For Each item As ItemMenú In lst.Items
            If item.Defecto Then
                li = item
                Exit For
            End If
        Next

        Return li
    End Function

    Public Sub MakePanel()
        ' Both resources must hold Color values for these casts to succeed.
        pan.Background = New SolidColorBrush(CType(Application.Current.Resources("Back1"), Color))
        lst.Foreground = New SolidColorBrush(CType(Application.Current.Resources("Back4"), Color))
    End Sub

    Private Sub NoDefecto()
        For Each item As ItemMenú In lst.Items
            With item
                If .Defecto Then .Defecto = False
            End With
        Next
    End Sub

    Public Sub PerformClick()
        For Each item As ItemMenú In lst.Items
            With item
                If .Defecto Then
                    RaiseEvent Click(Me, .Key, .SubKey, .TítuloS, .TítuloN)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Indexes from 0 to Count - 1 raise Click whether or not the panel is open or the item is the
    ''' default. Any other index does nothing.
    ''' </summary>
    Public Sub PerformClick(ByVal nItem As Integer)
        If nItem >= 0 And nItem < lst.Items.Count Then
            With DirectCast(lst.Items(nItem), ItemMenú)
                RaiseEvent Click(Me, .Key, .SubKey, .TítuloS, .TítuloN)
            End With
        End If
    End Sub

    Public Function SetDefecto(ByVal nItem As Integer) As String
        Dim sKey As String = ""

        ' For an index in the accepted range, the item becomes the only default and its Key is
        ' returned. Otherwise "" is returned and no flag changes.
        If nItem > 0 And nItem < lst.Items.Count Then
            With DirectCast(lst.Items(nItem), ItemMenú)
                NoDefecto()
                .Defecto = True
                sKey = .Key
            End With
        End If

        Return sKey
    End Function

    Public Sub Visible(ByVal nItem As Integer, ByVal lVisible As Boolean)
        If nItem >= 0 And nItem < lst.Items.Count Then
            With DirectCast(lst.Items(nItem), ItemMenú)
                ' IIf returns Object, which is converted back to Visibility. For example,
                ' Visible(2, False) collapses the third item.
                .Visibility = IIf(lVisible, Visibility.Visible, Visibility.Collapsed)
            End With
        End If
    End Sub
End Class
