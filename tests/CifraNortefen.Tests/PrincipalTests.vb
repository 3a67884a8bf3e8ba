Imports System.Reflection
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports CifraNortefen

Public Class PrincipalTests
    Implements IDisposable

    ''' <summary>
    ''' Test files and folders are resolved next to the assembly that contains Principal, so the
    ''' form under test and the tests use the same working directory.
    ''' </summary>
    Dim RutaArchivos As String = Path.GetDirectoryName(GetType(Principal).Assembly.Location)
    Dim RutaDatos As String = Path.Combine(RutaArchivos, "Datos")
    ''' <summary>
    ''' Expected plain-text configuration after decryption: the key file name and the password,
    ''' separated by the &lt;Param&gt; marker.
    ''' </summary>
    Dim Configuracion As String = "KeyName=firmante.p12<Param>KeyPass=secreto"
    Dim Pendientes As String() = {"informe.pdf", "datos.xlsx"}
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets a fresh form, and
    ''' Dispose releases it afterwards.
    ''' </summary>
    Dim formulario As New Principal

    ''' <summary>
    ''' Deletes every folder and file the form may create, so each test starts from an empty
    ''' directory; File.Delete does not throw when the file is absent.
    ''' </summary>
    Public Sub New()
        For Each carpeta As String In {"Cifrados", "Errores", "Procesados", "Pendientes", "KeyStore"}
            If Directory.Exists(Ruta(carpeta)) Then Directory.Delete(Ruta(carpeta), True)
        Next
        File.Delete(Ruta("ocConfigCF.txt"))
        File.Delete(Ruta("Log_ErroresCF.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        formulario.Dispose()
    End Sub

    <Theory>
    <InlineData(False, "secreto")>
    <InlineData(True, "secreto")>
    <InlineData(False, "contraseña")>
    Public Sub AlIniciarCreaLasCarpetasYMuestraLaConfiguracion(ByVal formatoAnterior As Boolean, ByVal password As String)
        Dim ConfiguracionGuardada As String = "KeyName=firmante.p12<Param>KeyPass=" & password
        ' The parameter picks how the stored line is written, either with the TripleDES scheme or
        ' with DPAPI, and both must load the same key name and password.
        Abrir(If(formatoAnterior, CifrarFormatoAnterior(ConfiguracionGuardada), Proteger(ConfiguracionGuardada)))

        For Each carpeta As String In {"Cifrados", "Errores", "Procesados", Path.Combine("KeyStore", "PrivateKey"), Path.Combine("KeyStore", "NortefenPublic")}
            Assert.True(Directory.Exists(Ruta(carpeta)), carpeta)
        Next
        Assert.Equal("firmante.p12", formulario.TextBox2.Text)
        Assert.Equal(password, formulario.TextBox1.Text)
        ' Reading the file back through DPAPI shows that the form leaves the configuration in the
        ' protected format, even when it was loaded from the TripleDES format.
        Assert.Equal(ConfiguracionGuardada, LeerConfiguracion())
    End Sub

    <Fact>
    Public Sub ElegirLlavePrivadaLaCopiaYGuardaSuNombre()
        Abrir(Proteger("KeyName=anterior.p12<Param>KeyPass=secreto"))
        ' FileName is set beforehand so the button handler can use this path once Pulsar's timer
        ' accepts the dialog.
        formulario.OpenFileDialog1.FileName = Path.Combine(RutaDatos, "firmante.p12")

        Pulsar(formulario.Button1)

        Assert.Equal(File.ReadAllBytes(Path.Combine(RutaDatos, "firmante.p12")), File.ReadAllBytes(Ruta("KeyStore", "PrivateKey", "firmante.p12")))
        Assert.Equal("firmante.p12", formulario.TextBox2.Text)
        ' The saved name changes from anterior.p12 to firmante.p12 while the password is kept,
        ' which gives exactly Configuracion.
        Assert.Equal(Configuracion, LeerConfiguracion())
    End Sub

    <Fact>
    Public Sub FirmarYCifrarLosArchivosPendientes()
        PrepararFirma(True)

        Assert.StartsWith("El proceso ha finalizado.", Pulsar(formulario.Button2))

        For Each archivo As String In Pendientes
            Dim sobre As New EnvelopedCms()
            ' Each output is decrypted with the recipient certificate, and its content is then
            ' decoded as SignedCms, so the files must be signed first and then enveloped.
            sobre.Decode(File.ReadAllBytes(Ruta("Cifrados", archivo & ".cms")))
            sobre.Decrypt(New X509Certificate2Collection(LlaveNortefen()))
            Dim firmado As New SignedCms()
            firmado.Decode(sobre.ContentInfo.Content)
            ' True checks the signature only, without chain validation, so the test certificate
            ' needs no trusted root.
            firmado.CheckSignature(True)
            Assert.Equal("CN=Firmante", firmado.SignerInfos(0).Certificate.Subject)
            ' The content equals the file name's bytes because PrepararFirma wrote each file's own
            ' name as its text.
            Assert.Equal(Encoding.ASCII.GetBytes(archivo), firmado.ContentInfo.Content)
            Assert.Equal(archivo, File.ReadAllText(Ruta("Procesados", archivo)))
            Assert.False(File.Exists(Ruta("Pendientes", archivo)))
        Next
    End Sub

    <Fact>
    Public Sub FirmarYCifrarPasaAErroresElArchivoQueFalla()
        PrepararFirma(True)
        ' A directory with the output's name makes writing informe.pdf.cms fail, so only that file
        ' errors while datos.xlsx still succeeds.
        Directory.CreateDirectory(Ruta("Cifrados", "informe.pdf.cms"))

        Assert.EndsWith("Archivos Erróneos: 1", Pulsar(formulario.Button2))

        ' The failing file is moved to Errores with its content intact, and the log records its
        ' name.
        Assert.Equal("informe.pdf", File.ReadAllText(Ruta("Errores", "informe.pdf")))
        Assert.False(File.Exists(Ruta("Pendientes", "informe.pdf")))
        Assert.Contains("File Name: informe.pdf", File.ReadAllText(Ruta("Log_ErroresCF.txt")))
    End Sub

    <Theory>
    <InlineData(False, "secreto", "Llave pública de Nortefen no encontrada.")>
    <InlineData(True, "", "Por favor carge la llave privada y el password.")>
    <InlineData(True, "equivocado", "Se ha presentado un problema en el proceso.")>
    Public Sub FirmarYCifrarAvisaDelProblemaYDejaLosPendientes(ByVal conLlavePublica As Boolean, ByVal password As String, ByVal mensaje As String)
        PrepararFirma(conLlavePublica)
        formulario.TextBox1.Text = password

        ' Each row stops before any file is moved; the assertion below expects the error log only
        ' for the wrong-password row.
        Assert.StartsWith(mensaje, Pulsar(formulario.Button2))

        Assert.All(Pendientes, Sub(archivo) Assert.True(File.Exists(Ruta("Pendientes", archivo))))
        Assert.Equal(password = "equivocado", File.Exists(Ruta("Log_ErroresCF.txt")))
    End Sub

    ''' <summary>
    ''' Must run through Abrir first, because the form creates the KeyStore subfolders when shown,
    ''' and the private key and certificate are copied into them.
    ''' </summary>
    Private Sub PrepararFirma(ByVal conLlavePublica As Boolean)
        Abrir(Proteger(Configuracion))
        File.Copy(Path.Combine(RutaDatos, "firmante.p12"), Ruta("KeyStore", "PrivateKey", "firmante.p12"))
        ' X509ContentType.Cert exports only the certificate, without the private key.
        If conLlavePublica Then File.WriteAllBytes(Ruta("KeyStore", "NortefenPublic", "Nortefen.cer"), LlaveNortefen().Export(X509ContentType.Cert))
        Directory.CreateDirectory(Ruta("Pendientes"))
        For Each archivo As String In Pendientes
            File.WriteAllText(Ruta("Pendientes", archivo), archivo)
        Next
    End Sub

    Private Sub Abrir(ByVal linea As String)
        ' The configuration is written before Show because the form shows it in its text boxes as
        ' soon as it opens.
        File.WriteAllText(Ruta("ocConfigCF.txt"), linea & Environment.NewLine)
        formulario.Show()
    End Sub

    'Pulsa el botón, acepta el diálogo que abra y devuelve el texto del mensaje mostrado
    Private Function Pulsar(ByVal boton As Button) As String
        Dim mensaje As String = Nothing
        ' A WinForms Timer ticks through the message loop, which keeps running inside a modal
        ' dialog, so the tick can close the dialog that the button's handler is waiting on.
        Dim reloj As New Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   For Each ventana As Form In Application.OpenForms
                                       ' Acts on the first modal form only; the text comes by
                                       ' reflection from a private field when that form type has
                                       ' one, otherwise mensaje stays Nothing.
                                       If ventana.Modal Then
                                           reloj.Stop()
                                           Dim texto As FieldInfo = ventana.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           If texto IsNot Nothing Then mensaje = texto.GetValue(ventana)
                                           ventana.AcceptButton.PerformClick()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        reloj.Start()
        boton.PerformClick()
        ' A handler that opens no dialog leaves mensaje as Nothing.
        reloj.Dispose()
        Return mensaje
    End Function

    Private Function Ruta(ByVal ParamArray partes As String()) As String
        ' Puts the base folder first, e.g. Ruta("KeyStore", "PrivateKey", "x.p12") gives
        ' RutaArchivos\KeyStore\PrivateKey\x.p12.
        Return Path.Combine({RutaArchivos}.Concat(partes).ToArray())
    End Function

    Private Function LlaveNortefen() As X509Certificate2
        ' The same certificate is exported as the public key in PrepararFirma and, with its
        ' private key, decrypts the envelopes.
        Return New X509Certificate2(Path.Combine(RutaDatos, "nortefen.p12"), "secreto")
    End Function

    Private Function Proteger(ByVal texto As String) As String
        ' DPAPI with CurrentUser scope and no entropy, which LeerConfiguracion mirrors to reverse
        ' it.
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(texto), Nothing, DataProtectionScope.CurrentUser))
    End Function

    Private Function LeerConfiguracion() As String
        ' Only the first line is decrypted; Abrir writes a single line followed by a newline.
        Dim linea As String = File.ReadAllLines(Ruta("ocConfigCF.txt"))(0)
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(linea), Nothing, DataProtectionScope.CurrentUser))
    End Function

    'Configuración grabada como la grababan las versiones anteriores, con la clave del formulario
    Private Function CifrarFormatoAnterior(ByVal texto As String) As String
        ' The key string is read from the form's private myKey field, so the test encrypts with
        ' the same value the form holds.
        Dim clave As String = GetType(Principal).GetField("myKey", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(formulario)
        Dim des As New TripleDESCryptoServiceProvider With {.Mode = CipherMode.ECB,
            .Key = New MD5CryptoServiceProvider().ComputeHash(Encoding.Unicode.GetBytes(clave))}
        ' ASCII encoding turns non-ASCII characters such as ñ into '?', and the data row with
        ' "contraseña" is run only in the DPAPI format.
        Dim buff As Byte() = Encoding.ASCII.GetBytes(texto)
        Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(buff, 0, buff.Length))
    End Function

End Class
