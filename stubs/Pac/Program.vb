' Stand-in for the PAC's stamping web service (SOAP operation timbrar), which can't be had on
' these machines. It does a PAC's work for real on 127.0.0.1: checks the account, checks that
' the document is a well-formed CFDI 3.3 whose Sello verifies with its own Certificado over the
' original string from the project's XSLT, then adds a TimbreFiscalDigital 1.1 signed with the
' stand-in's own key, and answers with the stamped XML and the SAT verification QR code.
'
'   Pac <port> <user> <password> <PAC RFC> <own certificate .pfx> <.pfx password> <cadenaoriginal_3_3.xslt>
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl

Module Program

    Private Const NsServicio As String = "http://timbrado.ws.cfdi.solucionfactible.com"
    Private Const NsTipos As String = "http://timbrado.ws.cfdi.solucionfactible.com/xsd"
    Private Const NsCfdi As String = "http://www.sat.gob.mx/cfd/3"
    Private Const NsTfd As String = "http://www.sat.gob.mx/TimbreFiscalDigital"

    Private Usuario, Clave, RfcPac As String
    Private CertificadoPac As X509Certificate2
    Private NoCertificadoPac As String
    Private ReadOnly Cadena As New XslCompiledTransform
    Private ReadOnly SinBom As New UTF8Encoding(False)

    Function Main(ByVal args As String()) As Integer
        If args.Length < 7 Then
            Console.Error.WriteLine("Pac <port> <user> <password> <PAC RFC> <certificate.pfx> <pfx password> <cadenaoriginal_3_3.xslt>")
            Return 2
        End If
        Usuario = args(1) : Clave = args(2) : RfcPac = args(3)
        CertificadoPac = New X509Certificate2(args(4), args(5), X509KeyStorageFlags.Exportable)
        NoCertificadoPac = NumeroCertificado(CertificadoPac)
        Cadena.Load(args(6))
        Dim oyente As New HttpListener
        oyente.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        oyente.Start()
        Console.WriteLine("PAC stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim contexto = oyente.GetContext()
            Try
                Atender(contexto)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                contexto.Response.StatusCode = 500
                contexto.Response.Close()
            End Try
        Loop
    End Function

    ' The serial number is the hex of the certificate number's ASCII digits, as SAT issues them.
    Private Function NumeroCertificado(ByVal cert As X509Certificate2) As String
        Dim hex = cert.GetSerialNumberString()
        Dim numero As New StringBuilder
        For i = 1 To hex.Length - 1 Step 2
            numero.Append(hex(i))
        Next
        Return numero.ToString()
    End Function

    Private Sub Atender(ByVal contexto As HttpListenerContext)
        Dim peticion As New XmlDocument
        peticion.Load(contexto.Request.InputStream)
        Dim ns As New XmlNamespaceManager(peticion.NameTable)
        ns.AddNamespace("t", NsServicio)
        Dim nodo = peticion.SelectSingleNode("//t:timbrar", ns)
        Dim respuesta As String
        If nodo Is Nothing Then
            contexto.Response.StatusCode = 500
            respuesta = "<s:Fault><faultcode>s:Client</faultcode><faultstring>Operación no soportada por el servicio de pruebas.</faultstring></s:Fault>"
        Else
            Dim texto = Function(nombre As String) nodo.SelectSingleNode("t:" & nombre, ns)?.InnerText
            respuesta = "<ns:timbrarResponse xmlns:ns=""" & NsServicio & """><ns:return xmlns:ax=""" & NsTipos & """>" &
                Timbrar(texto("usuario"), texto("password"), texto("cfdi"), texto("zip")) & "</ns:return></ns:timbrarResponse>"
        End If
        Dim bytes = SinBom.GetBytes("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" & respuesta & "</s:Body></s:Envelope>")
        contexto.Response.ContentType = "text/xml; charset=utf-8"
        contexto.Response.ContentLength64 = bytes.Length
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
        contexto.Response.Close()
    End Sub

    Private Function Elemento(ByVal nombre As String, ByVal valor As String) As String
        Return "<ax:" & nombre & ">" & System.Security.SecurityElement.Escape(valor) & "</ax:" & nombre & ">"
    End Function

    ' The CFDICertificacion for one request: account, document and seal checked, then stamped.
    Private Function Timbrar(ByVal usuarioPeticion As String, ByVal clavePeticion As String, ByVal cfdi64 As String, ByVal zip As String) As String
        If usuarioPeticion <> Usuario OrElse clavePeticion <> Clave Then
            Return Elemento("mensaje", "Usuario o contraseña inválidos") & Elemento("status", "401")
        End If
        Dim fallo = Function(status As String, mensaje As String) Elemento("mensaje", "Error en el timbrado") &
            "<ax:resultados>" & Elemento("mensaje", mensaje) & Elemento("status", status) & "</ax:resultados>" & Elemento("status", "200")
        If zip = "true" Then Return fallo("303", "El servicio de pruebas no recibe documentos comprimidos")
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Try
            doc.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(cfdi64)))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is ArgumentNullException
            Return fallo("301", "El documento no es un XML bien formado: " & ex.Message)
        End Try
        Dim raiz = doc.DocumentElement
        If raiz.LocalName <> "Comprobante" OrElse raiz.NamespaceURI <> NsCfdi OrElse raiz.GetAttribute("Version") <> "3.3" Then
            Return fallo("301", "El documento no es un CFDI 3.3")
        End If
        Dim sello = raiz.GetAttribute("Sello")
        Try
            Dim certEmisor As New X509Certificate2(Convert.FromBase64String(raiz.GetAttribute("Certificado")))
            Dim original As New StringWriter
            Cadena.Transform(doc, Nothing, original)
            Dim rsa = DirectCast(certEmisor.PublicKey.Key, RSA)
            If Not rsa.VerifyData(Encoding.UTF8.GetBytes(original.ToString()), Convert.FromBase64String(sello), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                Return fallo("302", "El sello del emisor no corresponde a la cadena original")
            End If
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
            Return fallo("302", "Sello o certificado del emisor inválido: " & ex.Message)
        End Try

        Dim uuid = Guid.NewGuid().ToString().ToUpperInvariant()
        Dim fecha = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")
        Dim cadenaTimbre = "||1.1|" & uuid & "|" & fecha & "|" & RfcPac & "|" & sello & "|" & NoCertificadoPac & "||"
        Dim llave = CertificadoPac.GetRSAPrivateKey()
        Dim selloSat = Convert.ToBase64String(llave.SignData(Encoding.UTF8.GetBytes(cadenaTimbre), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
        Dim complemento = doc.CreateElement("cfdi", "Complemento", NsCfdi)
        Dim tfd = doc.CreateElement("tfd", "TimbreFiscalDigital", NsTfd)
        tfd.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", NsTfd & " http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd")
        For Each par In {("Version", "1.1"), ("UUID", uuid), ("FechaTimbrado", fecha), ("RfcProvCertif", RfcPac), ("SelloCFD", sello), ("NoCertificadoSAT", NoCertificadoPac), ("SelloSAT", selloSat)}
            tfd.SetAttribute(par.Item1, par.Item2)
        Next
        complemento.AppendChild(tfd)
        raiz.AppendChild(complemento)
        Dim salida As New MemoryStream
        Using w = XmlWriter.Create(salida, New XmlWriterSettings With {.Encoding = SinBom})
            doc.Save(w)
        End Using

        Dim emisor = raiz.Item("Emisor", NsCfdi), receptor = raiz.Item("Receptor", NsCfdi)
        Dim qrTexto = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" & uuid &
            "&re=" & emisor?.GetAttribute("Rfc") & "&rr=" & receptor?.GetAttribute("Rfc") &
            "&tt=" & raiz.GetAttribute("Total") & "&fe=" & sello.Substring(Math.Max(0, sello.Length - 8))
        Dim escritor As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.QR_CODE,
            .Options = New ZXing.Common.EncodingOptions With {.Width = 300, .Height = 300, .Margin = 1}}
        Dim png As New MemoryStream
        Using imagen = escritor.Write(qrTexto)
            imagen.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using

        Return Elemento("mensaje", "Proceso de timbrado exitoso") & "<ax:resultados>" &
            Elemento("cadenaOriginal", cadenaTimbre) &
            Elemento("certificadoSAT", Convert.ToBase64String(CertificadoPac.Export(X509ContentType.Cert))) &
            Elemento("cfdiTimbrado", Convert.ToBase64String(salida.ToArray())) &
            Elemento("fechaTimbrado", fecha) &
            Elemento("mensaje", "Comprobante timbrado satisfactoriamente") &
            Elemento("qrCode", Convert.ToBase64String(png.ToArray())) &
            Elemento("selloSAT", selloSat) &
            Elemento("status", "200") &
            Elemento("uuid", uuid) &
            Elemento("versionTFD", "1.1") &
            "</ax:resultados>" & Elemento("status", "200")
    End Function

End Module
