''' <summary>
''' Turns colour names into WPF colours for Rutinas.
''' </summary>
Friend Class SurroundingClass

    ''' <summary>
    ''' Takes the names WPF knows, such as "Red" or "SteelBlue", and "#AARRGGBB" or "#RRGGBB"
    ''' strings. An unknown name throws FormatException.
    ''' </summary>
    Friend Shared Function FromName(sName As String) As Color
        Return CType(System.Windows.Media.ColorConverter.ConvertFromString(sName), Color)
    End Function

End Class
