' Declares the gauge bullet class; its Load Ends, Retrieve and Update regions hold no members.
Imports System.Windows.Controls

Public Class m6DGaugeBullet

#Region "Load Ends"

#End Region

#Region "Retrieve"

#End Region

#Region "Update"

#End Region

End Class
