' Drives a menu form built on an icon map. Load configures the map, then Mostrar fills it either
' with the profile's top-level menu headings or with the user's saved favourites, laid out in
' columns of 128-pixel tiles. Clicking a heading redraws the map with that heading's options plus
' a back icon. Clicking an option or a favourite opens it through Mdi.Opció. Favourites are
' profile entries named "Menú:…", saved or deleted through M6Global and mirrored in
' DatosPerfil.Entornos.
Imports Dralefen.Datos

Friend Class cFrmMenú
    Inherits cFrm

    Private WithEvents _frm As frmMenú
    ''' <summary>
    ''' Set by every map click and cleared by the next SizeChanged, so that one resize does not
    ''' rebuild the map.
    ''' </summary>
    Private lIn As Boolean = False
    Private _Favoritos As Boolean = False
    ''' <summary>
    ''' Read by Mostrar and the click handler on each call, so a change only shows after the next
    ''' Mostrar.
    ''' </summary>
    Friend Property Favoritos As Boolean
        Get
            Return _Favoritos
        End Get
        Set(value As Boolean)
            _Favoritos = value
        End Set
    End Property
    Private ReadOnly Property DatosForm As Datos.Datos.DatosForm
        Get
            Return Connexió.DatosForm
        End Get
    End Property
    Private ReadOnly Property M6Global As m6Global
        Get
            Return Connexió.M6Global
        End Get
    End Property
    Private Sub ofrm_Mapa_Click(sender As Object, sPlano As String, sNombre As String, sComentario As String, msImage As Windows.Media.Imaging.BitmapFrame, lRefresh As Boolean, nProcesoWF As Integer) Handles _frm.Mapa_Click
        Dim lActiva As Boolean

        lIn = True

        If _Favoritos Then
            'Favoritos
            lActiva = True

            ' The icon name is a type letter followed by a form number, e.g. "F12" gives 'F' and
            ' 12; a non-numeric tail makes CInt throw.
            Call Mdi.Opció(sNombre.ToCharArray()(0), CInt(sNombre.Substring(1)), lActiva, "", nProcesoWF, DatosForm.Form.Titulo, DatosForm.Form.TituloPerfil)

        Else
            'Menú

            If sPlano = M6Global.m6Perfil Then
                Dim y As Integer = 10
                Dim x As Integer = 10

                With DatosForm.Form
                    .Titulo = sComentario
                    .TituloPerfil = CInt(sNombre)
                End With

                With _frm.m6Mapa
                    .Restablecer(sNombre)
                    ' Back icon named "0". The map is now on plane sNombre, so clicking it reaches
                    ' the sNombre = "0" branch, which redraws the top level.
                    .AddIcon(New Point(x, y), msImage, 128, "0", "«")

                    y += 128 + 10

                    For Each xOp In DatosForm.Opciones
                        ' Only children of this ID that open a form; And does not short-circuit,
                        ' so OpcioVisible runs for every option.
                        If xOp.ID = CInt(sNombre) And xOp.Form > 0 And OpcioVisible(xOp.VarVisible) Then
                            'Control del icon amarillo·Modificación visual segun Favoritos
                            Dim nVisual As Integer = 1
                            ' Style 2 marks an option already saved as a favourite.
                            If M6Global.DatosPerfil.Entornos.Where(Function(ent) ent.Form = xOp.Form And ent.Nombre.StartsWith("Menú:")).Count > 0 Then nVisual = 2

                            If IsNothing(xOp.Imagen) Then
                                .AddIcon(New Point(x, y), 128, xOp.TipoForm & xOp.Form.ToString, DescripciónOpción(xOp.Descripcion), xOp.ProcesoWF, nVisual)
                            Else
                                .AddIcon(New Point(x, y), 128, xOp.TipoForm & xOp.Form.ToString, DescripciónOpción(xOp.Descripcion), xOp.ProcesoWF, New System.IO.MemoryStream(xOp.Imagen), nVisual)
                            End If

                            y += 128 + 10

                            ' Column wrap: with ActualHeight 600, y reaches 562 after the fourth
                            ' icon, and 562 + 128 > 600, so y returns to 10 and x moves right by
                            ' 148.
                            If y + 128 > _frm.m6Mapa.ActualHeight Then
                                y = 10
                                x += 128 + 10 + 10
                            End If

                        End If
                    Next

                    .Mostrar()
                End With

                Show(False)
            Else
                'Accés a altres plànols
                If sNombre = "0" Then
                    Call Mostrar()
                    Call Show(False)
                Else
                    'Accés a la opció del fill, no hi ha mes de 2 nivells de menú!
                    lActiva = True

                    Call Mdi.Opció(sNombre.ToCharArray()(0), CInt(sNombre.Substring(1)), lActiva, "", nProcesoWF, DatosForm.Form.Titulo, DatosForm.Form.TituloPerfil)

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' nFavorito 1 means the icon is already a favourite and is removed; any other value adds it.
    ''' </summary>
    Private Sub ofrm_Mapa_Favorito(sender As Object, sNombre As String, sTexto As String, nFavorito As Integer) Handles _frm.Mapa_Favorito

        If nFavorito = 1 Then
            ' Matches the first entry for this option whatever parent ID follows the "·".
            Dim ln = M6Global.DatosPerfil.Entornos.Where(Function(y) y.Nombre.StartsWith("Menú:" & sNombre & "·")).ElementAtOrDefault(0)

            ' The in-memory list changes only after the stored profile entry is deleted.
            If ln IsNot Nothing AndAlso M6Global.BorrarPerfilOpcionesUsuario(ln.Form, ln.Nombre) Then
                M6Global.DatosPerfil.Entornos.Remove(ln)

                ' The favourites button is disabled once no "Menú:" entries remain.
                Mdi.btnFavorito.IsEnabled = M6Global.DatosPerfil.Entornos.Where(Function(y) y.Nombre.StartsWith("Menú:")).Count > 0
            End If

        Else
            Dim ln As New Datos.Datos.Entorno

            ' Mostrar later turns the " · " separator into a line break for the favourite's
            ' caption.
            ln.Filtro = DatosForm.Form.Titulo & " · " & sTexto
            ln.Form = CInt(sNombre.Substring(1))
            ' E.g. "Menú:F12·3", where 3 is the parent heading ID; Mostrar takes "F12" back out of
            ' it.
            ln.Nombre = "Menú:" & sNombre & "·" & DatosForm.Form.TituloPerfil

            If M6Global.GrabarPerfilOpcionesUsuario(ln.Form, ln.Nombre, ln.Filtro) Then
                M6Global.DatosPerfil.Entornos.Add(ln)

                Mdi.btnFavorito.IsEnabled = True
            End If
        End If

    End Sub
    Private Sub ofrm_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles _frm.SizeChanged

        If lIn Then
            lIn = False
        Else
            Call Mostrar()
        End If

    End Sub
    Friend Overrides Sub Acció(s As String)

    End Sub
    Protected Overrides Sub ActivarFrm()

        ' Clears the link variables each time this form becomes active.
        Call VariableSetGlobal("m6ControlLink", "")
        Call VariablesLinkReset()
        Call Mdi.IsWindow(False)

    End Sub
    Friend Overrides Function CanCloseFrm() As Boolean

        Return True

    End Function
    Friend Overrides Function Close() As Boolean

        GC.SuppressFinalize(_frm.m6Mapa)
        GC.Collect()

        frm = Nothing
        _frm = Nothing

        Return True

    End Function
    Friend Overrides Sub DesactivarFrm()

    End Sub
    ''' <summary>
    ''' "/x Clientes" becomes "Clientes"; with no space IndexOf gives -1, so the whole string, slash
    ''' included, comes back.
    ''' </summary>
    Private Function DescripciónOpción(sDescripción As String) As String

        If sDescripción.StartsWith("/") Then
            Return sDescripción.Substring(sDescripción.IndexOf(" "c) + 1)
        Else
            Return sDescripción
        End If

    End Function
    Friend Overrides Sub EstatWF(Optional lActAcceso As Boolean = True)

    End Sub
    Protected Overrides Sub Load()

        ' The map must be configured before Mostrar fills it.
        _frm = frm

        Call LlegirControls()
        Call Activar()
        Call Mostrar()

    End Sub
    Private Sub LlegirControls()

        With _frm.m6Mapa
            .Params = "m6Mapa····················"
            .AutoMenú = True
            .Descripción = M6Global.DescripcionPerfil

            .Editable = False

            .ImagenFondo(M6Global.m6Perfil, M6Global.ImagenPerfil)
        End With

    End Sub
    ''' <summary>
    ''' Here x holds the vertical position and y the horizontal one, as Point(y, x) shows; the wrap
    ''' rule matches the one in the click handler.
    ''' </summary>
    Private Sub Mostrar()
        Dim x As Integer = 10
        Dim y As Integer = 10

        With DatosForm.Form
            .Tipo = " "
            ' TituloPerfil 0 marks the top level; the click handler sets it to the heading ID.
            .Titulo = IIf(_Favoritos, Mdi.btnFavorito.Texto, M6Global.DescripcionPerfil)
            .TituloPerfil = 0
        End With

        With _frm.m6Mapa
            .Restablecer(M6Global.m6Perfil)

            If _Favoritos Then
                If Not IsNothing(M6Global.DatosPerfil) Then
                    For Each y2 In M6Global.DatosPerfil.Entornos.Where(Function(ent) ent.Nombre.StartsWith("Menú:"))
                        Dim ImageBytes As IO.MemoryStream = Nothing

                        ' Favourites carry no image. The key is recovered from the name:
                        ' "Menú:F12·3" splits on "·" to "Menú:F12", and Substring(5) drops "Menú:"
                        ' to leave "F12".
                        .AddIcon(New Point(y, x), ImageBytes, 128, y2.Nombre.Split("·")(0).Substring(5), y2.Filtro.Replace(" · ", Chr(13) & Chr(10)), 0, False)

                        x += 128 + 10

                        If x + 128 > _frm.m6Mapa.ActualHeight Then
                            x = 10
                            y = y + 128 + 10 + 10
                        End If
                    Next
                End If
            Else
                If Not IsNothing(DatosForm.Opciones) Then
                    Dim lHaDeContener As Boolean

                    For Each Y3 In DatosForm.Opciones
                        ' Form = 0 entries are headings; their options share the same ID and have
                        ' a form number.
                        If Y3.Form = 0 And OpcioVisible(Y3.VarVisible) Then
                            Dim MS As IO.MemoryStream = Nothing

                            lHaDeContener = False

                            ' Flags the heading when any of its options has an image.
                            For Each xOp In DatosForm.Opciones.Where(Function(f) f.ID = Y3.ID And f.Form <> 0)
                                If Not IsNothing(xOp.Imagen) Then
                                    lHaDeContener = True
                                    Exit For
                                End If
                            Next

                            If Not IsNothing(Y3.Imagen) Then MS = New System.IO.MemoryStream(Y3.Imagen)

                            .AddIcon(New Point(y, x), MS, 128, Y3.ID, DescripciónOpción(Y3.Descripcion), 0, lHaDeContener)

                            x += 128 + 10

                            If x + 128 > _frm.m6Mapa.ActualHeight Then
                                x = 10
                                y = y + 128 + 10 + 10
                            End If
                        End If
                    Next
                End If
            End If

            .Mostrar()
        End With
    End Sub
    ''' <summary>
    ''' Replays a back click and then a click on heading nIcon, keeping the map hidden while both
    ''' run.
    ''' </summary>
    Friend Sub Mostrar(nIcon As Integer)
        With _frm.m6Mapa
            .Visibility = Windows.Visibility.Hidden
            .PerformClick("0")
            .PerformClick(nIcon.ToString)
            .Visibility = Windows.Visibility.Visible
        End With
    End Sub
    ''' <summary>
    ''' A leading "@" is dropped. The form's variable is checked first, then the global one, and an
    ''' empty value counts as visible. Otherwise the text is converted to Boolean, so "False" hides
    ''' the option and text that is not Boolean throws.
    ''' </summary>
    Private Function OpcioVisible(sVar As String) As Boolean

        If String.IsNullOrEmpty(sVar) Then
            Return True
        Else

            If sVar.StartsWith("@") Then sVar = sVar.Substring(1)

            If String.IsNullOrEmpty(VariableGet(sVar)) Then
                If String.IsNullOrEmpty(M6Global.VariableGet(sVar, False)) Then
                    Return True
                Else
                    Return M6Global.VariableGet(sVar, False)
                End If
            Else
                Return VariableGet(sVar)
            End If
        End If
    End Function
    Friend Overrides Sub Rule(lOn As Boolean)

    End Sub
End Class
