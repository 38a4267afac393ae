' Keeps a capped list of named values for a chart and folds the overflow into one catch-all entry.
' GraphElement holds a name cut to 12 characters, a value and a color, and GraphCol stores these
' in a 1-based Collection. Once the cap is reached, the smallest element is renamed "(...)" and
' from then on acts as the bucket. Each later Add either replaces the smallest other element and
' moves its value into the bucket, or adds the new value to the bucket. The value totals and the
' two sorts only read the collection.
Imports System.Windows.Media

Module m6GraphElement


    Friend Class GraphElement
        Public Property Nom As String
        Public Property Valor As Single
        Private cDeColor As Color
        Public ReadOnly Property DeColor As Color
            Get
                Return cDeColor
            End Get
        End Property

        Public Sub New(Nom_value As String, Valor_Value As Single)
            ' Names longer than 12 characters keep only their first 12; Nom_value must not be
            ' Nothing because its Length is read first.
            If Nom_value.Length > 12 Then
                Nom = Nom_value.Substring(0, 12)
            Else
                Nom = Nom_value
            End If
            Valor = Valor_Value
            ' Each of the three arguments is Int(250*Rnd())+5, so it falls between 5 and 254.
            cDeColor = ColorFromARGB(Int(250 * Rnd()) + 5, Int(250 * Rnd()) + 5, Int(250 * Rnd()) + 5)
        End Sub
        Public Sub New(Nom_value As String, Valor_Value As Single, cColor_value As Color)
            If Nom_value.Length > 12 Then
                Nom = Nom_value.Substring(0, 12)
            Else
                Nom = Nom_value
            End If
            Valor = Valor_Value
            cDeColor = cColor_value
        End Sub
    End Class

    Friend Class GraphCol
        ''' <summary>
        ''' Name that marks the catch-all element; Menor and Resta recognise it by this exact text,
        ''' so an element added under the name "(...)" is treated the same way.
        ''' </summary>
        Private Const kResta As String = "(...)"
        Private ReadOnly col As New Collection
        ''' <summary>
        ''' Set to True once the cap is hit and an element is renamed to kResta; nothing sets it
        ''' back to False.
        ''' </summary>
        Private lResta As Boolean = False
        ''' <summary>
        ''' Cap on stored elements; zero or a negative value means no cap, because Add checks the
        ''' cap only when it is above zero.
        ''' </summary>
        Private ReadOnly nMaxElementos As Integer
        Default Public ReadOnly Property Item(nItem As Integer) As GraphElement
            Get
                Return col(nItem)
            End Get
        End Property
        Public ReadOnly Property Elementos As Integer
            Get
                Return col.Count
            End Get
        End Property
        ''' <summary>
        ''' Returns 0 for an empty collection; otherwise bPrimer seeds the scan with the first
        ''' value, so values that are all negative still give their true maximum (-3 and -7 give
        ''' -3). MinValue mirrors this with the comparison reversed.
        ''' </summary>
        ReadOnly Property MaxValue As Single
            Get
                MaxValue = 0
                Dim bPrimer As Boolean = True
                For nItem As Integer = 1 To col.Count
                    With col.Item(nItem)
                        If bPrimer Or .Valor > MaxValue Then
                            MaxValue = .Valor
                            bPrimer = False
                        End If
                    End With
                Next
            End Get
        End Property
        ReadOnly Property MinValue As Single
            Get
                MinValue = 0
                Dim bPrimer As Boolean = True
                For nItem As Integer = 1 To col.Count
                    With col.Item(nItem)
                        If bPrimer Or .Valor < MinValue Then
                            MinValue = .Valor
                            bPrimer = False
                        End If
                    End With
                Next
            End Get
        End Property
        ''' <summary>
        ''' Adds only values above zero, so 5, -2 and 3 sum to 8.
        ''' </summary>
        ReadOnly Property SumValue As Double
            Get
                SumValue = 0
                For nItem As Integer = 1 To col.Count
                    With col.Item(nItem)
                        If .Valor > 0 Then SumValue += .Valor
                    End With
                Next
            End Get
        End Property

        Public Sub New(nMaxElementos_Value As Integer)
            nMaxElementos = nMaxElementos_Value
        End Sub

        ''' <summary>
        ''' With a cap of 3 and values A=5, B=2, C=8, adding D=4 finds the collection full, renames
        ''' B to "(...)" keeping its 2, and calls Add again. Menor then skips the bucket and returns
        ''' A=5; 4 is not above 5, so the bucket becomes 6. Adding E=7 next beats A, so the bucket
        ''' grows to 11 and A is rewritten as E with 7.
        ''' </summary>
        Public Sub Add(sNom As String, nValor As Single)
            Dim valMin As GraphElement = Menor()

            If lResta Then
                Dim valResta As GraphElement = Resta()
                If valMin IsNot Nothing AndAlso nValor > valMin.Valor Then
                    ' Nothing has changed since valMin was taken, so Menor returns the same
                    ' element here and this adds its old value before it is overwritten below.
                    valResta.Valor += Menor.Valor
                    valMin.Nom = sNom
                    valMin.Valor = nValor
                Else
                    valResta.Valor += nValor
                End If
            Else
                ' Reaching the cap adds nothing new: the smallest element becomes the bucket with
                ' its value intact, and the recursive call takes the lResta branch.
                If col.Count = nMaxElementos And nMaxElementos > 0 Then
                    lResta = True
                    valMin.Nom = kResta
                    Add(sNom, nValor)
                Else
                    col.Add(New GraphElement(sNom, nValor))
                End If
            End If
        End Sub
        ''' <summary>
        ''' Once lResta is True, cColor goes unused: a replaced element keeps its previous color,
        ''' and the recursive call at the cap goes through the uncolored overload.
        ''' </summary>
        Public Sub Add(sNom As String, nValor As Single, cColor As Color)
            Dim valMin As GraphElement = Menor()

            If lResta Then
                Dim valResta As GraphElement = Resta()
                If valMin IsNot Nothing AndAlso nValor > valMin.Valor Then
                    valResta.Valor += Menor.Valor
                    valMin.Nom = sNom
                    valMin.Valor = nValor
                Else
                    valResta.Valor += nValor
                End If
            Else
                If col.Count = nMaxElementos And nMaxElementos > 0 Then
                    lResta = True
                    valMin.Nom = kResta
                    Add(sNom, nValor)
                Else
                    col.Add(New GraphElement(sNom, nValor, cColor))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the smallest element other than the bucket, or Nothing when there is none
        ''' (empty, or only the bucket is left because the cap is 1). On a tie the earliest element
        ''' wins, because the test is strict.
        ''' </summary>
        Private Function Menor() As GraphElement
            Dim valMin As GraphElement = Nothing
            Dim nMin As Double = 0
            Dim bPrimer As Boolean = True
            For nItem As Integer = 1 To col.Count
                Dim val As GraphElement = col.Item(nItem)
                If val.Nom <> kResta Then
                    If bPrimer Or val.Valor < nMin Then
                        nMin = val.Valor
                        valMin = val
                        bPrimer = False
                    End If
                End If
            Next
            Return valMin
        End Function
        ''' <summary>
        ''' Returns the first element named kResta, or Nothing before the cap has been reached.
        ''' </summary>
        Private Function Resta() As GraphElement
            Resta = Nothing
            For nItem As Integer = 1 To col.Count
                Dim val As GraphElement = col.Item(nItem)
                If val.Nom = kResta Then
                    Return val
                End If
            Next
        End Function

        ''' <summary>
        ''' Runs a selection sort, largest value first, into a new Collection that holds the same
        ''' element references. Equal values keep their stored order, since only a strictly larger
        ''' value replaces the pick.
        ''' </summary>
        Public Function SortValor() As Collection
            Dim colOrigen, colDestino As New Collection
            For i As Integer = 1 To col.Count
                colOrigen.Add(col(i))
            Next
            While colOrigen.Count > 0
                Dim dVal As Double = 0, bPrimer As Boolean = True, nItem As Integer
                For i As Integer = 1 To colOrigen.Count
                    Dim val As GraphElement = colOrigen.Item(i)
                    If bPrimer Or val.Valor > dVal Then
                        dVal = val.Valor
                        nItem = i
                        bPrimer = False
                    End If
                Next
                colDestino.Add(colOrigen(nItem))
                colOrigen.Remove(nItem)
            End While
            Return colDestino
        End Function
        ''' <summary>
        ''' Applies the same selection sort to Nom in ascending order, using VB string comparison.
        ''' </summary>
        Public Function SortNombre() As Collection
            Dim colOrigen, colDestino As New Collection
            For i As Integer = 1 To col.Count
                colOrigen.Add(col(i))
            Next
            While colOrigen.Count > 0
                Dim sNom As String = "", bPrimer As Boolean = True, nItem As Integer
                For i As Integer = 1 To colOrigen.Count
                    Dim val As GraphElement = colOrigen.Item(i)
                    If bPrimer Or val.Nom < sNom Then
                        sNom = val.Nom
                        nItem = i
                        bPrimer = False
                    End If
                Next
                colDestino.Add(colOrigen(nItem))
                colOrigen.Remove(nItem)
            End While
            Return colDestino
        End Function
    End Class

End Module
