' Stand-in for Crystal Reports' shared types (CrystalDecisions.Shared): the enums and the connection interface that src/ uses.
Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        CrystalReport
        RichText
        WordForWindows
        Excel
        PortableDocFormat
        Text
        CharacterSeparatedValues
        TabSeperatedText
        Xml
    End Enum

    Public Enum PaperOrientation
        Portrait = 1
        Landscape = 2
    End Enum

    ''' <summary>The code casts a printer paper kind number to it; only the default is named here.</summary>
    Public Enum PaperSize
        DefaultPaperSize = 0
    End Enum

    Public Interface IConnectionInfo
        Sub SetConnection(server As String, database As String, integratedSecurity As Boolean)
        Sub SetLogon(user As String, password As String)
    End Interface
End Namespace
