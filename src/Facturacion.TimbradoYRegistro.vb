Imports System.Data.SqlClient
Imports ZXing
Imports System.IO
Imports System.ServiceModel
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Xsl

Partial Public Class Facturacion

    ''' <summary>
    ''' Returns False at once when the schema check fails or when the Certificado attribute cannot
    ''' be read as a certificate. Otherwise each later check only clears bcfdValido, so every check
    ''' runs and the result combines them all. CFDICompleto, esquemaCFDv3, xsltCadenaoriginal and
    ''' the signing certificate fields must be set before the call.
    ''' </summary>
    Public Function Valida33() As Boolean
        Dim certFiel As X509Certificate2
        Dim origenFiel As String
        Dim bcfdValido As Boolean
        bcfdValido = True


        ' Reset before each run because ValidationEventHandler only ever sets it to False.
        validSchema = True

        'Valida esquema
        Dim manejadorValidacion As New System.Xml.Schema.ValidationEventHandler(AddressOf ValidationEventHandler)
        CFDICompleto.Schemas.Add("http://www.sat.gob.mx/cfd/3", esquemaCFDv3)
        CFDICompleto.Validate(manejadorValidacion)

        If validSchema = False Then Return False

        Dim sc As New MemoryStream
        Dim scWriter As New XmlTextWriter(sc, UTF8withoutBOM)
        CFDICompleto.Save(scWriter)

        'Validar Cadena Original
        'ETapa 1 -- Certificado del Emisor
        Dim attrsComprobante As XmlAttributeCollection = CFDICompleto.GetElementsByTagName("Comprobante", "http://www.sat.gob.mx/cfd/3")(0).Attributes
        Try
            ' Certificado holds the certificate as base64; bad base64, or bytes that are not a
            ' certificate, end the check with False.
            certFiel = New X509Certificate2(System.Convert.FromBase64String(attrsComprobante("Certificado").Value))
        Catch excepcion As System.Exception
            Return False
        End Try

        ' A certificate read from the document that carries a private key marks it invalid, but
        ' checking continues.
        If certFiel.HasPrivateKey = True Then bcfdValido = False

        Dim buffernumCertEmisor As String = ""
        ' GetSerialNumberString gives the serial as hex, two characters per byte. The loop keeps
        ' the characters at 0-based positions 1, 3, 5 and so on, the second of each pair. For hex
        ' "3330303031" it keeps "30001", which is then compared as text with NoCertificado.
        Dim numeroCertificadoSello As String = certFiel.GetSerialNumberString()
        Dim lengnumeroCertificadoSello As Short

        lengnumeroCertificadoSello = numeroCertificadoSello.Length
        For i As Short = 1 To lengnumeroCertificadoSello
            If i Mod 2 = 1 Then buffernumCertEmisor = buffernumCertEmisor & numeroCertificadoSello(i)
        Next

        If buffernumCertEmisor <> attrsComprobante("NoCertificado").Value Then
            bcfdValido = False
        End If
        'ETAPA 4 Cadena Original
        Dim bufferCadOri As New MemoryStream
        Dim CadenaOriginalWriter As New XmlTextWriter(bufferCadOri, UTF8withoutBOM)

        ' The stylesheet in xsltCadenaoriginal turns the serialized document into the cadena
        ' original, written as text into bufferCadOri.
        Dim myXslTrans As New XslCompiledTransform
        myXslTrans.Load(xsltCadenaoriginal)

        ' Save left the stream at its end; without rewinding, the XPathDocument would get no input
        ' and fail.
        sc.Position = 0
        Dim reader As XPath.XPathDocument
        reader = New XPath.XPathDocument(sc)
        myXslTrans.Transform(reader, CadenaOriginalWriter)
        bufferCadOri.Position = 0

        origenFiel = System.Text.Encoding.UTF8.GetString(bufferCadOri.ToArray)
        ' The writer escapes the transform's text output as XML. These replacements give back the
        ' literal characters, and origenFiel is the text that gets signed below.
        origenFiel = Replace(origenFiel, "&amp;", "&")
        origenFiel = Replace(origenFiel, "&lt;", "<")
        origenFiel = Replace(origenFiel, "&gt;", ">")
        origenFiel = Replace(origenFiel, "&quot;", Chr(34))
        origenFiel = Replace(origenFiel, "&apos;", "'")
        bufferCadOri = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(origenFiel))

        Try
            Dim certSello As X509Certificate2
            Dim clavePrivada As System.Security.Cryptography.RSACryptoServiceProvider, clave As System.Security.Cryptography.RSACryptoServiceProvider
            Dim bytes() As Byte
            Dim SelloDigital() As Byte
            Dim origen As String
            'Archivos
            certSello = New X509Certificate2(mcertificadoSello, mclaveCertSello, X509KeyStorageFlags.Exportable)

            origen = origenFiel
            ' A key that is not an RSA CryptoServiceProvider key makes this cast, or the export,
            ' throw, which marks the document invalid.
            clavePrivada = CType(certSello.PrivateKey(), System.Security.Cryptography.RSACryptoServiceProvider)
            'Ahora validamos el sello digital
            clave = New System.Security.Cryptography.RSACryptoServiceProvider
            clave.ImportParameters(clavePrivada.ExportParameters(True))

            'Validamos el sello digital
            bytes = System.Text.Encoding.UTF8.GetBytes(origen)

            'Ccontrol/asignacion sello
            SelloDigital = clave.SignData(bytes, "SHA256")
            ' Signs the UTF-8 bytes of the cadena original with SHA-256 and verifies that
            ' signature with the same key. A failed verify, or any exception in this block, only
            ' clears bcfdValido.
            If clave.VerifyData(bytes, "SHA256", SelloDigital) = False Then
                bcfdValido = False
            End If

        Catch excepcion As System.Exception
            bcfdValido = False
            WriteErrorLog(excepcion.Message)
        End Try

        Return bcfdValido

    End Function

    ''' <summary>
    ''' XmlDocument.Validate calls this once per problem found. Errors and warnings are both logged
    ''' and both clear validSchema, so Valida33 also rejects a document that has only warnings.
    ''' </summary>
    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        Select Case e.Severity
            Case XmlSeverityType.Error
                mDllMsg = "Valida -- Error: {0}" & e.Message
                WriteErrorLog(mDllMsg)
            Case XmlSeverityType.Warning
                mDllMsg = "Valida -- Warning: {0}" & e.Message
                WriteErrorLog(mDllMsg)
        End Select
        validSchema = False
    End Sub

