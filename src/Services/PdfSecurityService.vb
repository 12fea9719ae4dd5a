' Password protection, sensitivity labelling and certificate signing for PDF files, plus a text
' summary of a certificate file. Each writing operation checks its paths with ValidatePaths and
' saves the finished document to a temporary file beside the output. ReplaceOutput then moves that
' file onto the output path, and TryDelete in a Finally block removes anything left behind.
' Signing finds the PDFsharp signer type and the ForDocument method by reflection at run time, so
' the signing assembly is only needed when a signature is actually made.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Security
Imports PdfSharp.Pdf.Signatures

Namespace Services

    Public NotInheritable Class PdfSecurityService

        ''' <summary>
        ''' The private constructor stops instances from being created, so callers use only the
        ''' Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub ProtectWithPassword(sourcePath As String, outputPath As String, options As PdfPasswordOptions)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            ValidatePaths(sourcePath, outputPath)

            ' Nothing and empty strings both count as missing, so the call fails only when neither
            ' password has a value.
            If String.IsNullOrEmpty(options.UserPassword) AndAlso String.IsNullOrEmpty(options.OwnerPassword) Then
                Throw New InvalidOperationException("Hãy nhập ít nhất mật khẩu mở tài liệu hoặc mật khẩu chủ sở hữu.")
            End If

            ' Import mode opens the source only as a page source, so the pages are copied into a
            ' fresh document, which then receives the security settings.
            Using input As PdfDocument = PdfReader.Open(sourcePath, PdfDocumentOpenMode.Import)
                Using output As New PdfDocument()
                    For Each page As PdfPage In input.Pages
                        output.AddPage(page)
                    Next

                    ' Only these four Info fields are carried over; other metadata of the source
                    ' is not copied to the output.
                    output.Info.Title = input.Info.Title
                    output.Info.Author = input.Info.Author
                    output.Info.Subject = input.Info.Subject
                    output.Info.Keywords = input.Info.Keywords

                    output.SecuritySettings.UserPassword = options.UserPassword
                    output.SecuritySettings.OwnerPassword = options.OwnerPassword
                    output.SecuritySettings.PermitPrint = options.PermitPrint
                    output.SecuritySettings.PermitModifyDocument = options.PermitModify
                    output.SecuritySettings.PermitExtractContent = options.PermitCopy
                    output.SecuritySettings.PermitAnnotations = options.PermitAnnotations
                    output.SecuritySettings.PermitFormsFill = options.PermitForms
                    output.SecuritySettings.PermitAssembleDocument = options.PermitAssemble
                    output.SecuritySettings.PermitFullQualityPrint = options.PermitFullQualityPrint

                    ' Version 5 encryption is AES-256, and the other branch uses version 4 with
                    ' AES-128.
                    If options.UseAes256 Then
                        output.SecurityHandler.SetEncryptionToV5(True)
                    Else
                        output.SecurityHandler.SetEncryptionToV4UsingAES(True)
                    End If

                    ' Saving through a temporary file means a failed save leaves any existing
                    ' output file untouched.
                    SaveSafely(output, outputPath)
                End Using
            End Using
        End Sub

        Public Shared Sub ApplySensitivity(sourcePath As String, outputPath As String, label As String, description As String)
            ValidatePaths(sourcePath, outputPath)
            If String.IsNullOrWhiteSpace(label) Then Throw New ArgumentException("Mức độ nhạy cảm không hợp lệ.", NameOf(label))

            ' The temporary path is created before the Try block so that the Finally block can
            ' always delete it.
            Dim tempPath As String = CreateTempPdf(outputPath)
            Try
                Using input As PdfDocument = PdfReader.Open(sourcePath, PdfDocumentOpenMode.Modify)
                    input.Info.Elements.SetString("/CALRILIOSensitivity", label.Trim())
                    input.Info.Elements.SetString("/CALRILIOSensitivityDescription", If(description, String.Empty))

                    Dim keywords As String = If(input.Info.Keywords, String.Empty)
                    ' The keyword is added only once, checked without regard to case, so an
                    ' existing "Sensitivity:" entry is kept even when the label differs. The two
                    ' custom entries above are still overwritten. For example, keywords "Report"
                    ' with label " Secret " become "Report; Sensitivity:Secret", and empty
                    ' keywords become "Sensitivity:Secret".
                    If keywords.IndexOf("Sensitivity:", StringComparison.OrdinalIgnoreCase) < 0 Then
                        input.Info.Keywords = (keywords & If(keywords.Length > 0, "; ", String.Empty) & "Sensitivity:" & label.Trim()).Trim()
                    End If

                    input.Save(tempPath)
                End Using
                ' The output is replaced only after the Using block has closed the document.
                ReplaceOutput(tempPath, outputPath)
            Finally
                TryDelete(tempPath)
            End Try
        End Sub

        Public Shared Sub SignWithCertificate(sourcePath As String, outputPath As String, certificatePath As String, certificatePassword As String, reason As String, location As String, contactInfo As String, certify As Boolean)
            ValidatePaths(sourcePath, outputPath)
            If String.IsNullOrWhiteSpace(certificatePath) OrElse Not File.Exists(certificatePath) Then
                Throw New FileNotFoundException("Không tìm thấy file chứng thư số (.pfx/.p12).", certificatePath)
            End If

            ' Without PersistKeySet the imported private key is not kept in a key store: it goes
            ' when the certificate is disposed.
            Dim cert As New X509Certificate2(File.ReadAllBytes(certificatePath), If(certificatePassword, String.Empty),
                                             X509KeyStorageFlags.Exportable)
            ' The Try/Finally that normally disposes the certificate has not started yet, so it is
            ' disposed here before throwing.
            If Not cert.HasPrivateKey Then
                cert.Dispose()
                Throw New InvalidOperationException("Chứng thư không có khóa riêng nên không thể ký PDF.")
            End If

            Dim tempPath As String = CreateTempPdf(outputPath)
            Try
                Using input As PdfDocument = PdfReader.Open(sourcePath, PdfDocumentOpenMode.Modify)
                    ' Certify only adds the two custom Info entries and changes the default
                    ' reason; the signing call below is the same in both cases.
                    If certify Then
                        input.Info.Elements.SetString("/CALRILIOCertification", "Certified")
                        input.Info.Elements.SetString("/CALRILIOCertificationCertificate", cert.Subject)
                    End If

                    ' A blank reason falls back to a text that depends on certify, and the
                    ' zero-size rectangle gives the signature no drawn area on the page.
                    Dim sigOptions As New DigitalSignatureOptions() With {
                        .Reason = If(String.IsNullOrWhiteSpace(reason), If(certify, "Chứng thực tài liệu", "Ký tài liệu"), reason),
                        .Location = If(location, String.Empty),
                        .ContactInfo = If(contactInfo, String.Empty),
                        .Rectangle = New XRect(0, 0, 0, 0)
                    }

                    ' The signer is resolved by its assembly-qualified name with throwOnError set
                    ' to False, so a missing assembly gives Nothing instead of an exception.
                    Dim signerType As Type = Type.GetType("PdfSharp.Pdf.Signatures.PdfSharpDefaultSigner, PdfSharp.Cryptography", False)
                    If signerType Is Nothing Then
                        Try
                            ' Load errors are swallowed so that the clear message further down is
                            ' what the caller sees.
                            Assembly.Load("PdfSharp.Cryptography")
                        Catch
                        End Try
                        signerType = Type.GetType("PdfSharp.Pdf.Signatures.PdfSharpDefaultSigner, PdfSharp.Cryptography", False)
                    End If
                    If signerType Is Nothing Then Throw New InvalidOperationException("Thiếu PdfSharp.Cryptography.dll. Hãy Restore NuGet Packages của project rồi Build lại.")

                    Dim digestType As Type = GetType(PdfMessageDigestType)
                    Dim sha256 As Object = [Enum].Parse(digestType, "SHA256")
                    Dim signer As Object = Nothing
                    ' The first constructor whose first two parameters are the certificate and the
                    ' digest type is used. Any further parameters get their declared default
                    ' values, or Nothing when they have none.
                    For Each ctor As ConstructorInfo In signerType.GetConstructors()
                        Dim parameters = ctor.GetParameters()
                        If parameters.Length >= 2 AndAlso parameters(0).ParameterType Is GetType(X509Certificate2) AndAlso parameters(1).ParameterType Is digestType Then
                            Dim args(parameters.Length - 1) As Object
                            args(0) = cert
                            args(1) = sha256
                            For i As Integer = 2 To parameters.Length - 1
                                args(i) = If(parameters(i).HasDefaultValue, parameters(i).DefaultValue, Nothing)
                            Next
                            signer = ctor.Invoke(args)
                            Exit For
                        End If
                    Next
                    If signer Is Nothing Then Throw New InvalidOperationException("Không khởi tạo được bộ ký PDFsharp.")

                    Dim handlerType As Type = GetType(DigitalSignatureHandler)
                    Dim invoked As Boolean = False
                    ' The overload is chosen by name and parameter count, with the document as the
                    ' first parameter and the options as the third. The second parameter's type is
                    ' not checked, and the signer is passed there.
                    For Each mi As MethodInfo In handlerType.GetMethods(BindingFlags.Static Or BindingFlags.Public)
                        If mi.Name = "ForDocument" Then
                            Dim pars = mi.GetParameters()
                            If pars.Length = 3 AndAlso pars(0).ParameterType Is GetType(PdfDocument) AndAlso pars(2).ParameterType Is GetType(DigitalSignatureOptions) Then
                                mi.Invoke(Nothing, New Object() {input, signer, sigOptions})
                                invoked = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not invoked Then Throw New InvalidOperationException("Không tìm thấy API ký PDF phù hợp trong PDFsharp.")

                    ' The document is saved only after the signature handler has been attached to
                    ' it.
                    input.Save(tempPath)
                End Using
                ReplaceOutput(tempPath, outputPath)
            Finally
                ' The certificate is disposed only after the save has finished, so its private key
                ' stays available for the whole signing step.
                cert.Dispose()
                TryDelete(tempPath)
            End Try
        End Sub

        ''' <summary>
        ''' The path is not validated here, so a missing file surfaces as the exception from
        ''' File.ReadAllBytes. The "/" in the date format is replaced by the current culture's date
        ''' separator.
        ''' </summary>
        Public Shared Function ReadCertificateSummary(certificatePath As String, certificatePassword As String) As String
            Using cert As New X509Certificate2(File.ReadAllBytes(certificatePath), If(certificatePassword, String.Empty))
                Return "Chủ thể: " & cert.Subject & Environment.NewLine &
                       "Cấp bởi: " & cert.Issuer & Environment.NewLine &
                       "Hiệu lực: " & cert.NotBefore.ToString("dd/MM/yyyy") & " - " & cert.NotAfter.ToString("dd/MM/yyyy") & Environment.NewLine &
                       "Thumbprint: " & cert.Thumbprint
            End Using
        End Function

        Private Shared Sub ValidatePaths(sourcePath As String, outputPath As String)
            ' The source must exist, but the output only needs a non-blank path; its folder is
            ' created later.
            If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then Throw New FileNotFoundException("Không tìm thấy PDF nguồn.", sourcePath)
            If String.IsNullOrWhiteSpace(outputPath) Then Throw New ArgumentException("Đường dẫn lưu không hợp lệ.", NameOf(outputPath))
        End Sub

        ''' <summary>
        ''' The temporary file goes in the output folder, or in the system temp folder when the
        ''' output path has no folder. The GUID in "N" format gives each call its own name, so
        ''' concurrent calls do not collide.
        ''' </summary>
        Private Shared Function CreateTempPdf(outputPath As String) As String
            Dim folder As String = Path.GetDirectoryName(outputPath)
            If String.IsNullOrWhiteSpace(folder) Then folder = Path.GetTempPath()
            Directory.CreateDirectory(folder)
            Return Path.Combine(folder, ".calrilio_security_" & Guid.NewGuid().ToString("N") & ".pdf")
        End Function

        Private Shared Sub SaveSafely(document As PdfDocument, outputPath As String)
            Dim tempPath As String = CreateTempPdf(outputPath)
            Try
                document.Save(tempPath)
                ReplaceOutput(tempPath, outputPath)
            Finally
                TryDelete(tempPath)
            End Try
        End Sub

        Private Shared Sub ReplaceOutput(tempPath As String, outputPath As String)
            Dim folder As String = Path.GetDirectoryName(outputPath)
            If Not String.IsNullOrWhiteSpace(folder) Then Directory.CreateDirectory(folder)
            ' File.Move fails when the destination exists, so an existing output is deleted first.
            If File.Exists(outputPath) Then File.Delete(outputPath)
            File.Move(tempPath, outputPath)
        End Sub

        ''' <summary>
        ''' Errors are ignored because this runs in Finally blocks, where a cleanup failure must not
        ''' hide the original exception.
        ''' </summary>
        Private Shared Sub TryDelete(path As String)
            Try
                If File.Exists(path) Then File.Delete(path)
            Catch
            End Try
        End Sub

    End Class

End Namespace
