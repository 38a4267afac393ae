' Builds grid columns for the maintenance form from the control definitions stored for a linked
' form, and runs the form's load sequence. Two overloads of LlegirControlsGrid read the control
' list for a grid's LinkForm through _m6.Conexión and add one typed column per recognised control
' type, copying name, caption, parameters, size, visibility and enabled state; the card-grid
' overload also handles block columns. Load raises _InLoad, creates the _m6 object that the
' overloads read through, reads controls, lays out panels, picks a starting action or display from
' Tipus, activates the form, and refreshes the panels only after clearing _InLoad.
Imports System.Windows
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports Dralefen.Datos.Datos

Partial Friend Class cFrmMantenimiento
        Inherits cFrm

#Region "Declaraciones"

#End Region

        ''' <summary>
        ''' Fills an m6TGrid with columns in the order LeerFormControls returns the definitions.
        ''' Only m6Text, m6Link, m6Picture and m6Check produce a column; any other Tipo, including
        ''' m6Block, is skipped silently.
        ''' </summary>
        Private Sub LlegirControlsGrid(m6Grid As m6TGrid)
            Dim StrDB As String = ""
            Dim Tipo As String
            Dim StrParam As String
            Dim txt As m6Text
            Dim rel As m6Link
            Dim img As m6Picture
            Dim chk As m6Check
            Dim Descripcions As New List(Of String)
            ' Needs _m6 to be assigned already, which Load does before its reading steps.
            For Each Control In _m6.Conexión.LeerFormControls(m6Grid.LinkForm)
                ' Declared inside the loop, so the caption markers restart empty for every control
                ' and never carry over from the previous one.
                Dim strLabel As String = ""
                Dim strAltaSolo As String = ""
                ' The column name falls back to "_" plus the control ID when there is no database
                ' link. For example, LinkDB "Cod Art$1" gives "CodArtç1", and an empty LinkDB with
                ' ID 12 gives "_12".
                StrDB = IIf(String.IsNullOrEmpty(Control.LinkDB), "_" & Control.ID, Control.LinkDB)
                StrDB = StrDB.Replace("$"c, "ç"c).Replace(" ", "")  '5.0.301
                Tipo = Control.Tipo
                ' Params always begins with the type, and any stored parameters follow after a "·"
                ' separator. For example, Tipo "m6Text" with Parametros "x·y" gives "m6Text·x·y",
                ' and with no parameters it is just "m6Text".
                StrParam = If(String.IsNullOrEmpty(Control.Parametros), Tipo, Tipo & "·" & Control.Parametros)

                Select Case Tipo
                    '...................................................
                    '...... Lectura datos a CAMPOS
                    '...................................................
                    Case "m6Text"

                        txt = New m6Text : m6Grid.Columns.Add(txt)
                        With txt
                            ' Codigo is tested after Obligatorio, so a field that is both ends up
                            ' with the " #" suffix rather than " *".
                            If Control.Obligatorio Then strLabel = " *"
                            If Control.Codigo Then strLabel = " #"
                            If Control.SoloAlta Then strAltaSolo = "# "

                            .Name = StrDB
                            ' GridColumnDesc is passed every caption already assigned in this
                            ' grid. The result is added to that list straight away so that later
                            ' columns see it.
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)
                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Tamaño = Control.Tamano
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .Código = Control.Codigo
                            .VarSet = Control.VarSet
                            .Defecto = Control.Defecto
                        End With

                    ' No marker is set in this branch, so a link column's caption is the bare
                    ' label.
                    Case "m6Link"
                        rel = New m6Link : m6Grid.Columns.Add(rel)
                        With rel
                            .Name = StrDB

                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)

                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                        End With

                    Case "m6Picture"
                        img = New m6Picture : m6Grid.Columns.Add(img)
                        With img
                            If Control.SoloAlta Then strAltaSolo = "# "
                            .Name = StrDB
                            ' Picture captions can carry the "# " prefix but never the " *" or "
                            ' #" suffix.
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label, Descripcions)
                            Descripcions.Add(.Descripción)
                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Tamaño = Control.Tamano
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .VarSet = Control.VarSet
                        End With

                    Case "m6Check"
                        chk = New m6Check : m6Grid.Columns.Add(chk)
                        With chk
                            If Control.SoloAlta Then strAltaSolo = "# "
                            .Name = StrDB
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)

                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .VarSet = Control.VarSet
                            .Defecto = Control.Defecto
                        End With

                End Select

            Next

        End Sub

        ''' <summary>
        ''' Same column building as the m6TGrid overload, but for a card grid, with an extra m6Block
        ''' case. The unhandled-type rule still holds: unknown types add nothing.
        ''' </summary>
        Private Sub LlegirControlsGrid(m6Grid As m6Grid2Card)
            Dim StrDB As String = ""
            Dim Tipo As String
            Dim StrParam As String
            Dim txt As m6Text
            Dim rel As m6Link
            Dim img As m6Picture
            Dim chk As m6Check
            Dim Descripcions As New List(Of String)
            For Each Control In _m6.Conexión.LeerFormControls(m6Grid.LinkForm)
                Dim strLabel As String = ""
                Dim strAltaSolo As String = ""

                StrDB = IIf(String.IsNullOrEmpty(Control.LinkDB), "_" & Control.ID, Control.LinkDB)
                StrDB = StrDB.Replace("$"c, "ç"c).Replace(" ", "")  '5.0.301
                Tipo = Control.Tipo
                StrParam = If(String.IsNullOrEmpty(Control.Parametros), Tipo, Tipo & "·" & Control.Parametros)

                Select Case Tipo
                    '...................................................
                    '...... Lectura datos a CAMPOS
                    '...................................................
                    Case "m6Block"
                        ' The block column takes the name and link. Its caption and settings go on
                        ' the m6Text it exposes as blok.m6Text.
                        Dim blok As New m6Block With {
                             .LinkDB = Control.LinkDB,
                             .Name = StrDB}
                        m6Grid.Columns.Add(blok)

                        Dim tit As m6Text
                        tit = blok.m6Text
                        With tit
                            If Control.Obligatorio Then strLabel = " *"
                            If Control.Codigo Then strLabel = " #"
                            If Control.SoloAlta Then strAltaSolo = "# "
                            ' The block keeps the full parameter string, while its inner text gets
                            ' only a reduced one below.
                            blok.Params = StrParam
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)
                            'CAMBIAMOS EL TIT.PARAMS A UNA M6TEXT YA QUE SE HA CAMBIADO LA CABECERA LA COLUMNA DONDEPUEDE ESTAR LA IMG AHORA ESTÁ EN UN M6PICTURE
                            .Params = "m6Text·" & StrParam.Split("·").ElementAtOrDefault(6)
                            .LinkDB = Control.LinkDB
                            .Tamaño = Control.Tamano
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .Código = Control.Codigo
                            .VarSet = Control.VarSet
                        End With

                    Case "m6Text"
                        txt = New m6Text : m6Grid.Columns.Add(txt)
                        With txt
                            If Control.Obligatorio Then strLabel = " *"
                            If Control.Codigo Then strLabel = " #"
                            If Control.SoloAlta Then strAltaSolo = "# "
                            .Name = StrDB

                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)

                            Descripcions.Add(.Descripción)
                            .Params = StrParam

                            .LinkDB = Control.LinkDB
                            .Tamaño = Control.Tamano
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .Código = Control.Codigo
                            .VarSet = Control.VarSet
                            .Defecto = Control.Defecto
                        End With

                    ' As in the other overload, links get no caption markers.
                    Case "m6Link"
                        rel = New m6Link : m6Grid.Columns.Add(rel)
                        With rel
                            .Name = StrDB
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)
                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                        End With

                    Case "m6Picture"
                        img = New m6Picture : m6Grid.Columns.Add(img)
                        With img
                            If Control.SoloAlta Then strAltaSolo = "# "
                            .Name = StrDB
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label, Descripcions)
                            Descripcions.Add(.Descripción)
                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Tamaño = Control.Tamano
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .VarSet = Control.VarSet
                        End With

                    Case "m6Check"
                        chk = New m6Check : m6Grid.Columns.Add(chk)
                        With chk
                            If Control.SoloAlta Then strAltaSolo = "# "
                            .Name = StrDB
                            .Descripción = GridColumnDesc(strAltaSolo & Control.Label & strLabel, Descripcions)
                            Descripcions.Add(.Descripción)
                            .Params = StrParam
                            .LinkDB = Control.LinkDB
                            .Visibility = IIf(Control.Visible, Visibility.Visible, Visibility.Collapsed)
                            .M6Enabled = Control.Enabled
                            .VarSet = Control.VarSet
                            .Defecto = Control.Defecto
                        End With

                End Select

            Next


        End Sub

        ''' <summary>
        ''' Runs the form start-up in a fixed order. _m6 must exist before controls are read, panels
        ''' are laid out after reading, and the starting action or display comes after both.
        ''' </summary>
        Protected Overrides Sub Load()
            ' Stays True through every step up to Activar, so code run during start-up can tell it
            ' is inside Load.
            _InLoad = True
            ' Keeps a typed reference to the form so its Multiform, panTitle and lbl members can
            ' be reached below.
            _frm = CType(frm, frmMantenimiento)
            _m6 = New Mantenimiento(Connexió)
            ' Sets the global login result to "0" every time the form loads.
            _m6.Conexión.M6Global.VariableSet("m6LoginResult", "0")

            ' The title panel and caption are only shown when a Multiform is present; otherwise
            ' panTitle is left as it was.
            If Not IsNothing(Multiform) Then
                _frm.Multiform = Multiform
                _frm.panTitle.Visibility = Visibility.Visible 'Mostrem el label amb el nom del form.
                _frm.lbl.Content = Connexió.DatosForm.Form.Titulo  '5.0.741

            End If

            LlegirControls()

            Panels()

            ' Tipus "M", "P" and "L" all start with the "M6LNK" action. "W" and any other value
            ' call Mostrar with an empty argument instead.
            Select Case Tipus
                Case "M"c : Acció("M6LNK")
                Case "P"c : Acció("M6LNK")
                Case "L"c : Acció("M6LNK")
                ' Only "W" also switches the form state to Llegir after displaying.
                Case "W"c : Mostrar("")
                    EstatForm = cFrm.eEstatForm.Llegir

                Case Else
                    Mostrar("")
            End Select

            Activar()
            ' Cleared before ActualitzarPanels, so that refresh runs as a normal, non-loading
            ' update.
            _InLoad = False
            ActualitzarPanels()
        End Sub
    End Class