#Region "Timbra"

    ''' <summary>
    ''' Sends the file at cfdiXmlTemp to the stamping service. On success it saves the stamped XML
    ''' to cfdiXmlTimb, fills the UUID, SAT seal, certificate, QR and invoice fields, and deletes
    ''' the temporary file. The outcome is reported through flags, not exceptions: a rejected status
    ''' sets mBolErr, a result count other than one sets mBolErr and mBolProcessError, and an
    ''' exception sets only mBolProcessError, leaving mBolErr as it was.
    ''' </summary>
    Public Sub TimbraCFDI33()
        Dim com_timbrado_pac As com.sf.ws.Timbrado.TimbradoPortTypeClient = Nothing

        ' Mid is 1-based, so this reads the 11th character of mVecRfc. "1" selects test_endpoint;
        ' any other value, or a string shorter than 11, selects prod_endpoint. The client is built
        ' outside the Try, so a failure here reaches the caller and the Finally below does not
        ' run.
        If Mid(mVecRfc, 11, 1) = "1" Then
            com_timbrado_pac = New com.sf.ws.Timbrado.TimbradoPortTypeClient(test_endpoint)
        Else
            com_timbrado_pac = New com.sf.ws.Timbrado.TimbradoPortTypeClient(prod_endpoint)
        End If

        Try
            Dim cfdi_xml_bytes() As Byte

            ' ReadAllText decodes the file by its byte-order mark, or as UTF-8 when there is none,
            ' and the text is re-encoded as UTF-8 without a mark before sending.
            cfdi_xml_bytes = Encoding.UTF8.GetBytes(File.ReadAllText(cfdiXmlTemp))

            Dim cfdi_timbrado As com.sf.ws.Timbrado.CFDICertificacion = com_timbrado_pac.timbrar(mUsuPac, mPswPac, cfdi_xml_bytes,
                                                                                                 False)


            ' Three checks must all pass: the call's status, exactly one result, and that result's
            ' status. A null resultados makes Length throw, which lands in the outer Catch.
            If cfdi_timbrado.status = 200 Then
                If cfdi_timbrado.resultados.Length = 1 Then
                    If cfdi_timbrado.resultados(0).status = 200 Then
                        'Si lo logro timbrar correctamente
                        CFDITimbrado.LoadXml(System.Text.Encoding.UTF8.GetString(cfdi_timbrado.resultados(0).cfdiTimbrado))
                        ' This is set after LoadXml, so it does not change how the stamped text
                        ' was parsed, only how the Save calls below write it.
                        CFDITimbrado.PreserveWhitespace = False

                        'Salvarlo en el file system:
                        CFDITimbrado.Save(cfdiXmlTimb)

                        'Save the response to data layer for report
                        mUuid = cfdi_timbrado.resultados(0).uuid
                        ' The QR image bytes are kept as base64 in mQrCodeImg and decoded back
                        ' below to read the code's text.
                        mQrCodeImg = Convert.ToBase64String(cfdi_timbrado.resultados(0).qrCode)
                        mSelloSat = cfdi_timbrado.resultados(0).selloSAT
                        mFecCert = cfdi_timbrado.resultados(0).fechaTimbrado.Value
                        mCadOriCerSat = cfdi_timbrado.resultados(0).cadenaOriginal
                        mCertSat = cfdi_timbrado.resultados(0).certificadoSAT

                        'Valores para el evento
                        cfdiTimTxt = Encoding.UTF8.GetString(cfdi_timbrado.resultados(0).cfdiTimbrado)
                        ' These lookups match qualified names with the cfdi prefix, so they find
                        ' nothing if the stamped XML uses another prefix. A missing element or
                        ' attribute throws NullReferenceException; the outer Catch then logs it
                        ' and sets mBolProcessError, after the file was already saved.
                        mCliRfc = CFDITimbrado.GetElementsByTagName("cfdi:Receptor")(0).Attributes("Rfc").Value
                        totalCFDI = CFDITimbrado.GetElementsByTagName("cfdi:Comprobante")(0).Attributes("Total").Value
                        mDllFolio = CFDITimbrado.GetElementsByTagName("cfdi:Comprobante")(0).Attributes("Folio").Value
                        mDllSerie = CFDITimbrado.GetElementsByTagName("cfdi:Comprobante")(0).Attributes("Serie").Value
                        mDllUUID = mUuid

                        mDllMsg = cfdi_timbrado.mensaje
                        mDllStatus = "200"

                        ' The line is the serie plus the folio padded to eight digits: serie "A"
                        ' and folio "123" give "A00000123 UUID:" followed by the UUID. The same
                        ' line goes to both logs.
                        WriteFactLog(mDllSerie & mDllFolio.PadLeft(8, "0"c) & " " & "UUID:" & mDllUUID)
                        WriteErrorLog(mDllSerie & mDllFolio.PadLeft(8, "0"c) & " " & "UUID:" & mDllUUID)

                        'Convertirlo a cadena de bits
                        Try
                            Dim codigo As Byte() = Convert.FromBase64String(mQrCodeImg)
                            Dim stream As New MemoryStream(codigo, 0, codigo.Length)
                            Dim barcodeResult1 As New ZXing.BarcodeReader

                            Dim myImage As New System.Drawing.Bitmap(stream)
                            ' ZXing reads the QR image to put its encoded text into mQrcode.
                            ' Decode gives Nothing when no code is found, so ToString throws, the
                            ' error is logged, and mQrcode keeps its earlier value.
                            mQrcode = barcodeResult1.Decode(myImage).ToString
                        Catch ex As Exception
                            mDllMsg = ex.Message
                            WriteErrorLog(mDllMsg)
                        End Try


                        Try  'Guardar PNG en archivo
                            ' Writes the QR bytes as received under mPathDocs, named after mFac; a
                            ' failure is only logged.
                            File.WriteAllBytes(mPathDocs & "\" & mFac & ".jpg", cfdi_timbrado.resultados(0).qrCode)
                        Catch ex As Exception
                            mDllMsg = ex.Message
                            WriteErrorLog(mDllMsg)
                        End Try

                        Try
                            ' Writes the same file as the Save above. Here a failure is only
                            ' logged, while a failure of that first Save skips all of this and
                            ' goes to the outer Catch.
                            CFDITimbrado.Save(cfdiXmlTimb)
                        Catch ex As Exception
                            mDllMsg = ex.Message
                            WriteErrorLog(mDllMsg)
                        End Try

                        ' The temporary input is deleted only on this success path, and any
                        ' failure is ignored; after a rejection or an exception, the file at
                        ' cfdiXmlTemp stays.
                        Try
                            'borrar el temporal
                            File.Delete(cfdiXmlTemp)
                        Catch ex As Exception
                        End Try
                        ' Reached once stamping succeeded, even if the QR decode, the QR file, the
                        ' second save or the delete above failed; those failures only leave their
                        ' message in mDllMsg.
                        mBolErr = False

                    Else
                        ' A rejected result sets mBolErr with no log entry and leaves mDllMsg
                        ' unchanged; the outer status check below does the same.
                        mBolErr = True
                    End If
                Else
                    mBolErr = True
                    mDllMsg = cfdi_timbrado.mensaje.ToString()
                    WriteErrorLog(mDllMsg)
                    mBolProcessError = True
                End If
            Else
                mBolErr = True
            End If
        Catch ex As Exception
            mDllMsg = "Timbrado " & ex.Message
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
        Finally
            ' The channel is released after every call; a faulted one can only be aborted.
            Try
                com_timbrado_pac.Close()
            Catch ex As Exception
                com_timbrado_pac.Abort()
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Strips empty attributes from CFDICompleto, keeping Sello, NoCertificado and Certificado even
    ''' when they are empty, then reloads the result into CFDICompleto. Load replaces the whole
    ''' document, including any XML declaration, so a 1.0 UTF-8 declaration is inserted again before
    ''' the root afterwards.
    ''' </summary>
    Public Sub remueveBlancos33()

        Dim xmlTmp As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(CFDICompleto.CreateNavigator().ReadSubtree())

        Dim elem As System.Xml.Linq.XElement = RemoveAllemptys33(xmlTmp.Root, True)
        CFDICompleto.Load(elem.CreateReader)

        Dim xmldec As XmlDeclaration = CFDICompleto.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        Dim root As XmlElement = CFDICompleto.DocumentElement
        CFDICompleto.InsertBefore(xmldec, root)
        CFDICompleto.PreserveWhitespace = False

    End Sub

    ''' <summary>
    ''' Walks the attributes from last to first and takes PreviousAttribute before Remove, since a
    ''' removed attribute no longer links to its siblings. Names are compared in upper case, so
    ''' "sello" is kept like "Sello". Only an exactly empty value is removed, not one made of
    ''' spaces: Descuento="" goes, Sello="" stays. The top call with True visits el.Descendants(),
    ''' every level below it, and each of those calls uses the default False, so no element is
    ''' processed twice.
    ''' </summary>
    Private Function RemoveAllemptys33(ByVal el As System.Xml.Linq.XElement, Optional ByVal includeChildNodes As Boolean = False) As System.Xml.Linq.XElement
        Dim attr As Object = el.LastAttribute
        While attr IsNot Nothing
            Dim l As Object = attr.PreviousAttribute
            If attr.Value = "" AndAlso attr.Name.ToString.ToUpper <> "SELLO" AndAlso attr.Name.ToString.ToUpper <> "NOCERTIFICADO" AndAlso attr.Name.ToString.ToUpper <> "CERTIFICADO" Then attr.Remove()
            attr = l
        End While
        If includeChildNodes Then
            For Each n As Object In el.Descendants()
                RemoveAllemptys33(n)
            Next
        End If
        Return el
    End Function

#End Region

    ''' <summary>
    ''' Sets decPorcIva from the second column of the RfcIvas row whose RfcIvas_ClaveIva matches
    ''' strClaveIva, with 16 as the default. No row, or any error before the read, leaves 16. A
    ''' value GetDecimal cannot read, such as DBNull, gives Nothing, the type's default. Errors are
    ''' swallowed. cnnBDRFCIva must already be open, since ExecuteReader does not open it.
    ''' </summary>
    Private Sub Leer_Iva()
        Try
            decPorcIva = 16

            strIvas = "SELECT * FROM RfcIvas WHERE RfcIvas_ClaveIva = " & PreparaStr(strClaveIva)
            cmdIvas = New SqlCommand(strIvas, cnnBDRFCIva)
            dapIvas.SelectCommand = New SqlCommand(strIvas, cnnBDRFCIva)
            darIvas = cmdIvas.ExecuteReader

            If darIvas.HasRows Then
                If darIvas.Read Then
                    Try
                        decPorcIva = darIvas.GetDecimal(1)
                    Catch ex As Exception
                        decPorcIva = Nothing
                    End Try
                End If
            End If

        Catch ex As Exception

        Finally
            cmdIvas.Dispose()
            dapIvas.Dispose()
            ' The reader is closed in the Finally; an open reader would block further commands on
            ' the same connection.
            If darIvas IsNot Nothing Then darIvas.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the query string for the QR data: re is modRfc, rr is mCliRfc, tt is the total and id
    ''' is the UUID, all in upper case. The total gets ten integer and six decimal digits, so a
    ''' totalCFDI of "1160.5" gives "0000001160.500000". Any error, such as a non-numeric total or
    ''' an unset field, returns the exception message in place of the query string.
    ''' </summary>
    Public Function Crear_QRstring()

        Try
            'FORMATO PARA MANDAR EL TOTAL al codigo QR
            total = String.Format("{0:0000000000.000000}", CDbl(totalCFDI))

            Return "?re=" & modRfc.ToUpper & "&rr=" & mCliRfc.ToUpper & "&tt=" & total & "&id=" & mUuid.ToUpper

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies each receptor value into its str holder and then into the matching mCli field. Each
    ''' copy has its own Try, so a failing one becomes "" without stopping the rest.
    ''' </summary>
    Private Sub Asignar_variables_Receptor()
        'Asigna variables a memoria
        'Rfc
        Try
            strRfc = txtrfc
        Catch ex As Exception
            strRfc = ""
        End Try
        mCliRfc = strRfc

        'Nombre
        Try
            strNom = txtNom
        Catch ex As Exception
            strNom = ""
        End Try
        mCliNom = strNom

        'domicilio
        Try
            strDom = txtDom
        Catch ex As Exception
            strDom = ""
        End Try
        mCliDom = strDom

        'Colonia
        Try
            strCol = txtCol
        Catch ex As Exception
            strCol = ""
        End Try
        mCliCol = strCol

        'Cp
        Try
            strCp = txtCp
        Catch ex As Exception
            strCp = ""
        End Try
        mCliCp = strCp

        'Email
        Try
            strEma = txtEma
        Catch ex As Exception
            strEma = ""
        End Try
        mCliEma = strEma

        'Número Externo
        Try
            strNum = txtNum
        Catch ex As Exception
            strNum = ""
        End Try
        mCliNum = strNum

        'Municipio
        Try
            strMun = txtMun
        Catch ex As Exception
            strMun = ""
        End Try
        mCliMun = strMun

        'Ciudad
        Try
            strCiu = txtCiu
        Catch ex As Exception
            strCiu = ""
        End Try
        mCliCiu = strCiu

        'Estado
        Try
            strEdo = txtEdo
        Catch ex As Exception
            strEdo = ""
        End Try
        mCliEdo = strEdo

        'Pais
        Try
            strPai = txtPai
        Catch ex As Exception
            strPai = ""
        End Try
        mCliPai = strPai

    End Sub

    ''' <summary>
    ''' Takes the next reference from Genera_referencia and pads it with leading zeros to
    ''' modintDigFac characters: with a width of 6 and a reference of 42, strReferencia is "000042".
    ''' </summary>
    Private Sub Proceso_Referencia()
        'Genera una referencia Consecutiva
        Genera_referencia()
        modReferencia = intRef
        'Para llenar con ceros la Las Referencias 
        If Len(intFolio) > modintDigFac Then modintDigFac = 8
        ' StrDup throws ArgumentException when the reference has more digits than the width, and
        ' nothing here catches it.
        strReferencia = StrDup(modintDigFac - Len(intRef.ToString), "0") + intRef.ToString

    End Sub

    ''' <summary>
    ''' Opens cnnBDRFCRef with mstrCnnBDRFC, runs strIncRef and takes its single value as the
    ''' reference in intRef and mintRef. A failure is swallowed and leaves both as they were; the
    ''' Finally closes and disposes the connection.
    ''' </summary>
    Private Sub Genera_referencia()
        Try
            cnnBDRFCRef.ConnectionString = mstrCnnBDRFC
            cnnBDRFCRef.Open()
            cmdRef = New SqlClient.SqlCommand(strIncRef, cnnBDRFCRef)
            intRef = cmdRef.ExecuteScalar
            mintRef = intRef

        Catch ex As Exception
        Finally
            cmdRef.Dispose()
            cnnBDRFCRef.Close()
            cnnBDRFCRef.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Gives the stamped invoice its final folio and writes that folio into the XML at mPathCfd
    ''' plus the old mFac. It then renames the file to serie, folio, date and client, and inserts
    ''' the invoice row into RfcFacturas. Any error is logged and sets mBolErr; a rename failure
    ''' alone is ignored.
    ''' </summary>
    Private Sub Grabar_factura()
        'Este proceso graba los datos del CFDI en la tabla de FACTURAS
        'Se usa para el rpt

        decPropina = 0
        Try

            mFacAnt = mFac

            strDocXmlAnt = mPathCfd & mFac & ".xml"

            Generar_FolioDespuesDeTimbrar() 'como no tenemos Serie en Ventas, hay uno consecutivo sin Serie
            'Para llenar con ceros la Ultima Factura 
            If Len(intFolio) > modintDigFac Then modintDigFac = 8
            ' Padding works as in Proceso_Referencia: width 8 and folio 123 give "00000123".
            ' mFeFol holds the number and mFac the padded text.
            strFolio = StrDup(modintDigFac - Len(intFolio.ToString), "0") + intFolio.ToString

            mFeFol = CInt(strFolio)
            mFac = strFolio
            mDoc = mFeSer & mFac & " " & mFec & " " & mCli

            'Actualiza numero de Folio en XML
            Dim xml As New XmlDocument
            Dim attrsComprobante As XmlAttributeCollection
            xml.Load(strDocXmlAnt)
            ' The lookup uses the namespace URI, so it works whatever prefix the file uses. The
            ' file is saved back in place before it is renamed.
            attrsComprobante = xml.GetElementsByTagName("Comprobante", "http://www.sat.gob.mx/cfd/3")(0).Attributes

            attrsComprobante("Folio").Value = intFolio

            xml.Save(strDocXmlAnt)


            'Fin Actualizar
            strDocXml = mPathCfd & mFeSer & mFac & " " & mFec & " " & mCli & ".xml"
            Try
                ' A failed rename is ignored, but strDocXml already holds the new name.
                Rename(strDocXmlAnt, strDocXml)
            Catch ex As Exception
            End Try

            ' mFecCert, set by TimbraCFDI33, is rewritten in the form yyyy-MM-ddTHH:mm:ss. Text
            ' that CDate cannot parse throws and goes to the Catch.
            mFecCert = Format(CDate(mFecCert), "yyyy-MM-ddTHH:mm:ss")

            mFolNot = CInt(mFolX)
            strFechaG = Format(Now(), "yyyyMMdd HH:mm:ss")
            strFecTkt = Format(mdatFecTkt.Date, "yyyyMMdd HH:mm:ss")
            ' Rounded with the midpoint going away from zero: 10.125 becomes 10.13.
            decSubY = claRedondeo.Redondeo(mdecSubTotal, 2)
            decIvaY = claRedondeo.Redondeo(mdecIva, 2)
            'Según el nuevo parámetro de la configuración: Factura SIEMPRE en una Exhibición
            mMetPag = "PUE" & mLoc
            ' The values are positional. With no column list, their order must match the table's
            ' columns, so adding or moving one shifts every later value.
            strFacturas = "INSERT INTO RfcFacturas VALUES (" &
                PreparaStr(mintFolio) & "," &
                PreparaStr(mCliRfc) & "," &
                PreparaStr(strFechaG) & "," &
                PreparaStr(decSubY) & "," &
                PreparaStr(decIvaY) & "," &
                PreparaStr(mdecPro) & "," &
                PreparaStr(0) & "," &
                PreparaStr(0) & "," &
                PreparaStr(mFolNot) & "," &
                PreparaStr(mStaFac) & "," &
                PreparaStr(mintRef) & "," &
                PreparaStr("") & "," &
                PreparaStr("") & "," &
                PreparaStr(mMetPag) & "," &
                PreparaStr(mFeCadOri) & "," &
                PreparaStr(mFeSelDig) & "," &
                PreparaStr(mFeFecDoc) & "," &
                PreparaStr(mFeNumCer) & "," &
                PreparaStr(mFeNumApr) & "," &
                PreparaStr(mFeAnoApr) & "," &
                PreparaStr(mFeSer) & "," &
                PreparaStr(mdecSubTotal) & "," &
                PreparaStr("1") & "," &
                PreparaStr(strFechaG) & "," &
                PreparaStr("F") & "," &
                PreparaStr(mCveRfc) & "," &
                PreparaStr("0") & "," &
                PreparaStr(mUuid) & "," &
                PreparaStr(mFecCert) & "," &
                PreparaStr(mQrcode) & "," &
                PreparaStr(mCadOriCerSat) & "," &
                PreparaStr(mSelloSat) & "," &
                PreparaStr(mCertSat) & "," &
                PreparaStr(0) & "," &
                PreparaStr(modTca) & "," &
                PreparaStr("0") & "," &
                PreparaStr(mMetPagWeb) & "," &
                PreparaStr("0000") & "," &
                PreparaStr("2") & "," &
                PreparaStr("0") & "," &
                PreparaStr(strFecTkt) & "," &
                PreparaStr(mdecDsc) & "," &
                PreparaStr("0") & ")"
            dapFacturas.InsertCommand = New SqlCommand(strFacturas, cnnBDRFC)
            strDatos = strFacturas
            Actualiza_datos()

        Catch ex As Exception
            ' GenerateCFDI() reads mBolErr, as it does when Actualiza_datos fails.
            WriteErrorLog("Grabar factura: " + ex.Message)
            mBolErr = True
        Finally
            dapFacturas.Dispose()
        End Try

    End Sub

End Class
