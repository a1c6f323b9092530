Namespace PFXSigner

    ''' <summary>
    ''' The private key and certificate chain of a PKCS#12 file. Throws when the file or the
    ''' password can't be read.
    ''' </summary>
    Public Class Cert
        Public ReadOnly Akp As Org.BouncyCastle.Crypto.AsymmetricKeyParameter
        Public ReadOnly Chain As Org.BouncyCastle.X509.X509Certificate()

        Public Sub New(ByVal cpath As String, ByVal cpassword As String)
            Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            Using fs As New IO.FileStream(cpath, IO.FileMode.Open, IO.FileAccess.Read)
                store.Load(fs, cpassword.ToCharArray())
            End Using
            For Each keyAlias As String In store.Aliases
                If store.IsKeyEntry(keyAlias) Then
                    Akp = store.GetKey(keyAlias).Key
                    Chain = store.GetCertificateChain(keyAlias).Select(Function(c) c.Certificate).ToArray()
                    Exit For
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Writes the output file as the input PDF with a PKCS#7 signature made with a Cert.
    ''' </summary>
    Public Class PDFSigner
        Private ReadOnly inputPDF As String
        Private ReadOnly outputPDF As String
        Private ReadOnly myCert As Cert

        Public Sub New(ByVal input As String, ByVal output As String, ByVal cert As Cert)
            inputPDF = input
            outputPDF = output
            myCert = cert
        End Sub

        ''' <summary>
        ''' A visible signature gets a box on page 1. Throws on a file that can't be signed, and then
        ''' writes no output file.
        ''' </summary>
        Public Sub Sign(ByVal SigReason As String, ByVal SigContact As String, ByVal SigLocation As String, ByVal visible As Boolean)
            Dim reader As New PdfReader(inputPDF)
            Using ms As New IO.MemoryStream
                Dim st As PdfStamper = PdfStamper.CreateSignature(reader, ms, ChrW(0))
                Dim sap As PdfSignatureAppearance = st.SignatureAppearance
                sap.SetCrypto(myCert.Akp, myCert.Chain, Nothing, PdfSignatureAppearance.WincerSigned)
                sap.Reason = SigReason
                sap.Contact = SigContact
                sap.Location = SigLocation
                If visible Then
                    sap.SetVisibleSignature(New iTextSharp.text.Rectangle(100, 100, 250, 150), 1, Nothing)
                End If
                st.Close()
                IO.File.WriteAllBytes(outputPDF, ms.ToArray())
            End Using
        End Sub
    End Class

End Namespace
