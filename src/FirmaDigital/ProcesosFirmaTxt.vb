Imports Org.BouncyCastle
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports System.Text
Imports System.IO

Public Class ProcesosFirmaTxt
    Private ReadOnly _CertArchivo As String
    Private ReadOnly _CertContrasenia As String
    Private ReadOnly _CertAlias As String

    Public Sub New(CertArchivo As String, CertContrasenia As String, CertAlias As String)
        Try
            _CertArchivo = CertArchivo
            _CertContrasenia = CertContrasenia
            _CertAlias = CertAlias
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function Encriptar(cadenaAEncriptar As String) As String
        Dim storeCert As New Pkcs.Pkcs12Store
        Dim certStream As Stream

        Try
            'Abrimos el archivo P12 que se enviará al constructor
            certStream = New FileStream(_CertArchivo, FileMode.Open, FileAccess.Read)
            'Cargamos el certificado p12
            storeCert.Load(certStream, _CertContrasenia.ToCharArray())
            certStream.Close()

            Dim lByteDatos As Byte()

            'Pasamos a Byte la cadena que se requiere encriptar
            lByteDatos = Encoding.UTF8.GetBytes(cadenaAEncriptar)

            'Obtenemos la llave privada del certificado
            Dim privateKey As AsymmetricKeyParameter = storeCert.GetKey(_CertAlias).Key
            Dim keyParameter As New RsaKeyParameters(privateKey.IsPrivate, CType(privateKey, RsaKeyParameters).Modulus, CType(privateKey, RsaKeyParameters).Exponent)

            'Configuramos el tipo de algoritmo para la encriptación
            Dim lOAEP As New OaepEncoding(New RsaEngine, New Org.BouncyCastle.Crypto.Digests.Sha256Digest, New Org.BouncyCastle.Crypto.Digests.Sha256Digest, Nothing)
            lOAEP.Init(True, keyParameter)

            'Encriptamos los datos
            Dim lByteEncriptado As Byte() = lOAEP.ProcessBlock(lByteDatos, 0, lByteDatos.Length)

            'Convertimos en BASE-64 el dato encriptado para poder guardarlo en una base de datos
            Dim lStrTexto As String = Convert.ToBase64String(lByteEncriptado)

            Return lStrTexto
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Desencriptar(cadenaEncriptada As String) As String
        Dim storeCert As New Pkcs.Pkcs12Store
        Dim certStream As Stream

        Try
            'Abrimos el archivo P12 que se enviará al constructor
            certStream = New FileStream(_CertArchivo, FileMode.Open, FileAccess.Read)
            'Cargamos el certificado p12
            storeCert.Load(certStream, _CertContrasenia.ToCharArray())
            certStream.Close()

            'Pasamos la cadena de BASE-64 a arreglo de bytes
            Dim cadenaByte As Byte() = Convert.FromBase64String(cadenaEncriptada)

            'Obtenemos la llave de publico del certificado
            Dim publicKey As AsymmetricKeyParameter = storeCert.GetCertificate(_CertAlias).Certificate.GetPublicKey()
            Dim keyParameter As New RsaKeyParameters(publicKey.IsPrivate, CType(publicKey, RsaKeyParameters).Modulus, CType(publicKey, RsaKeyParameters).Exponent)

            'Config el tipo de algoritmo para generar la encriptación
            Dim eng As New OaepEncoding(New RsaEngine(), New Org.BouncyCastle.Crypto.Digests.Sha256Digest(),
                                        New Org.BouncyCastle.Crypto.Digests.Sha256Digest(), Nothing)
            eng.Init(False, keyParameter)

            'Desencriptar
            Dim descifrar As Byte() = eng.ProcessBlock(cadenaByte, 0, cadenaByte.Length)

            'Pasar array de bytes a string nuevamente
            Dim textoDescifrado As String = Encoding.UTF8.GetString(descifrar)

            Return textoDescifrado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Firmar(cadenaAFirmar As String) As String
        Dim storeCert As New Pkcs.Pkcs12Store
        Dim certStream As Stream

        Try
            'Abrimos el archivo P12 que se enviará al constructor
            certStream = New FileStream(_CertArchivo, FileMode.Open, FileAccess.Read)
            'Cargamos el certificado p12
            storeCert.Load(certStream, _CertContrasenia.ToCharArray())
            certStream.Close()

            'Pasamos a Byte la cadena que se requiere encriptar
            Dim lByteDatos As Byte() = Encoding.UTF8.GetBytes(cadenaAFirmar)

            'Obtenemos la llave privada del certificado
            Dim privateKey As AsymmetricKeyParameter = storeCert.GetKey(_CertAlias).Key
            Dim keyParameter As New RsaKeyParameters(privateKey.IsPrivate, CType(privateKey, RsaPrivateCrtKeyParameters).Modulus, CType(privateKey, RsaPrivateCrtKeyParameters).Exponent)

            'Armamos y configuramos el objeto a firmar
            Dim signer As ISigner = SignerUtilities.GetSigner("SHA256withRSA")
            signer.Init(True, keyParameter)
            signer.BlockUpdate(lByteDatos, 0, lByteDatos.Length)

            'Obtenemos la firma
            Dim firma As Byte() = signer.GenerateSignature()

            'Convertimos la firma en BASE-64 para poder almacenarla en una base de datos
            Dim firmaTextoBASE64 As String = Convert.ToBase64String(firma)

            Return firmaTextoBASE64
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function FirmaValidar(cadenaAFirmar As String, cadenaFirmada As String) As Boolean
        Dim storeCert As New Pkcs.Pkcs12Store
        Dim certStream As Stream

        Try
            'Abrimos el archivo P12 que se enviará al constructor
            certStream = New FileStream(_CertArchivo, FileMode.Open, FileAccess.Read)
            'Cargamos el certificado p12
            storeCert.Load(certStream, _CertContrasenia.ToCharArray())
            certStream.Close()

            'Obtenemos la llave de publico del certificado
            Dim publicKey As AsymmetricKeyParameter = storeCert.GetCertificate(_CertAlias).Certificate.GetPublicKey()
            Dim keyParameter As New RsaKeyParameters(publicKey.IsPrivate, CType(publicKey, RsaKeyParameters).Modulus, CType(publicKey, RsaKeyParameters).Exponent)

            'Armamos y configuramos el objeto a firmar
            Dim signer As ISigner = SignerUtilities.GetSigner("SHA256withRSA")
            signer.Init(False, keyParameter)

            'Convertimos la firma de BASE-64 a arreglo de bytes
            Dim firma As Byte() = Convert.FromBase64String(cadenaFirmada)

            'Pasar la cadena a arreglo de bytes
            Dim lByteDatos As Byte() = Encoding.UTF8.GetBytes(cadenaAFirmar)

            'Firmamos los datos
            signer.BlockUpdate(lByteDatos, 0, lByteDatos.Length)

            'Devolvemos true o false si la firma es válida
            Dim resultadoFirmaValida As Boolean = signer.VerifySignature(firma)

            Return resultadoFirmaValida
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function MostrarCertificados() As String
        Dim storeCert As New Pkcs.Pkcs12Store
        Dim certStream As Stream

        Try
            'Abrimos el archivo P12 que se enviará al constructor
            certStream = New FileStream(_CertArchivo, FileMode.Open, FileAccess.Read)
            'Cargamos el certificado p12
            storeCert.Load(certStream, _CertContrasenia.ToCharArray())
            certStream.Close()

            Dim [alias] As String
            Dim strClave As String
            Dim strResultado As String = ""

            For Each [alias] In storeCert.Aliases
                If storeCert.IsKeyEntry([alias]) Then
                    strClave = IIf(storeCert.GetKey([alias]).Key.IsPrivate, "Si", "No")
                Else
                    strClave = "No"
                End If
                strResultado &= "Alias -->> [" & [alias] & "], ¿Llave privada? -->> [" & strClave & "]" & vbCrLf & vbCrLf
            Next

            Return strResultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
