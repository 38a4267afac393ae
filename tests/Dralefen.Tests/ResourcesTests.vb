Imports System.Collections
Imports System.Resources

<TestFixture>
Public Class ResourcesTests
    ' m6Doc.Documento, DocListItem and m6DropElement load these icons from Images/ as resources of
    ' the assembly; a missing one throws when a record with a document or a kanban card shows.
    <Test>
    Public Sub DocumentAndCardIconsShipInTheAssembly()
        Dim aNames As New List(Of String)
        Using s As IO.Stream = GetType(MasterDetail).Assembly.GetManifestResourceStream("Elvitor.g.resources"), r As New ResourceReader(s)
            For Each e As DictionaryEntry In r
                aNames.Add(Uri.UnescapeDataString(CStr(e.Key)))
            Next
        End Using

        For Each sIcon As String In {"Docs", "acroread", "Excel", "ie", "generic_picture", "Outlook", "PowerPoint", "NotePad", "VideoCamara", "Visio", "Word", "Rar", "Zip",
                                     "OpenOffice writter", "OpenOffice impress d", "OpenOffice calc", "OpenOffice impress p", "Punto"}
            Assert.That(aNames, Has.Member(("images/" & sIcon & ".png").ToLowerInvariant))
        Next
    End Sub
End Class
