''' <summary>
''' Runs the program's Sub Main on folders of PDFs. test.pfx holds a key and a self-signed
''' certificate for CN=SignPDF1 Test, with the password "secret".
''' </summary>
Public Class MainTests
    Private Shared ReadOnly Pfx As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "test.pfx")
    ' The TOKEN mode's store: the current user's, under this folder (Mono keeps it in XDG_CONFIG_HOME).
    Private Shared ReadOnly Store As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private Work, Src, Dest As String

    <OneTimeSetUp>
    Public Sub UseOwnStore()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Store)
    End Sub

    <SetUp>
    Public Sub MakeFolders()
        ' Each test gets its own random folder, so no test sees files left by another, and
        ' DeleteFolders removes it again.
        Work = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Src = IO.Path.Combine(Work, "src")
        Dest = IO.Path.Combine(Work, "dest")
        IO.Directory.CreateDirectory(Src)
        IO.Directory.CreateDirectory(Dest)
        ' a.pdf is a fresh one-page PDF holding the paragraph "a". doc.Close finishes the PDF
        ' before the Using block closes the stream.
        Using fs As New IO.FileStream(IO.Path.Combine(Src, "a.pdf"), IO.FileMode.Create)
            Dim doc As New iTextSharp.text.Document()
            PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("a"))
            doc.Close()
        End Using
    End Sub

    <TearDown>
    Public Sub DeleteFolders()
        IO.Directory.Delete(Work, True)
        ' The Store folder exists only after a test has put a certificate in it. Deleting it after
        ' each test means every TOKEN run starts with an empty store.
        If IO.Directory.Exists(Store) Then IO.Directory.Delete(Store, True)
    End Sub

    ''' <summary>
    ''' Runs main with these arguments, closing each message box; returns their captions.
    ''' </summary>
    Private Function Run(ParamArray args As String()) As List(Of String)
        Dim shown As New List(Of String)
        ' While main waits on a dialog, each tick records the caption of every open form and
        ' closes it, so the run can go on. ToList copies OpenForms first, because closing a form
        ' changes that collection.
        Using t As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                       shown.Add(f.Text)
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            ' The timer is disposed only after main returns, so no tick reaches a later run.
            mdlMain.main(args)
        End Using
        Return shown
    End Function

    Private Shared Function SignerOf(ByVal path As String) As String
        Dim fields As AcroFields = New PdfReader(path).AcroFields
        ' Only the first signature is checked. Verify must succeed for the file named in the
        ' message.
        Dim pk As PdfPkcs7 = fields.VerifySignature(fields.GetSignatureNames()(0))
        Assert.That(pk.Verify(), path)
        Return pk.SigningCertificate.SubjectDN.ToString()
    End Function

    <Test>
    Public Sub PfxSignsEachPdfIntoDest()
        ' notes.txt checks that a file that isn't a PDF is neither signed nor copied to Dest.
        IO.File.WriteAllText(IO.Path.Combine(Src, "notes.txt"), "x")
        Assert.That(Run("PFX", Src, Dest, Pfx, "secret"), [Is].EqualTo({"Sign"}))
        Assert.That(SignerOf(IO.Path.Combine(Dest, "a.pdf")), [Is].EqualTo("CN=SignPDF1 Test"))
        ' main asks for a visible signature: a box on page 1.
        Assert.That(New PdfReader(IO.Path.Combine(Dest, "a.pdf")).AcroFields.GetFieldPositions("Signature1"), [Is].EqualTo({1, 100, 100, 250, 150}))
        Assert.That(IO.File.Exists(IO.Path.Combine(Dest, "success.txt")))
        Assert.That(IO.File.Exists(IO.Path.Combine(Dest, "notes.txt")), [Is].False)
    End Sub

    <Test>
    Public Sub PfxSignsInPlaceThroughTemppdf()
        ' Src is also the destination. The signed file replaces a.pdf, and a copy stays under
        ' Src\temppdf.
        Assert.That(Run("PFX", Src, Src, Pfx, "secret"), [Is].EqualTo({"Sign"}))
        Assert.That(SignerOf(IO.Path.Combine(Src, "a.pdf")), [Is].EqualTo("CN=SignPDF1 Test"))
        Assert.That(IO.File.Exists(IO.Path.Combine(Src, "temppdf", "a.pdf")))
    End Sub

    <Test>
    Public Sub PdfThatCannotBeSignedIsMovedAsNotSign()
        ' b.pdf reads well but has an owner password, so it fails only when the signature is made.
        Using fs As New IO.FileStream(IO.Path.Combine(Src, "b.pdf"), IO.FileMode.Create)
            ' b.pdf gets no user password, the owner password "owner" and permissions 0.
            PdfEncryptor.Encrypt(New PdfReader(IO.Path.Combine(Src, "a.pdf")), fs, True, Nothing, "owner", 0)
        End Using
        ' a.pdf is overwritten only after b.pdf has been made from it, so both files now fail in
        ' different ways.
        IO.File.WriteAllText(IO.Path.Combine(Src, "a.pdf"), "not a pdf")
        ' Four dialogs are shown, none captioned "Sign". Each failed file lands in Dest with the
        ' prefix "NotSign".
        Assert.That(Run("PFX", Src, Dest, Pfx, "secret"), Has.Count.EqualTo(4).And.No.EqualTo("Sign"))
        Assert.That(IO.Directory.GetFiles(Dest).Select(AddressOf IO.Path.GetFileName), [Is].EquivalentTo({"NotSigna.pdf", "NotSignb.pdf"}))
    End Sub

    <Test>
    Public Sub WrongPasswordSignsNothing()
        ' A wrong password gives a single dialog and writes nothing.
        Assert.That(Run("PFX", Src, Dest, Pfx, "wrong"), Has.Count.EqualTo(1).And.No.EqualTo("Sign"))
        Assert.That(IO.Directory.GetFiles(Dest), [Is].Empty)
    End Sub

    <Test>
    Public Sub MissingArgumentsEndSilently()
        ' Each mode is given one argument too few, and main ends with no dialog.
        Assert.That(Run("PFX", Src, Dest, Pfx), [Is].Empty)
        Assert.That(Run("TOKEN", Src), [Is].Empty)
        Assert.That(IO.Directory.GetFiles(Dest), [Is].Empty)
    End Sub

    <Test>
    Public Sub TokenSignsWithTheStoresCertificate()
        ' certmgr adds test.pfx, unlocked with "secret", to the user's My store under Store.
        ' WaitForExit makes sure the certificate is there before main runs.
        Process.Start("certmgr", "-add -c -p secret My """ & Pfx & """").WaitForExit()
        Assert.That(Run("TOKEN", Src, Dest), [Is].EqualTo({"Sign"}))
        Assert.That(SignerOf(IO.Path.Combine(Dest, "a.pdf")), [Is].EqualTo("CN=SignPDF1 Test"))
    End Sub

    <Test>
    Public Sub TokenWithEmptyStoreMovesPdfAsNotSign()
        ' With no certificate there is no dialog, and a.pdf goes to Dest unsigned as NotSigna.pdf.
        Assert.That(Run("TOKEN", Src, Dest), [Is].Empty)
        Assert.That(IO.Directory.GetFiles(Dest).Select(AddressOf IO.Path.GetFileName), [Is].EqualTo({"NotSigna.pdf"}))
    End Sub
End Class
