Namespace TokenSigner

    ''' <summary>
    ''' Signs PDFs with the certificate that a signing token shows in the current user's "My"
    ''' store. The private key stays with the certificate and is never exported.
    ''' </summary>
    Public Class Sign
        Private myCert As X509Certificate2

        ''' <summary>
        ''' Keeps the first certificate of the store that has a private key; False when there is none.
        ''' </summary>
        Public Function AssignCertificate() As Boolean
            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            For Each c As X509Certificate2 In store.Certificates
                If c.HasPrivateKey Then
                    myCert = c
                    Exit For
                End If
            Next
            store.Close()
            Return myCert IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns False, and writes no output file, when there is no certificate or the file can't be
        ''' signed.
        ''' </summary>
        Public Function SignPdfFile(ByVal src As String, ByVal dest As String) As Boolean
            If myCert Is Nothing Then Return False
            Const ContentSize As Integer = 8192
            Try
                Dim reader As New PdfReader(src)
                Using ms As New IO.MemoryStream
                    Dim sap As PdfSignatureAppearance = PdfStamper.CreateSignature(reader, ms, ChrW(0)).SignatureAppearance
                    Dim dic As New PdfSignature(PdfName.AdobePpklite, PdfName.AdbePkcs7Detached)
                    dic.Date = New PdfDate(sap.SignDate)
                    dic.Name = myCert.GetNameInfo(X509NameType.SimpleName, False)
                    sap.CryptoDictionary = dic
                    Dim exc As New NullValueDictionary(Of PdfName, Integer)
                    exc(PdfName.Contents) = ContentSize * 2 + 2
                    sap.PreClose(exc)

                    ' Each read of RangeStream makes a new stream, whose Read returns -1 at its end,
                    ' so Stream.CopyTo can't be used.
                    Dim range As IO.Stream = sap.RangeStream
                    Dim data As New IO.MemoryStream
                    Dim buf(ContentSize - 1) As Byte
                    Dim n As Integer = range.Read(buf, 0, buf.Length)
                    Do While n > 0
                        data.Write(buf, 0, n)
                        n = range.Read(buf, 0, buf.Length)
                    Loop
                    Dim cms As New SignedCms(New ContentInfo(data.ToArray()), True)
                    cms.ComputeSignature(New CmsSigner(myCert), False)
                    Dim contents(ContentSize - 1) As Byte
                    Dim pk As Byte() = cms.Encode()
                    Array.Copy(pk, contents, pk.Length)
                    Dim update As New PdfDictionary
                    update.Put(PdfName.Contents, New PdfString(contents).SetHexWriting(True))
                    sap.Close(update)
                    IO.File.WriteAllBytes(dest, ms.ToArray())
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace
