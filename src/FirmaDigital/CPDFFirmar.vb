Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading.Tasks
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Store
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

' Firma digital de PDF (PKCS#7 / CMS separado) con el certificado P12 del cobrador,
' con la firma visual (CERTIFICADO.FIRMAIMG) estampada en las páginas
Public Class CPDFFirmar
    Implements IDigitalSigner

    Private ReadOnly llavePrivada As AsymmetricKeyParameter
    Private ReadOnly cadenaCert As New List(Of X509Certificate)
    Private ReadOnly nombreCert As String
    Private tamanioFirma As Integer

    ' Ancho de la firma visual en puntos y margen desde el borde de la página
    Private Const AnchoSello As Double = 150
    Private Const Margen As Double = 36

    Public Sub New(certStream As Stream, certPassword As String)
        ' Se deja el stream donde estaba: quien llama lo vuelve a leer
        Dim posicion As Long = certStream.Position
        Dim storeCert As New Pkcs12Store(certStream, certPassword.ToCharArray())
        certStream.Position = posicion

        Dim [alias] As String = storeCert.Aliases.Cast(Of String)().
                FirstOrDefault(Function(a) storeCert.IsKeyEntry(a))
        If [alias] Is Nothing Then Throw New Exception("No se encontró una clave privada válida en el certificado.")

        llavePrivada = storeCert.GetKey([alias]).Key
        For Each entrada As X509CertificateEntry In storeCert.GetCertificateChain([alias])
            cadenaCert.Add(entrada.Certificate)
        Next
        Dim cn = cadenaCert(0).SubjectDN.GetValueList(Org.BouncyCastle.Asn1.X509.X509Name.CN)
        nombreCert = If(cn.Count > 0, CStr(cn(0)), [alias])
    End Sub

    ' Firma todas las páginas: la firma visual se estampa en cada una y la firma digital cubre el documento entero
    Public Sub Todo(origen As String, destino As String, codCobrador As Integer, codEmpresa As Integer, cnn As SqlConnection)
        Dim firmaImg As Byte() = TraerFirmaVisual(cnn, codCobrador, codEmpresa)

        Using documento As PdfDocument = PdfReader.Open(origen, PdfDocumentOpenMode.Modify)
            Using imagen As XImage = XImage.FromStream(New MemoryStream(firmaImg))
                Dim alto As Double = AnchoSello * imagen.PixelHeight / imagen.PixelWidth
                Dim rect As XRect = Nothing

                For Each pagina As PdfPage In documento.Pages
                    rect = New XRect(pagina.Width.Point - Margen - AnchoSello, pagina.Height.Point - Margen - alto, AnchoSello, alto)
                    Using gfx As XGraphics = XGraphics.FromPdfPage(pagina, XGraphicsPdfPageOptions.Append)
                        gfx.DrawImage(imagen, rect)
                    End Using
                Next

                ' El campo de firma queda sobre la firma visual de la última página (su rectángulo va en coordenadas PDF, desde abajo)
                Dim opciones As New DigitalSignatureOptions With {
                    .PageIndex = documento.PageCount - 1,
                    .Rectangle = New XRect(rect.X, Margen, AnchoSello, alto),
                    .AppearanceHandler = New SelloVisual(firmaImg)
                }
                DigitalSignatureHandler.ForDocument(documento, Me, opciones)
                documento.Save(destino)
            End Using
        End Using
    End Sub

    Private Function TraerFirmaVisual(cnn As SqlConnection, codCobrador As Integer, codEmpresa As Integer) As Byte()
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandText = "SELECT FIRMAIMG FROM CERTIFICADO WHERE CODEMPRESA = @CODEMPRESA AND CODCOBRADOR = @CODCOBRADOR"
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.Parameters.AddWithValue("@CODCOBRADOR", codCobrador)
            Try
                If cnn.State <> ConnectionState.Open Then cnn.Open()
                Dim resultado = cmd.ExecuteScalar()
                If resultado Is Nothing OrElse IsDBNull(resultado) Then Throw New Exception("El cobrador no tiene firma visual guardada.")
                Return CType(resultado, Byte())
            Finally
                cnn.Close()
            End Try
        End Using
    End Function

    Public ReadOnly Property CertificateName As String Implements IDigitalSigner.CertificateName
        Get
            Return nombreCert
        End Get
    End Property

    Public Function GetSignatureSizeAsync() As Task(Of Integer) Implements IDigitalSigner.GetSignatureSizeAsync
        ' El tamaño de la firma CMS no depende del contenido firmado
        If tamanioFirma = 0 Then tamanioFirma = FirmarCms(New Byte() {}).Length
        Return Task.FromResult(tamanioFirma)
    End Function

    Public Function GetSignatureAsync(stream As Stream) As Task(Of Byte()) Implements IDigitalSigner.GetSignatureAsync
        ' Se lee todo de una vez: así PDFsharp toma los rangos desde el principio del archivo
        Dim datos(CInt(stream.Length) - 1) As Byte
        stream.Read(datos, 0, datos.Length)
        Return Task.FromResult(FirmarCms(datos))
    End Function

    ' PKCS#7 separado (SHA-256 con RSA) sobre los rangos del PDF, con la cadena de certificados
    Private Function FirmarCms(datos As Byte()) As Byte()
        Dim generador As New CmsSignedDataGenerator()
        generador.AddSigner(llavePrivada, cadenaCert(0), CmsSignedGenerator.DigestSha256)
        generador.AddCertificates(X509StoreFactory.Create("Certificate/Collection", New X509CollectionStoreParameters(cadenaCert)))
        Return generador.Generate(New CmsProcessableByteArray(datos), False).GetEncoded()
    End Function

    ' Apariencia del campo de firma: la imagen de FIRMAIMG
    Private Class SelloVisual
        Implements IAnnotationAppearanceHandler

        Private ReadOnly imagen As Byte()

        Public Sub New(imagen As Byte())
            Me.imagen = imagen
        End Sub

        Public Sub DrawAppearance(gfx As XGraphics, rect As XRect) Implements IAnnotationAppearanceHandler.DrawAppearance
            Using img As XImage = XImage.FromStream(New MemoryStream(imagen))
                gfx.DrawImage(img, 0, 0, rect.Width, rect.Height)
            End Using
        End Sub
    End Class
End Class
