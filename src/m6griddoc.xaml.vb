' Shows an icon for a document through an attached string property. TipoDoc classifies the string
' as an eDocumentos kind. The change callback then copies the Source of the preset image for that
' kind into pic, so the icons themselves live in the control's markup.
Imports System.Windows

Public Class m6GridDoc

    Public Shared ReadOnly DocProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Doc", GetType(String), GetType(m6GridDoc),
      New FrameworkPropertyMetadata(AddressOf DocChangedCallback))

    Public Shared Sub SetDoc(ByVal element As DependencyObject, ByVal value As String)
        element.SetValue(DocProperty, value)
    End Sub

    ''' <summary>
    ''' Returns the classified kind as an Integer, not the stored string, so SetDoc and GetDoc do
    ''' not round-trip.
    ''' </summary>
    Public Shared Function GetDoc(ByVal element As DependencyObject) As Integer
        Return CInt(TipoDoc(CStr(element.GetValue(DocProperty))))
    End Function

    Private Shared Sub DocChangedCallback(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As m6GridDoc = CType(sender, m6GridDoc)
        ' Each case reuses an existing image's Source instead of loading a file.
        Select Case TipoDoc(CType(e.NewValue, String))
            Case eDocumentos.Acrobat
                c.pic.Source = c.picAcrobat.Source
            Case eDocumentos.Excel
                c.pic.Source = c.picExcel.Source
            Case eDocumentos.Htm
                c.pic.Source = c.picIE.Source
            Case eDocumentos.Imágen
                c.pic.Source = c.picImagen.Source
            ' Ninguno empties pic, so no icon is shown.
            Case eDocumentos.Ninguno
                c.pic.Source = Nothing
            Case eDocumentos.Outlook
                c.pic.Source = c.picOutlook.Source
            Case eDocumentos.PowerPoint
                c.pic.Source = c.picPowerPoint.Source
            Case eDocumentos.Texto
                c.pic.Source = c.picTexto.Source
            Case eDocumentos.Video
                c.pic.Source = c.picVideo.Source
            Case eDocumentos.Visio
                c.pic.Source = c.picVisio.Source
            Case eDocumentos.Word
                c.pic.Source = c.picWord.Source
            Case eDocumentos.Rar
                c.pic.Source = c.picRar.Source
            Case eDocumentos.OOWritter
                c.pic.Source = c.picOOWritter.Source
            Case eDocumentos.OOCalc
                c.pic.Source = c.picOOCalc.Source
            Case eDocumentos.OOImpressD
                c.pic.Source = c.picOOImpressD.Source
            Case eDocumentos.OOImpressP
                c.pic.Source = c.picOOImpressP.Source
            ' A kind not listed in these cases leaves pic showing its previous icon.
            Case eDocumentos.Zip
                c.pic.Source = c.picZip.Source
        End Select

    End Sub

End Class
