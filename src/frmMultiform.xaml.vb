' Declares the frmMultiform window class; its code-behind adds no members.
Option Strict Off
Option Explicit On


Public Class frmMultiform


End Class
