Option Strict Off
Option Explicit On

Imports System
Imports System.Windows
Imports System.Windows.Media.Imaging

Imports DevExpress.Xpf.Core
Imports DevExpress.Mvvm


''' <summary>
''' Forwards the two events of m6Mapa as this form's own Mapa_Click and Mapa_Favorito events, so
''' outside code subscribes to the form rather than the map, with every other argument passed
''' through in the same order.
''' </summary>
Public Class frmMenú

    ''' <summary>
    ''' Both events are relayed from m6Mapa with this form as sender, not the map.
    ''' </summary>
    Public Event Mapa_Click(sender As Object, sPlano As String, sNombre As String, sComentario As String, msImage As BitmapFrame, lRefresh As Boolean, nProcesoWF As Integer)
    Public Event Mapa_Favorito(sender As Object, sNombre As String, sTexto As String, nFavorito As Integer)

    ''' <summary>
    ''' The incoming sender is discarded, so listeners cannot tell which map raised the click.
    ''' </summary>
    Private Sub m6Mapa_m6Mapa_Click(sender As Object, sPlano As String, sNombre As String, sComentario As String, msImage As BitmapFrame, lRefresh As Boolean, nProcesoWF As Integer) Handles m6Mapa.m6Mapa_Click
        RaiseEvent Mapa_Click(Me, sPlano, sNombre, sComentario, msImage, lRefresh, nProcesoWF)
    End Sub

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so an unhandled favourite is silently
    ''' dropped.
    ''' </summary>
    Private Sub m6Mapa_m6Mapa_Favorito(sender As Object, sNombre As String, sTexto As String, nFavorito As Integer) Handles m6Mapa.m6Mapa_Favorito
        RaiseEvent Mapa_Favorito(Me, sNombre, sTexto, nFavorito)
    End Sub
End Class
