''' <summary>
''' Signs the PDF files in a source folder into a destination folder from the command line, using
''' either a token signer or a PFX certificate. main reads the mode, the source folder and the
''' destination folder from positional arguments, plus a certificate path and password in PFX mode.
''' When the source and destination are the same folder, it stages copies in a temppdf subfolder. It
''' then signs each PDF, tries once more on failure, and moves files that still fail. sign wraps one
''' PFX signing run and turns any exception into False.
''' </summary>
Module mdlMain

    Public Sub main(ByVal Args As String())
        '----------------------------------------------------------------------------------------------
        Dim SrcPath As String = ""
        '----------------------------------------------------------------------------------------------
        Dim DestPath As String = ""
        '----------------------------------------------------------------------------------------------
        Dim PFXCertificate As String = ""
        '----------------------------------------------------------------------------------------------
        Dim PFXPassword As String = ""
        '----------------------------------------------------------------------------------------------
        Dim OPTION_SEL As String = ""
        '----------------------------------------------------------------------------------------------
        Dim TempCert As PFXSigner.Cert
        '----------------------------------------------------------------------------------------------

        Try
            ' A missing argument ends the program silently, because reading past the end of Args
            ' throws and the handler exits. Only "TOKEN" and "PFX" are tested as modes later.
            OPTION_SEL = Args(0)
            '---------------------------
        Catch ex As Exception
            Exit Sub
            '---------------------------
        End Try

        Try
            SrcPath = Args(1)
            '---------------------------
        Catch ex As Exception
            Exit Sub
            '---------------------------
        End Try

        Try
            DestPath = Args(2)
            '---------------------------
        Catch ex As Exception
            Exit Sub
            '---------------------------
        End Try

        If OPTION_SEL = "TOKEN" Then
        Else
            ' Only PFX mode reads the fourth and fifth arguments. TOKEN mode needs just the first
            ' three.
            If OPTION_SEL = "PFX" Then
                Try
                    PFXCertificate = Args(3)
                    '---------------------------
                Catch ex As Exception
                    Exit Sub
                    '---------------------------
                End Try

                Try
                    PFXPassword = Args(4)

                Catch ex As Exception
                    Exit Sub
                    '---------------------------
                End Try
            End If
        End If
        Dim iFileProcessed As Boolean = False


        Dim indir As New IO.DirectoryInfo(SrcPath)
        ' The comparison ignores case, so "C:\Docs" and "c:\docs" match. Signing in place would
        ' write each output over its own input, so the PDFs are first copied into temppdf,
        ' replacing older copies, and that subfolder becomes the source.
        If SrcPath.ToLower = DestPath.ToLower Then
            If IO.Directory.Exists(SrcPath & "\temppdf") Then

            Else
                IO.Directory.CreateDirectory(SrcPath & "\temppdf")
            End If
            SrcPath = SrcPath & "\temppdf"
            ' At this point indir still points at the original folder, so the original PDFs are
            ' the ones that get copied.
            Dim Inputfiles As System.IO.FileInfo() = indir.GetFiles()
            For Each file As System.IO.FileInfo In Inputfiles
                If file.Extension.ToLower = ".pdf" Then
                    IO.File.Copy(file.FullName, SrcPath & "\" & file.Name, True)
                End If
            Next
        End If

        ' The folder is rebuilt from SrcPath so the loop below reads temppdf whenever staging
        ' happened.
        indir = New IO.DirectoryInfo(SrcPath)
        Dim TempSigner As New TokenSigner.Sign
        If OPTION_SEL = "TOKEN" Then
            If TempSigner.AssignCertificate() Then

            End If


            '................................................................................
        Else
            '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$
            Try
                ' A bad certificate path or password throws here and stops the run before any file
                ' is signed.
                TempCert = New PFXSigner.Cert(PFXCertificate, PFXPassword)
            Catch ex As Exception
                MsgBox("Invalid Certificate")
                Exit Sub
            End Try
            '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$
        End If


        For Each file As System.IO.FileInfo In indir.GetFiles
            If file.Extension.ToLower = ".pdf" Then

                If OPTION_SEL = "TOKEN" Then
                    ' Each file gets two signing attempts. If both fail, the source file is moved
                    ' into the destination with a "NotSign" prefix, so a.pdf becomes NotSigna.pdf,
                    ' and a failed move is ignored.
                    If Not TempSigner.SignPdfFile(file.FullName, _
                    DestPath & "\" & file.Name) Then
                        If Not TempSigner.SignPdfFile(file.FullName, _
                        DestPath & "\" & file.Name) Then
                            Try
                                IO.File.Move(file.FullName, DestPath & "\NotSign" & file.Name)
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' One signed file is enough to trigger the success marker written after
                        ' the loop.
                        iFileProcessed = True
                    End If
                    '.......................................
                ElseIf OPTION_SEL = "PFX" Then
                    If Not sign(file.FullName, DestPath & "\" & file.Name, _
                    TempCert) Then
                        If Not sign(file.FullName, DestPath & "\" & file.Name, _
                        TempCert) Then
                            Try
                                IO.File.Move(file.FullName, DestPath & "\NotSign" & file.Name)
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        iFileProcessed = True
                    End If
                    '........................................
                End If
            End If
        Next
        ' success.txt is created and closed at once, as an empty marker, only when at least one
        ' file was signed.
        If iFileProcessed = True Then
            IO.File.Create(DestPath & "\" & "success.txt").Close()
            MsgBox("Digitally signed Certificate created successfully", MsgBoxStyle.Information, "Sign")
        Else
        End If

        TempCert = Nothing

    End Sub

    ''' <summary>
    ''' Returns True only when building the signer and calling Sign both finish without an
    ''' exception. Any error is shown in a message box and returned as False, which lets main retry
    ''' or move the file.
    ''' </summary>
    Private Function sign(ByVal src As String, ByVal dest As String, _
                            ByVal myCert As PFXSigner.Cert) As Boolean

        Dim vSigner As PFXSigner.PDFSigner
        Try
            vSigner = New PFXSigner.PDFSigner(src, dest, myCert)
            vSigner.Sign("", "", "", True)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return (False)
        End Try
        vSigner = Nothing
        Return (True)
    End Function

End Module
