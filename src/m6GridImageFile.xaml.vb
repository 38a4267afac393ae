Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Partial Public Class m6GridImageFile
    Inherits UserControl

#Region "s'ha de definir un tipus de Fitxer a la propietat File"

    Public Shared ReadOnly FileProperty As DependencyProperty = DependencyProperty.RegisterAttached("File", GetType(System.String), GetType(m6GridImageFile), New FrameworkPropertyMetadata(AddressOf FileChangedCallback))
    Public Shared Sub SetFile(element As DependencyObject, value As System.String)
        element.SetValue(FileProperty, value)
    End Sub
    Public Shared Function GetFile(element As DependencyObject) As System.String
        Return CType(element.GetValue(FileProperty), System.String)
    End Function

#End Region

    ''' <summary>
    ''' An empty or null name clears the picture. Only a value starting with "http:" or "https:" in
    ''' any letter case is loaded without a check; any other value must name an existing file, or the
    ''' picture is cleared.
    ''' </summary>
    Private Shared Sub FileChangedCallback(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim obj As m6GridImageFile = CType(sender, m6GridImageFile)
        Dim nom As String = CType(e.NewValue, String)
        If String.IsNullOrEmpty(nom) Then
            obj.pic.Source = Nothing
            Exit Sub
        End If
        Dim img As BitmapImage = New BitmapImage
        If Not (nom.ToLower.StartsWith("http:") OrElse nom.ToLower.StartsWith("https:") OrElse System.IO.File.Exists(nom)) Then
            obj.pic.Source = Nothing
            Exit Sub
        End If
        ' A file name, relative or absolute, is turned into a full path before building the URI.
        Dim uri As New System.Uri(If(nom.ToLower.StartsWith("http:") OrElse nom.ToLower.StartsWith("https:"), nom, System.IO.Path.GetFullPath(nom)))
        With img
            ' UriSource must be set between BeginInit and EndInit; a BitmapImage does not accept
            ' property changes after EndInit.
            .BeginInit()
            .UriSource = uri
            .EndInit()
        End With
        obj.pic.Source = img
    End Sub

End Class
