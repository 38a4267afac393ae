''' <summary>
''' These functions return fixed status and prompt texts chosen by a language number, where 1
''' selects Spanish and 2 selects Catalan. Each function is a Select Case on that number. Any other
''' value, including 0 or a negative number, falls through to the Spanish text, so a caller always
''' gets a non-empty string.
''' </summary>
Module Mensajes

    'Ponemos los mensajes del sistema en funcion del idioma seleccionado 
    '1 - esp; 2 - cat

    Friend Function M_Con(ByVal nIdioma As Integer) As String

        Select Case nIdioma
            Case 1
                M_Con = "Conectando con la base de datos ..."
            Case 2
                M_Con = "Connectant amb la base de dades ..."
            ' Case Else repeats the Spanish string, so an unlisted code such as 3 still yields the
            ' connecting message instead of Nothing.
            Case Else
                M_Con = "Conectando con la base de datos ..."
        End Select

    End Function

    Friend Function M_Ini(ByVal nIdioma As Integer) As String

        Select Case nIdioma
            Case 1
                M_Ini = "Seleccionar servidor y base de datos"
            Case 2
                M_Ini = "Seleccionar servidor y base de dades"
            Case Else
                M_Ini = "Seleccionar servidor y base de datos"
        End Select

    End Function

    Friend Function M_Reg(ByVal nIdioma As Integer) As String

        Select Case nIdioma
            Case 1
                M_Reg = "Validar datos"
            Case 2
                M_Reg = "Validar dades"
            Case Else
                M_Reg = "Validar datos"
        End Select

    End Function

    Friend Function M_Doc(ByVal nIdioma As Integer) As String

        Select Case nIdioma
            Case 1
                M_Doc = "Pulse una vez cerrado el documento ..."
            Case 2
                M_Doc = "Premer un cop tancat el document ..."
            Case Else
                M_Doc = "Pulse una vez cerrado el documento ..."
        End Select

    End Function

End Module
