' Builds and signs a CFDI 3.3 income invoice as XML. CreaCFDI33_XMLWriter writes the Comprobante
' with an XmlWriter, using values from modVars and the rows of modVars.davCardex, and writes each
' row's tax and display text back into that row. It then loads the text into the shared
' CFDICompleto document, saves an unsigned copy to disk and patches SubTotal and Total.
' FirmaCFDI33 must run afterwards on that same CFDICompleto, filling its empty NoCertificado,
' Certificado and Sello attributes from the sealing certificate and an XSLT-built original string.
' Feature switches are single "0"/"1" characters of modVars.mVecRfc, read by 1-based position with
' Mid$, and success is reported through bolTimbrar and okValida rather than return values.
Option Strict Off
Imports System.IO
Imports System.Text
Imports CrystalDecisions.CrystalReports.Engine
Imports System
Imports System.CodeDom.Compiler
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Partial Public Class Facturacion


#Region "Facturacion CFDI 3.3. con XMLWriter"


    ''' <summary>
    ''' Writes the whole unsigned Comprobante in one pass. It accumulates decTotSub, decTotIva and
    ''' decTotal while it writes each row, and leaves the parsed result in CFDICompleto for
    ''' FirmaCFDI33.
    ''' </summary>
    Public Sub CreaCFDI33_XMLWriter()
        ' modVars.mMoneda is MXN, the currency the Moneda attribute below carries.
        modVars.mMoneda = "MXN"
        ' These modVars values mirror the literal TipoCambio and TipoDeComprobante attributes
        ' written below, so other readers of modVars see the same values as the XML.
        modVars.mTipCam = "1"
        modVars.mTipoDeComprobante = "I"

        modVars.modEdoEmp = modVars.modEdo
        ' Starting rate of 16 percent. It stays in force for every row unless flag 44 or Leer_Iva
        ' replaces it.
        decPorcIva = 16
        ' Any exception ends the build: it is logged, both connections are closed, and
        ' bolTimbrar stays False, so Timbrar33 neither signs nor stamps the document.
        Try
            decTotal = 0
            Dim sw As New StringWriter()
            Dim cfdi As String = "cfdi"
            Dim cfdinamespace As String = "http://www.sat.gob.mx/cfd/3" 'Namespace de la Comprobante
            Dim settings As New XmlWriterSettings()
            settings.Indent = True
            settings.IndentChars = ("    ")
            settings.Encoding = Encoding.UTF8
            ' The "s" pattern gives local time as yyyy-MM-ddTHH:mm:ss with no zone offset. The
            ' value is stored in modVars so other code sees the same Fecha.
            modVars.mFeFecDoc = Now.ToString("s")
            Dim writer As XmlWriter = XmlWriter.Create(sw, settings)

            'Pasos para el uso de XMLWriter
            'Escribir el testo inicial =>Declaración y el nodo raíz
            writer.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")

            'Escribir nodo principal y namespaces
            writer.WriteStartElement(cfdi, "Comprobante", cfdinamespace)
            ' The xsi prefix is bound to the XML Schema instance namespace here, and the value
            ' pairs the CFDI namespace with its schema file name.
            writer.WriteAttributeString("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.sat.gob.mx/cfd/3 cfdv33.xsd")

            'Escribir Comprobante
            ' Msg081119(S)
            writer.WriteAttributeString("Version", "3.3")
            ' Msg081119(E)
            writer.WriteAttributeString("Fecha", modVars.mFeFecDoc)
            ' Option Strict Off lets the numeric folio be passed where a string is expected.
            writer.WriteAttributeString("Folio", intFolio)
            writer.WriteAttributeString("Serie", modVars.mFeSer)
            ' Sello, Certificado and NoCertificado are written empty so that the attributes
            ' already exist. FirmaCFDI33 assigns them through Attributes(...).Value, which needs
            ' an existing attribute.
            writer.WriteAttributeString("Sello", "")
            writer.WriteAttributeString("Certificado", "")
            ' Flag 43 selects the payment form source: the first two characters of the web payment
            ' method, or mForPag otherwise.
            If Mid$(modVars.mVecRfc, 43, 1) = "1" Then
                writer.WriteAttributeString("FormaPago", Mid$(modVars.mMetPagWeb, 1, 2))
            Else
                writer.WriteAttributeString("FormaPago", modVars.mForPag)
            End If

            writer.WriteAttributeString("Moneda", "MXN")

            writer.WriteAttributeString("TipoCambio", "1")
            writer.WriteAttributeString("NoCertificado", "")
            writer.WriteAttributeString("TipoDeComprobante", "I")
            writer.WriteAttributeString("MetodoPago", modVars.mMetPag)
            writer.WriteAttributeString("LugarExpedicion", modVars.modCodPos)
            writer.WriteAttributeString("CondicionesDePago", "CONTADO")

            ' Descuento is written only for a positive discount. The later patch of this attribute
            ' runs only when the rounded discount is positive, which means it was already positive
            ' here.
            If modVars.mdecDsc > 0 Then
                writer.WriteAttributeString("Descuento", modVars.mdecDsc.ToString("##0.00"))
            End If

            ' Provisional totals taken from modVars. They are replaced after the rows are summed,
            ' but the unsigned file saved to disk keeps these values.
            writer.WriteAttributeString("SubTotal", modVars.mdecSubtotalx.ToString("##0.00"))
            writer.WriteAttributeString("Total", modVars.mdecTotal.ToString("##0.00"))

            'Escribir Emisor
            writer.WriteStartElement(cfdi, "Emisor", cfdinamespace) 'Nodo Emisor Fijo
            writer.WriteAttributeString("Rfc", modVars.modRfc)
            ' The period-stripped name is stored back into modVars, so later users of
            ' modNombreEmpresa also see it without periods.
            modVars.modNombreEmpresa = modVars.modNombreEmpresa.Replace(".", "") 'Msg200818
            writer.WriteAttributeString("Nombre", modVars.modNombreEmpresa)
            writer.WriteAttributeString("RegimenFiscal", modVars.mRegFis)
            writer.WriteEndElement() 'Emisor

            'Escribir Receptor
            writer.WriteStartElement(cfdi, "Receptor", cfdinamespace) 'Nodo Receptor Fijo
            writer.WriteAttributeString("Rfc", modVars.mCliRfc)

            modVars.mCliNom = modVars.mCliNom.Replace(".", "")
            writer.WriteAttributeString("Nombre", modVars.mCliNom)

            writer.WriteAttributeString("UsoCFDI", modVars.mUsoCfdi)
            writer.WriteEndElement() 'Receptor

            'Escribir conceptos

            writer.WriteStartElement(cfdi, "Conceptos", cfdinamespace)

            ' The running totals restart at zero for each call. decUltPorIva later holds the last
            ' nonzero rate seen.
            decTotIva = 0
            decTotal = 0
            decTotSub = 0
            ' Both connections use the same connection string. They are opened once before the row
            ' loop and stay open for all rows. Nothing written in this method queries them
            ' directly.
            cnnBDRFCIva.ConnectionString = modVars.mstrCnnBDRFC
            cnnBDRFCIva.Open()
            decUltPorIva = 0

            cnnBDWeb.ConnectionString = modVars.mstrCnnBDRFC
            cnnBDWeb.Open()
            ' With no rows, Conceptos stays empty and all totals stay zero.
            For prodcont As Integer = 0 To modVars.davCardex.Count - 1
                ' Each column is read in its own Try. A missing column, or a DBNull that cannot
                ' convert, falls back to an empty string, zero or "0" instead of aborting the row.
                Try
                    strClave = modVars.davCardex(prodcont)("aClave")
                Catch ex As Exception
                    strClave = ""
                End Try
                Try
                    strDescripcion = modVars.davCardex(prodcont)("aDescripcion")
                Catch ex As Exception
                    strDescripcion = ""
                End Try
                strDescripcion = strDescripcion.Replace(".", "") 'Msg200818
                Try
                    decCan = modVars.davCardex(prodcont)("aCantidad")
                Catch ex As Exception
                    decCan = 0
                End Try

                Try
                    strUni = modVars.davCardex(prodcont)("aUnidad")
                Catch ex As Exception
                    strUni = ""
                End Try
                Try
                    decUni = modVars.davCardex(prodcont)("aUnitario")
                Catch ex As Exception
                    decUni = 0
                End Try

                Try
                    decExt = modVars.davCardex(prodcont)("aExtension")
                Catch ex As Exception
                    decExt = 0
                End Try

                Try
                    strTabIva = modVars.davCardex(prodcont)("aTabIva")
                Catch ex As Exception
                    strTabIva = "0"
                End Try
                If strTabIva = "" Then strTabIva = "0"
                Try
                    strStaSku = modVars.davCardex(prodcont)("aStaSku")
                Catch ex As Exception
                    strStaSku = "0"
                End Try


                Try
                    strTabIva2 = modVars.davCardex(prodcont)("aTabIva2")
                Catch ex As Exception
                    strTabIva2 = "0"
                End Try


                Try
                    decUni2X = modVars.davCardex(prodcont)("aUni2")
                Catch ex As Exception
                    decUni2X = 0
                End Try

                Try
                    decDsc2X = modVars.davCardex(prodcont)("aDsc2")
                Catch ex As Exception
                    decDsc2X = 0
                End Try

                ' With flag 44 off, the shared SAT keys are used and decPorcIva is not reread. It
                ' carries over from the previous row unless Leer_Iva changes it. With it on, a row
                ' without keys of its own, such as the one-line row, takes the shared keys.
                If Mid$(modVars.mVecRfc, 44, 1) = "1" Then
                    Try
                        strCveSat = modVars.davCardex(prodcont)("aCveSat")
                    Catch ex As Exception
                        strCveSat = modVars.mCveSat
                    End Try
                    Try
                        strUniSat = modVars.davCardex(prodcont)("aUniSat")
                    Catch ex As Exception
                        strUniSat = modVars.mUniSat
                    End Try
                    Try
                        strCveSatDes = modVars.davCardex(prodcont)("aDesCveSat")
                    Catch ex As Exception
                        strCveSatDes = ""
                    End Try
                    Try
                        strUniSatDes = modVars.davCardex(prodcont)("aDesUniSat")
                    Catch ex As Exception
                        strUniSatDes = ""
                    End Try
                    Try
                        decPorcIva = modVars.davCardex(prodcont)("aPorcIva") 'Msg081119
                    Catch ex As Exception
                        decPorcIva = 0
                    End Try
                Else
                    strCveSat = modVars.mCveSat
                    strUniSat = modVars.mUniSat
                End If

                ' Msg250319(S)
                If Mid$(modVars.mVecRfc, 13, 1) = "1" Then
                    ' Leer_Iva runs with strClaveIva set to the table number mTab. It runs once
                    ' per row, after the row's own rate has been read.
                    strClaveIva = modVars.mTab
                    Leer_Iva()
                End If
                'Msg250319(E)

                If decPorcIva > 0 Then
                    ' Remembers the last nonzero rate. The summary Traslado uses it as its
                    ' TasaOCuota.
                    decUltPorIva = decPorcIva
                End If


                ' An empty aTabIva2 counts as table 0, as an empty aTabIva does above. CInt still
                ' throws on other non-numeric text, and the outer handler abandons the build.
                If strTabIva2 = "" Then strTabIva2 = "0"
                ' When the row's aTabIva2 table matches mTab, aTabIva is overwritten with mCar;
                ' otherwise it is blanked. Either way the value read into strTabIva earlier is
                ' replaced in the row.
                If modVars.mTab = CInt(strTabIva2) Then
                    Try
                        modVars.davCardex(prodcont)("aTabIva") = modVars.mCar
                    Catch ex As Exception

                    End Try

                Else
                    Try
                        modVars.davCardex(prodcont)("aTabIva") = ""
                    Catch ex As Exception
                    End Try

                End If

                ' The unit price is rounded to 4 decimals first. The extension is then recomputed
                ' from quantity and price, so aExtension is not used. For example, 3 × 10.123456
                ' gives 3 × 10.1235 = 30.3705.
                decUni = Math.Round(decUni, 4)

                decExt = decCan * decUni
                decExt = Math.Round(decExt, 4)


                ' With flag 13 on, every row takes the same tax amount mdecIva. Otherwise the tax
                ' is extension × rate / 100; for example, 30.3705 × 16 / 100 = 4.85928, which
                ' rounds to 4.8593.
                If Mid$(modVars.mVecRfc, 13, 1) = "1" Then
                    decIva = modVars.mdecIva ' Msg271122
                Else
                    decIva = (decExt * decPorcIva) / 100
                End If

                decIva = Math.Round(decIva, 4)

                ' intUltIva and decUltIva record the index and tax of the last row with a nonzero
                ' rate.
                If decPorcIva <> 0 Then
                    intUltIva = prodcont
                    decUltIva = decIva
                End If

                ' Any untaxed row makes the summary section also carry a zero-rate Traslado.
                ' bolIvaCero is not reset in this method, so a True left from before the call also
                ' counts.
                If decIva = 0 Then
                    bolIvaCero = True
                End If
                ' decExt is the net amount, so decTotSub sums net values; the discount is added
                ' back after the loop.
                decTotSub = decTotSub + decExt
                decTotIva = decTotIva + decIva
                decTotal = decTotal + decExt + decIva

                'Escribir concepto
                writer.WriteStartElement(cfdi, "Concepto", cfdinamespace) 'Nodo Concepto Fijo
                ' ClaveProdServ and ClaveUnidad are the row's keys with flag 44 on and the shared
                ' modVars keys otherwise, the same ones the printed text fields show.
                writer.WriteAttributeString("ClaveProdServ", strCveSat)
                writer.WriteAttributeString("NoIdentificacion", strClave)

                ' Quantities and amounts use four decimals here, while the summary section uses
                ' two.
                writer.WriteAttributeString("Cantidad", Format(decCan, "##0.0000"))
                writer.WriteAttributeString("ClaveUnidad", strUniSat)
                writer.WriteAttributeString("Unidad", strUni)
                writer.WriteAttributeString("Descripcion", strDescripcion)

                ' With flag 13 on, the discount is added back into ValorUnitario and Importe, so
                ' they show gross amounts and Descuento carries the difference. For example, a
                ' price of 100 with a discount of 10 gives ValorUnitario 110, Importe 110,
                ' Descuento 10, while the Traslado Base stays 100.
                If Mid$(modVars.mVecRfc, 13, 1) = "1" Then
                    writer.WriteAttributeString("ValorUnitario", Format((decUni + modVars.mdecDsc), "##0.0000"))

                    writer.WriteAttributeString("Importe", Format((decCan * decUni) + modVars.mdecDsc, "##0.0000"))

                Else
                    ' Without flag 13, the separate aUni2 and aDsc2 columns supply the unit value
                    ' and the discount. The Traslado Base still uses decExt, which is built from
                    ' aUnitario.
                    writer.WriteAttributeString("ValorUnitario", Format(decUni2X, "##0.0000"))
                    writer.WriteAttributeString("Importe", Format((decCan * decUni2X), "##0.0000"))

                End If

                If Mid$(modVars.mVecRfc, 13, 1) = "1" Then
                    If modVars.mdecDsc > 0 Then
                        writer.WriteAttributeString("Descuento", modVars.mdecDsc.ToString("##0.0000"))
                    End If
                Else
                    If decDsc2X > 0 Then
                        writer.WriteAttributeString("Descuento", decDsc2X.ToString("##0.0000"))
                    End If

                End If

                ' Each concept gets exactly one Traslado, for tax 002 at the row's rate; for
                ' example, a rate of 16 is written as 0.160000.
                writer.WriteStartElement(cfdi, "Impuestos", cfdinamespace)
                writer.WriteStartElement(cfdi, "Traslados", cfdinamespace)

                writer.WriteStartElement(cfdi, "Traslado", cfdinamespace) 'Nodo Traslado Fijo se puede repetir con el mismo nodo Traslado   
                writer.WriteAttributeString("Base", decExt.ToString("##0.0000"))
                writer.WriteAttributeString("Impuesto", "002")
                writer.WriteAttributeString("TipoFactor", "Tasa")
                writer.WriteAttributeString("TasaOCuota", Format((decPorcIva / 100), "0.000000"))
                writer.WriteAttributeString("Importe", Format(decIva, "##0.0000"))
                writer.WriteEndElement() 'Cierre Traslado

                writer.WriteEndElement() 'Traslados

                writer.WriteEndElement() 'Impuestos

                writer.WriteEndElement() 'Cierre concepto

                'Msg240918 (S)
                'Cargando las claves y descripciones correcto.
                modVars.davCardex(prodcont)("aDesCveSat") = "Clave producto: " & strCveSat & "  " & modVars.mCveSatDes
                ' Display text for the printed invoice is written back into the row. Any mVecRfc
                ' value other than "0" or "1" at position 44 keeps these default lines. These
                ' writes replace the aDesCveSat and aDesUniSat values that the row loop reads when
                ' flag 44 is on.
                modVars.davCardex(prodcont)("aDesUniSat") = "Clave unidad: " & strUniSat & "  " & modVars.mUniSatDes
                Select Case Mid$(modVars.mVecRfc, 44, 1)
                    Case "0"
                        modVars.davCardex(prodcont)("aDesCveSat") = "Clave producto: " & strCveSat & "  " & modVars.mCveSatDes
                        modVars.davCardex(prodcont)("aDesUniSat") = "Clave unidad: " & strUniSat & "  " & modVars.mUniSatDes
                    Case "1"
                        modVars.davCardex(prodcont)("aDesCveSat") = "Clave producto: " & strCveSat & "  " & strCveSatDes
                        modVars.davCardex(prodcont)("aDesUniSat") = "Clave unidad: " & strUniSat & "  " & strUniSatDes
                End Select
                modVars.davCardex(prodcont)("aTraslados") = "Impuestos Trasladados:"
                ' The printed Base and Importe use two decimals, while the XML uses four.
                modVars.davCardex(prodcont)("aBase") = "Base: " & Format(decExt, "##0.00")
                modVars.davCardex(prodcont)("aTipoFactor") = "Tipo de factor:  Tasa"
                modVars.davCardex(prodcont)("aTasaOCuota") = "Tasa/Cuota:  " & Format((decPorcIva / 100), "0.000000")
                modVars.davCardex(prodcont)("aImpuesto") = "Impuesto:  002  IVA"
                modVars.davCardex(prodcont)("aImporte") = "Importe:  " & Format(decIva, "##0.00")

                ' The printed discount follows the same flag-13 choice as the Descuento attribute
                ' above.
                If Mid$(modVars.mVecRfc, 13, 1) = "1" Then
                    If modVars.mdecDsc > 0 Then
                        modVars.davCardex(prodcont)("aDescuento") = "Descuento: " & Format(modVars.mdecDsc, "##0.00")

                    Else
                        modVars.davCardex(prodcont)("aDescuento") = ""
                    End If
                Else
                    If decDsc2X > 0 Then
                        modVars.davCardex(prodcont)("aDescuento") = "Descuento: " & Format(decDsc2X, "##0.00")
                    Else

                        modVars.davCardex(prodcont)("aDescuento") = ""
                    End If
                End If

                'Msg240918 (E)

            Next 'Detalle

            ' The connections are closed and disposed only after every row has been written. The
            ' error handler only closes them.
            cnnBDWeb.Close()
            cnnBDWeb.Dispose()
            cnnBDRFCIva.Close()
            cnnBDRFCIva.Dispose()
            writer.WriteEndElement() 'Conceptos


            '************************	Impuestos	'************************
            writer.WriteStartElement(cfdi, "Impuestos", cfdinamespace)

            ' The grand tax total is the unrounded sum of the row taxes, formatted to two
            ' decimals.
            writer.WriteAttributeString("TotalImpuestosTrasladados", decTotIva.ToString("##0.00"))

            writer.WriteStartElement(cfdi, "Traslados", cfdinamespace)

            ' A single summary Traslado carries the whole tax total at the last nonzero rate. If
            ' the rows mixed rates, they are all reported under that one rate.
            If decTotIva > 0 Then
                writer.WriteStartElement(cfdi, "Traslado", cfdinamespace) 'Nodo Traslado Fijo se puede repetir con el mismo nodo Traslado
                writer.WriteAttributeString("Impuesto", "002")
                writer.WriteAttributeString("Importe", decTotIva.ToString("##0.00"))
                writer.WriteAttributeString("TipoFactor", "Tasa")

                writer.WriteAttributeString("TasaOCuota", (decUltPorIva / 100).ToString("0.000000"))
                writer.WriteEndElement() 'Traslado
            End If

            ' Added alongside the taxed Traslado when any row had zero tax, so a document can end
            ' with two summary Traslado nodes.
            If bolIvaCero = True Then
                writer.WriteStartElement(cfdi, "Traslado", cfdinamespace) 'Nodo Traslado Fijo se puede repetir con el mismo nodo Traslado
                writer.WriteAttributeString("Impuesto", "002")
                writer.WriteAttributeString("Importe", (0).ToString("##0.00"))

                writer.WriteAttributeString("TipoFactor", "Tasa")

                writer.WriteAttributeString("TasaOCuota", (0).ToString("0.000000"))
                writer.WriteEndElement() 'Traslado
            End If

            writer.WriteEndElement() 'Traslados

            writer.WriteEndElement() 'Impuestos

            ' Closing Comprobante, ending the document and flushing are needed before sw holds the
            ' complete text.
            writer.WriteEndElement() 'Com.prob.
            writer.WriteEndDocument()
            writer.Flush()
            writer.Close()

            ' CFDICompleto is a class-level document, which is how FirmaCFDI33 receives this
            ' result.
            CFDICompleto.LoadXml(sw.ToString())
            CFDICompleto.PreserveWhitespace = False
            ' The file on disk still has empty seal fields and the provisional SubTotal and Total.
            CFDICompleto.Save(modVars.mPathCfd & "CFDINoTimbrado.xml")

            '(Msg051019)(S)
            decTotSub = decTotSub + modVars.mdecDsc
            ' decTotSub was increased by the discount just above, so it is the gross amount. Total
            ' is then gross minus discount plus tax; for example, net 100 with discount 10 and tax
            ' 16 gives 110 − 10 + 16 = 116.
            decTotSub = claRedondeo.Redondeo(decTotSub, 2)
            decTotIva = claRedondeo.Redondeo(decTotIva, 2)

            modVars.mdecDsc = claRedondeo.Redondeo(modVars.mdecDsc, 2)
            decTotal = decTotSub - modVars.mdecDsc + decTotIva
            If modVars.mdecDsc > 0 Then
                ' Only the in-memory document is patched here, not the saved unsigned file.
                CFDICompleto.GetElementsByTagName("Comprobante", cfdinamespace)(0).Attributes("Descuento").Value = modVars.mdecDsc.ToString("##0.00")
            End If


            CFDICompleto.GetElementsByTagName("Comprobante", cfdinamespace)(0).Attributes("SubTotal").Value = decTotSub.ToString("##0.00")

            CFDICompleto.GetElementsByTagName("Comprobante", cfdinamespace)(0).Attributes("Total").Value = decTotal.ToString("##0.00")

            '(Msg051019)(E)

            bolTimbrar = True
        Catch ex As Exception
            ' The message is prefixed with the method name so the log shows which step failed.
            WriteErrorLog("CreaCFDI33: " + ex.Message)
            cnnBDWeb.Close()
            cnnBDRFCIva.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Seals CFDICompleto after CreaCFDI33_XMLWriter has filled it. It sets okValida True on
    ''' success and stores the original string and seal in modVars, and it leaves okValida False
    ''' after logging any failure.
    ''' </summary>
    Public Sub FirmaCFDI33()
        ' Cargamos el certificado de sello con su contraseña
        Try
            Dim mCertificado As X509Certificate2
            Dim mcadenaOriginal As String

            Dim mSelloDigital As String

            Dim mNoCertificado As String = ""
            Dim mCertificadoTXT As String

            ' Msg051019 (S)
            mCertificado = New X509Certificate2(modVars.mcertificadoSello, modVars.mclaveCertSello,
            X509KeyStorageFlags.Exportable)


            ' Msg051019 (E)

            ' Obtenemos el número de serie del Certificado
            Dim numeroSerieTemporal As String = mCertificado.GetSerialNumberString()
            ' Obtenemos sólo los números pares del Número de Serie del certificado
            Dim i As Short

            ' Takes the characters at zero-based positions 1, 3, 5 and so on, which is the second
            ' character of each pair. For example, a serial string "3132" yields "12".
            For i = 1 To CShort(numeroSerieTemporal.Length)
                If i Mod 2 = 1 Then
                    mNoCertificado = mNoCertificado & numeroSerieTemporal(i)
                End If
            Next
            ' This assignment relies on the empty NoCertificado attribute written when the
            ' document was built.
            CFDICompleto.GetElementsByTagName("Comprobante", "http://www.sat.gob.mx/cfd/3")(0).Attributes("NoCertificado").Value = mNoCertificado

            ' Exporting as Cert gives the public certificate in DER form, without the private key,
            ' and it is embedded as Base64.
            mCertificadoTXT = Convert.ToBase64String(mCertificado.Export(X509ContentType.Cert))
            CFDICompleto.GetElementsByTagName("Comprobante", "http://www.sat.gob.mx/cfd/3")(0).Attributes("Certificado").Value = mCertificadoTXT
            ' The document is serialized to memory without a byte order mark. The stream is then
            ' rewound so the XSLT can read it back.
            Dim mmsXmlWriter As New IO.MemoryStream
            Dim xtwXmlWriter As New XmlTextWriter(mmsXmlWriter, UTF8withoutBOM) 'Msg271122
            ' Aquí ya tenemos el archivo XML en una cadena de Texto
            CFDICompleto.Save(xtwXmlWriter)
            Dim mmsOriginalStr As New IO.MemoryStream
            Dim xtwOriginalStr As New XmlTextWriter(mmsOriginalStr, UTF8withoutBOM) 'Msg271122
            Dim XslCadenaOriginal As XslCompiledTransform
            XslCadenaOriginal = New XslCompiledTransform()
            ' The stylesheet held in xsltCadenaoriginal turns the document into the original
            ' string that gets signed.
            XslCadenaOriginal.Load(Me.xsltCadenaoriginal)

            mmsXmlWriter.Position = 0
            Dim xpdXmlDoc As XPathDocument = New XPathDocument(mmsXmlWriter)
            'Realizamos la transformación
            XslCadenaOriginal.Transform(xpdXmlDoc, xtwOriginalStr)

            ' SHA-1 is used for a first signature. That signature is kept only if the SHA-256
            ' attempt below fails.
            Dim hasher As New System.Security.Cryptography.SHA1CryptoServiceProvider

            ' el Sello también se establece aquí para ser actualizado

            mmsOriginalStr.Position = 0
            Dim rsaPrivada As Security.Cryptography.RSACryptoServiceProvider = mCertificado.PrivateKey
            ' The transform output was written through an XmlTextWriter, which escaped entities.
            ' Decoding them lets the signed bytes match the literal characters.
            mcadenaOriginal = System.Text.Encoding.UTF8.GetString(mmsOriginalStr.ToArray())
            'Msg100819(S)
            mcadenaOriginal = Replace(mcadenaOriginal, "&amp;", "&")
            mcadenaOriginal = Replace(mcadenaOriginal, "&lt;", "<")
            mcadenaOriginal = Replace(mcadenaOriginal, "&gt;", ">")
            mcadenaOriginal = Replace(mcadenaOriginal, "&quot;", Chr(34))
            mcadenaOriginal = Replace(mcadenaOriginal, "&apos;", "'")
            'Msg100819(E)
            mmsOriginalStr = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(mcadenaOriginal))
            mSelloDigital = Convert.ToBase64String(rsaPrivada.SignData(mmsOriginalStr.ToArray(),
            hasher))

            ' The key parameters are copied into a new provider so SignData can run with SHA-256.
            ' Exporting the private parameters works only because the certificate was loaded with
            ' the Exportable flag. Any error here is swallowed, and the SHA-1 seal from above
            ' stays in place.
            Try
                ' Using RSACryptoServiceProvider along with System.Text.Encoding... methods

                Dim provider As RSACryptoServiceProvider = mCertificado.PrivateKey
                Dim crypt As New System.Security.Cryptography.RSACryptoServiceProvider
                crypt.ImportParameters(provider.ExportParameters(True))
                Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(mcadenaOriginal)
                mSelloDigital = Convert.ToBase64String(crypt.SignData(bytes, "SHA256"))

            Catch ae As Exception
            End Try

            ' Msg051019 (S)
            CFDICompleto.GetElementsByTagName("Comprobante", "http://www.sat.gob.mx/cfd/3")(0).Attributes("Sello").Value = mSelloDigital

            ' The seal and the original string are kept in modVars, which makes them available
            ' beyond this document.
            okValida = True
            modVars.mFeCadOri = mcadenaOriginal
            modVars.mFeSelDig = mSelloDigital
            ' Msg051019 (E)
        Catch ex As Exception
            okValida = False
            WriteErrorLog(ex.Message)
        End Try
    End Sub
#End Region
End Class
