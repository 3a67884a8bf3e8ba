Imports System.Configuration
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Public Class Principal
    ''' <summary>
    ''' Base folder for every relative path below; each folder and file name is combined onto it, so
    ''' the program reads and writes beside its own executable.
    ''' </summary>
    Dim RutaArchivos As String = My.Application.Info.DirectoryPath
    Dim RutaLlavePrivada As String = Nothing
    ''' <summary>
    ''' Name, without folder, of the certificate chosen in Button1_Click; it is both the copied
    ''' file's name under the private-key folder and the KeyName saved to the configuration.
    ''' </summary>
    Dim fileNamePv As String = Nothing
    ''' <summary>
    ''' These relative folders end in a backslash because later code appends file names with &amp;
    ''' rather than Path.Combine, e.g. "KeyStore\PrivateKey\" &amp; "firma.p12".
    ''' </summary>
    Dim mIruta As String = "KeyStore\PrivateKey\"
    Dim mIrutaNortefen As String = "KeyStore\NortefenPublic\"
    ''' <summary>
    ''' Folder names come from appSettings and are later concatenated directly with file names, so a
    ''' configured value needs a trailing separator for output to land inside the folder.
    ''' </summary>
    Dim Cifrados As String = ConfigurationManager.AppSettings("FolderCifrados")
    Dim ArchivosErrores As String = ConfigurationManager.AppSettings("FolderErrores")
    Dim ArchivosOk As String = ConfigurationManager.AppSettings("FolderProcesados")
    Dim ArchivosPendientes As String = ConfigurationManager.AppSettings("ArchivosPendientes")
    Dim ArchivoConfiguracion As String = "ocConfigCF.txt"
    Dim ArchivoErrores As String = "Log_ErroresCF.txt"
    ''' <summary>
    ''' File name of the recipient certificate, looked up under mIrutaNortefen.
    ''' </summary>
    Dim LlavePublicaNortefen As String = ConfigurationManager.AppSettings("LlavePublica")
    '***********************************************'
    ' Proveedores del Servicio de Criptografia '
    '***********************************************'
    Private des As New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' hashmd5 and des are used only by DesencriptarStringAnterior, to derive the key and decrypt
    ''' lines in the older format.
    ''' </summary>
    Private hashmd5 As New MD5CryptoServiceProvider
    ''' <summary>
    ''' Passphrase that is hashed into the TripleDES key for reading configuration lines in the
    ''' older format.
    ''' </summary>
    Private myKey As String = "CLAVE_CIFRADO_PLACEHOLDER"


    ''' <summary>
    ''' Ensures the folders exist, decrypts the configuration to fill TextBox2 (certificate name)
    ''' and TextBox1 (password), then rewrites it with EncriptarString, so a line in the older
    ''' format is converted to the current-user format on first load.
    ''' </summary>
    Private Sub Principal_Load(ByVal sender As System.Object,
                               ByVal e As System.EventArgs) Handles MyBase.Load

        ' Filled through InlineAssignHelper so the loop condition can read a line and test it for
        ' Nothing at once.
        Dim cadena As String = ""

        'Se crean los directorios si no existen
        CrearDirectorios()

        'Se lee el archivo de configuración
        If Not File.Exists(Path.Combine(RutaArchivos, ArchivoConfiguracion)) Then
            ' An empty file lets the reader below open without error on first run; the loop then
            ' reads nothing and contenido stays Nothing, so nothing is rewritten.
            Dim fs As FileStream = File.Create(Path.Combine(RutaArchivos, ArchivoConfiguracion))
            fs.Close()
        End If

        Dim contenido As String = Nothing
        Using sr As New StreamReader(Path.Combine(RutaArchivos, ArchivoConfiguracion))
            Do While (InlineAssignHelper(cadena, sr.ReadLine())) IsNot Nothing
                If Not cadena.Trim.Equals("") Then
                    contenido = DesencriptarString(cadena)
                    ' Splitting on "<Param>" gives two pieces; e.g.
                    ' "KeyName=a.p12<Param>KeyPass=x=1" yields "KeyName=a.p12" and "KeyPass=x=1".
                    Dim arrConfig As String() = System.Text.RegularExpressions.Regex.Split(contenido, "<Param>")
                    ' Split on every "=" keeps only the text between the first and second "=".
                    TextBox2.Text = arrConfig(0).Split("=")(1).Trim
                    ' A limit of 2 keeps any "=" inside the password: "KeyPass=x=1" gives "x=1". A
                    ' line without "<Param>" or "=" throws IndexOutOfRangeException here, ending
                    ' Load.
                    TextBox1.Text = arrConfig(1).Split({"="c}, 2)(1).Trim
                End If
            Loop
        End Using

        'Se vuelve a grabar la configuración con la protección del usuario actual
        If contenido IsNot Nothing Then
            ' contenido is written back untrimmed, so the stored values keep any surrounding
            ' spaces even though the text boxes show trimmed values.
            Dim sw As New StreamWriter(Path.Combine(RutaArchivos, ArchivoConfiguracion), False)
            sw.WriteLine(EncriptarString(contenido))
            sw.Close()
        End If

    End Sub

    ''' <summary>
    ''' Copies the chosen .p12/.pfx into the private-key folder, overwriting a file of the same
    ''' name, then saves its name in the configuration while keeping the stored password.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object,
                              ByVal e As System.EventArgs) Handles Button1.Click

        Dim cadena As String = ""
        Dim KeyName As String = ""
        Dim KeyPass As String = ""
        Dim ArchivoConfiguracion As String = ""
        Dim arrConfig As String()

        OpenFileDialog1.Filter = "Image Files (P12,PFX)|*.P12;*.PFX"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Because only the bare name is kept, certificates with the same name from different
            ' folders overwrite each other in the key store.
            fileNamePv = OpenFileDialog1.SafeFileName
            ' The box is cleared, but the saved KeyPass is kept until CifrarFirmarPdfs compares it
            ' with this box.
            TextBox1.Text = ""

            File.Copy(OpenFileDialog1.FileName, Path.Combine(RutaArchivos, mIruta) & fileNamePv, True)

            'Grabamos en el archivo las 2 credenciales
            If Not File.Exists(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion)) Then File.Create(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion))
            ' The configuration is read only to recover KeyPass; the KeyName read here is replaced
            ' by fileNamePv below.
            Using sr As New StreamReader(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion))
                Do While (InlineAssignHelper(cadena, sr.ReadLine())) IsNot Nothing
                    If Not cadena.Trim.Equals("") Then
                        arrConfig = System.Text.RegularExpressions.Regex.Split(DesencriptarString(cadena), "<Param>")
                        KeyName = arrConfig(0).Split("=")(1)
                        KeyPass = arrConfig(1).Split({"="c}, 2)(1)
                    End If
                Loop
            End Using
            Dim sw As New StreamWriter(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion), False)
            sw.WriteLine(EncriptarString("KeyName=" & fileNamePv & "<Param>" & "KeyPass=" & KeyPass))
            sw.Close()

            TextBox2.Text = fileNamePv
            ' Enabling the box lets a password be typed for the newly chosen certificate.
            TextBox1.Enabled = True

        End If

    End Sub


    Private Sub Button2_Click(ByVal sender As System.Object,
                              ByVal e As System.EventArgs) Handles Button2.Click

        CifrarFirmarPdfs()

    End Sub


    ''' <summary>
    ''' Checks the recipient certificate, loads the configuration, saves a changed password, loads
    ''' both certificates, then signs and envelopes each pending file into the cipher folder, moving
    ''' originals to the processed folder or, on failure, to the error folder with a log entry.
    ''' </summary>
    Sub CifrarFirmarPdfs()

        Dim cadena As String = ""
        Dim KeyName As String = ""
        Dim KeyPass As String = ""
        Dim ArchivoConfiguracion As String = ""
        Dim arrConfig As String()

        If Not File.Exists(Path.Combine(RutaArchivos, Me.mIrutaNortefen & Me.LlavePublicaNortefen)) Then
            MessageBox.Show("Llave pública de Nortefen no encontrada. Por favor ubicarla en la ruta especificada.")
            Exit Sub
        End If

        ' With no configuration there is no signer to use, so it returns without a message.
        If Not File.Exists(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion)) Then Exit Sub

        'Read Config
        Using sr As New StreamReader(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion))
            Do While (InlineAssignHelper(cadena, sr.ReadLine())) IsNot Nothing
                If Not cadena.Trim.Equals("") Then
                    arrConfig = System.Text.RegularExpressions.Regex.Split(DesencriptarString(cadena), "<Param>")
                    KeyName = arrConfig(0).Split("=")(1)
                    KeyPass = arrConfig(1).Split({"="c}, 2)(1)
                End If
            Loop
        End Using

        ' The box is compared trimmed but saved untrimmed: a box holding " abc " writes " abc "
        ' while "abc" is used now, and on the next run " abc " again differs from "abc", so the
        ' line is rewritten each time.
        If Not KeyPass.Equals(TextBox1.Text.Trim) Then
            Dim sw As New StreamWriter(Path.Combine(RutaArchivos, Me.ArchivoConfiguracion), False)
            sw.WriteLine(EncriptarString("KeyName=" & KeyName & "<Param>" & "KeyPass=" & TextBox1.Text))
            sw.Close()
            KeyPass = TextBox1.Text.Trim
        End If


        If Not KeyName.Trim.Equals("") _
        AndAlso Not KeyPass.Trim.Equals("") Then
            Try
                ' Both certificates are loaded once before the loop; a wrong password or missing
                ' file throws here and reaches the outer Catch, so no pending file is moved.
                Dim mCertSigner As X509Certificate2 = GetSignerCert(KeyName, KeyPass)
                Dim mCertRecipient As X509Certificate2 = GetRecipientCert()

                Dim directorioPendientes As New DirectoryInfo(Path.Combine(RutaArchivos, Me.ArchivosPendientes))
                Dim successProcessed As Integer = 0
                Dim wrongProcessed As Integer = 0

                ' GetFiles is called anew for each pattern, so files moved in an earlier pass are
                ' not listed again; as a three-letter pattern like *.xls also matches .xlsx names,
                ' listing *.xlsx first means those are already gone when *.xls runs.
                Dim Extensiones As String() = {"*.paq", "*.xlsx", "*.xls", "*.dat", "*.pak", "*.pdf"}
                For Each extension As String In Extensiones
                    For Each archivo As FileInfo In directorioPendientes.GetFiles(extension)
                        Try

                            'CIFRAR
                            Dim documento As Byte() = File.ReadAllBytes(archivo.DirectoryName & "\" & archivo.Name)
                            ' Detached False embeds the document inside the SignedCms, so the
                            ' output carries both content and signature.
                            Dim documentofirmado As Byte() = SignMsg(documento, mCertSigner, False)
                            ' Signing comes first and the whole signed blob becomes the enveloped
                            ' content, so it must be decrypted with the recipient's private key
                            ' before the signature can be checked.
                            Dim documentocifradofirmado As Byte() = EncryptMsg(documentofirmado, mCertRecipient)
                            ' The output name appends ".cms", e.g. "lote.pdf" becomes
                            ' "lote.pdf.cms".
                            File.WriteAllBytes(Path.Combine(RutaArchivos, Me.Cifrados) & archivo.Name & ".cms", documentocifradofirmado)
                            ' Copy followed by delete acts as a move; overwrite True replaces an
                            ' earlier processed file of the same name.
                            File.Copy(archivo.DirectoryName & "\" & archivo.Name, Path.Combine(RutaArchivos, Me.ArchivosOk) & archivo.Name, True)
                            File.Delete(archivo.DirectoryName & "\" & archivo.Name)

                            successProcessed += 1
                            'Coloco los archivos procesados

                        Catch ex As Exception
                            'Coloco los archivos con errores
                            If Not File.Exists(Path.Combine(RutaArchivos, Me.ArchivoErrores)) Then File.Create(Path.Combine(RutaArchivos, Me.ArchivoErrores)).Close()
                            ' An exception thrown inside this handler is not caught here and
                            ' reaches the outer Catch, ending the whole batch.
                            File.Copy(archivo.DirectoryName & "\" & archivo.Name, Path.Combine(RutaArchivos, Me.ArchivosErrores) & archivo.Name, True)
                            File.Delete(archivo.DirectoryName & "\" & archivo.Name)
                            wrongProcessed += 1

                            'grabamos en el log el error
                            Dim sw As New StreamWriter(Path.Combine(RutaArchivos, Me.ArchivoErrores), True)
                            sw.WriteLine("//------------------------//------------------------//------------------------//")
                            ' DateTime.Today records only the date, with the time at midnight.
                            sw.WriteLine("Fecha Incidente: " & DateTime.Today)
                            sw.WriteLine("File Name: " & archivo.Name)
                            sw.WriteLine("Message: " & ex.Message)
                            sw.WriteLine("StackTrace: " & ex.StackTrace)
                            sw.WriteLine("InnerException: ")
                            sw.WriteLine(ex.InnerException)
                            sw.WriteLine("//------------------------//------------------------//------------------------//")
                            sw.Close()
                        End Try
                    Next

                Next
                MessageBox.Show("El proceso ha finalizado." & Environment.NewLine &
                                "Archivos Procesados Exitosamente: " & successProcessed.ToString() & Environment.NewLine &
                                "Archivos Erróneos: " & wrongProcessed.ToString())

            Catch ex As Exception

                ' Handles certificate load failures and any exception that escapes the per-file
                ' handler.
                If Not File.Exists(Path.Combine(RutaArchivos, Me.ArchivoErrores)) Then
                    Dim fs As FileStream = File.Create(Path.Combine(RutaArchivos, Me.ArchivoErrores))
                    fs.Close()
                End If

                Dim sw As New StreamWriter(Path.Combine(RutaArchivos, Me.ArchivoErrores), True)
                sw.WriteLine("//------------------------//------------------------//------------------------//")
                sw.WriteLine("Fecha Incidente: " & DateTime.Today)
                sw.WriteLine("File Name: ")
                ' TargetSite is written under "File Name:", since no single file is involved at
                ' this level.
                sw.WriteLine(ex.TargetSite)
                sw.WriteLine("Message: " & ex.Message)
                sw.WriteLine("StackTrace: " & ex.StackTrace)
                sw.WriteLine("InnerException: ")
                sw.WriteLine(ex.InnerException)
                sw.WriteLine("//------------------------//------------------------//------------------------//")
                sw.Close()
                MessageBox.Show("Se ha presentado un problema en el proceso." & Environment.NewLine & "Problema: " & ex.Message & Environment.NewLine & "Por favor revisar el log de Errores.")
            End Try
        Else
            MessageBox.Show("Por favor carge la llave privada y el password.")
        End If


    End Sub

    ''' <summary>
    ''' Loads the PKCS#12 file with its password; CmsSigner in SignMsg needs the private key it
    ''' contains.
    ''' </summary>
    Public Function GetSignerCert(ByVal archivo As String, passkey As String) As X509Certificate2
        Dim certificado As String = Path.Combine(RutaArchivos, mIruta) & archivo
        Return New X509Certificate2(certificado, passkey)
    End Function

    ''' <summary>
    ''' Loaded without a password; EncryptMsg needs only the public key.
    ''' </summary>
    Public Function GetRecipientCert() As X509Certificate2
        Dim certificado As String = Path.Combine(RutaArchivos, mIrutaNortefen) & Me.LlavePublicaNortefen
        Return New X509Certificate2(certificado)
    End Function

    Public Function SignMsg(Message As Byte(), SignerCertificate As X509Certificate2, Detached As Boolean) As Byte()
        'Validate that both Message and SignerCertificate are not Nothing
        Debug.Assert(Message IsNot Nothing AndAlso SignerCertificate IsNot Nothing,
                     "Message or SignerCertificate is Nothing")
        Dim contentInfo = New ContentInfo(Message)
        ' contentInfo = content being signed
        Dim signedCms = New SignedCms(contentInfo, Detached)
        ' Create the object that will make the signature
        Dim signer = New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, SignerCertificate)
        ' ComputeSignature uses the certificate's private key and throws CryptographicException if
        ' it is not available.
        signedCms.ComputeSignature(signer)
        Return signedCms.Encode()
    End Function

    ''' <summary>
    ''' Shared because it uses no instance state.
    ''' </summary>
    Public Shared Function EncryptMsg(ByVal msg As Byte(),
                          ByVal recipientCert As X509Certificate2) As Byte()
        Dim contentInfo = New ContentInfo(msg)
        Dim envCms = New EnvelopedCms(contentInfo)
        Dim rec = New CmsRecipient(
            SubjectIdentifierType.IssuerAndSerialNumber, recipientCert)

        ' Encrypt generates a random content key, encrypts the message with it, and wraps that key
        ' with the recipient's public key.
        envCms.Encrypt(rec)
        Return envCms.Encode()
    End Function


    ''' <summary>
    ''' Assigns and returns the same value so a VB While condition can read a line and test it in
    ''' one expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Creates the five working folders when missing; CreateDirectory also creates intermediate
    ''' parents such as KeyStore.
    ''' </summary>
    Private Sub CrearDirectorios()

        If Not My.Computer.FileSystem.DirectoryExists(Path.Combine(RutaArchivos, Me.Cifrados)) Then My.Computer.FileSystem.CreateDirectory(Path.Combine(RutaArchivos, Me.Cifrados))
        If Not My.Computer.FileSystem.DirectoryExists(Path.Combine(RutaArchivos, Me.ArchivosErrores)) Then My.Computer.FileSystem.CreateDirectory(Path.Combine(RutaArchivos, Me.ArchivosErrores))
        If Not My.Computer.FileSystem.DirectoryExists(Path.Combine(RutaArchivos, Me.ArchivosOk)) Then My.Computer.FileSystem.CreateDirectory(Path.Combine(RutaArchivos, Me.ArchivosOk))
        If Not My.Computer.FileSystem.DirectoryExists(Path.Combine(RutaArchivos, Me.mIruta)) Then My.Computer.FileSystem.CreateDirectory(Path.Combine(RutaArchivos, Me.mIruta))
        If Not My.Computer.FileSystem.DirectoryExists(Path.Combine(RutaArchivos, Me.mIrutaNortefen)) Then My.Computer.FileSystem.CreateDirectory(Path.Combine(RutaArchivos, Me.mIrutaNortefen))

    End Sub

#Region "Encripted//Decripted"

    Private Function EncriptarString(ByVal texto As String) As String

        ' Blank or whitespace input returns "" instead of ciphertext, so an empty value saves as a
        ' blank line that readers skip.
        If Trim(texto) = "" Then

            EncriptarString = ""

        Else
            Dim buff() As Byte = Encoding.UTF8.GetBytes(texto)

            ' CurrentUser scope ties the ciphertext to the Windows user; another account cannot
            ' unprotect it, which sends DesencriptarString into the older-format fallback.
            EncriptarString = Convert.ToBase64String(ProtectedData.Protect(buff, Nothing, DataProtectionScope.CurrentUser))
        End If

    End Function

    Private Function DesencriptarString(ByVal texto As String) As String
        If Trim(texto) = "" Then

            DesencriptarString = ""

        Else
            ' Text that is not valid Base64 throws FormatException, which is not caught here.
            Dim buff() As Byte = Convert.FromBase64String(texto)
            Try
                DesencriptarString = Encoding.UTF8.GetString(ProtectedData.Unprotect(buff, Nothing, DataProtectionScope.CurrentUser))
            Catch ex As CryptographicException
                'Configuración grabada con el formato anterior
                DesencriptarString = DesencriptarStringAnterior(texto)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Reads the older format: TripleDES in ECB mode, keyed by the MD5 hash of the UTF-16 bytes of
    ''' myKey, with the result decoded as ASCII.
    ''' </summary>
    Private Function DesencriptarStringAnterior(ByVal texto As String) As String
        If Trim(texto) = "" Then

            DesencriptarStringAnterior = ""

        Else
            ' MD5 gives 16 bytes, a length TripleDES accepts as a two-part key.
            des.Key = hashmd5.ComputeHash((New UnicodeEncoding).GetBytes(myKey))

            des.Mode = CipherMode.ECB

            Dim encrypt As ICryptoTransform = des.CreateDecryptor()

            Dim buff() As Byte = Convert.FromBase64String(texto)

            ' A wrong key or damaged data makes TransformFinalBlock throw CryptographicException;
            ' since this runs inside DesencriptarString's Catch, that exception passes to the
            ' caller.
            DesencriptarStringAnterior = Encoding.ASCII.GetString(encrypt.TransformFinalBlock(buff, 0, buff.Length))
        End If
    End Function

#End Region

End Class
