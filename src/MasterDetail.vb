''' <summary>
''' One detail level of a master-detail grid, read from an m6Divisor control. Its parameters are
''' "·"-separated like those of the other controls, with the control type first, then the index of
''' the master table in the data set, the master column and the detail column of the relation. For
''' example, "m6Divisor·0·ID·IDCab" links column IDCab of the next table to column ID of table 0.
''' A missing field reads as empty, and an empty table index as 0. Nombre and Form come from the
''' control's label and linked form.
''' </summary>
Public Class MasterDetail
    Public Property Nombre As String = ""
    Public Property Form As Integer = 0
    Public ReadOnly Property TableMaster As Integer
    Public ReadOnly Property MasterColumn As String
    Public ReadOnly Property DetailColumn As String

    Public Sub New(ByVal sParams As String)
        ' The padding gives every field an entry when the control has fewer parameters.
        Dim aParams As String() = (sParams & "···").Split("·"c)
        TableMaster = CInt(Val(aParams(1)))
        MasterColumn = aParams(2).Trim
        DetailColumn = aParams(3).Trim
    End Sub
End Class
