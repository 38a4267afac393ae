Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

Namespace FirmarPDF

    ''' <summary>
    ''' Signs an exported PDF in place. The certificate comes from the machine's personal store
    ''' (LocalMachine\My) by its serial number, and the signature itself is made by PDFsharp.
    ''' </summary>
    Friend Class FirmarPDF

        ''' <summary>
        ''' The file is read whole before it is rewritten, so the signed copy replaces the export.
        ''' A serial number with no certificate in the store throws, and the file stays unsigned.
        ''' </summary>
        Friend Shared Sub FirmaPDF(sPdfPath As String, sCertSerial As String)
            Dim oCert As X509Certificate2
            Dim oStore As New X509Store(StoreName.My, StoreLocation.LocalMachine)

            oStore.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            Try
                Dim oCerts = oStore.Certificates.Find(X509FindType.FindBySerialNumber, sCertSerial, False)
                If oCerts.Count = 0 Then Throw New FileNotFoundException("Certificate " & sCertSerial & " not found", sCertSerial)
                oCert = oCerts(0)
            Finally
                oStore.Close()
            End Try

            Using ms As New MemoryStream(File.ReadAllBytes(sPdfPath))
                Using oDoc As PdfDocument = PdfReader.Open(ms, PdfDocumentOpenMode.Modify)
                    DigitalSignatureHandler.ForDocument(oDoc, New PdfSharpDefaultSigner(oCert, PdfMessageDigestType.SHA256, Nothing), New DigitalSignatureOptions())
                    oDoc.Save(sPdfPath)
                End Using
            End Using
        End Sub

    End Class

End Namespace
