Imports System.IO
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net
Imports System.Net.Security
Imports System.Net.HttpWebRequest
Imports System.Net.HttpWebResponse
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Math
Imports System.DateTime
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.DataTable
Imports System.Data.DataView
Imports System.Data.DataColumn
Imports System.Data.DataRow
Imports System.ServiceModel
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports zxing
Imports zxing.common
Imports Microsoft.VisualBasic
Partial Public Class Facturacion

#Region "Grabar_cardex"
    ''' <summary>
    ''' Writes one RfcCardex row per davCardex row for folio intFolio and client mCliRfc, all with
    ''' the same moment and mStaFac. Each column is read in its own Try with a fallback, so a
    ''' missing or null column never skips a row. A row is lost only when its INSERT fails;
    ''' Actualiza_datos2 logs that and sets mBolErr, and the loop goes on.
    ''' </summary>
    Private Sub Grabar_cardex()
        ' Set on every call before Open, since the end of this sub closes and disposes this same
        ' connection object.
        cnnBDRFC.ConnectionString = mstrCnnBDRFC
        cnnBDRFC.Open()
        ' Taken once before the loop, so every row of one call carries the same yyyyMMdd HH:mm:ss
        ' text.
        Dim instante As String = Format(Now, "yyyyMMdd HH:mm:ss")
        For intI = 0 To davCardex.Count - 1
            Try
                ' Trim is late bound, so a missing column or a DBNull value throws here and the
                ' key falls back to "".
                strClave = davCardex(intI)("aClave").Trim
            Catch ex As Exception
                strClave = ""
            End Try
            Try
                strDes = davCardex(intI)("aDescripcion").Trim
            Catch ex As Exception
                strDes = ""
            End Try
            Try
                decCan = davCardex(intI)("aCantidad")
            Catch ex As Exception
                decCan = 0
            End Try
            Try
                decUni = davCardex(intI)("aUnitario")
            Catch ex As Exception
                decUni = 0
            End Try
            Try
                strUni = davCardex(intI)("aUnidad").Trim
            Catch ex As Exception
                strUni = ""
            End Try
            Try
                strTabIva = davCardex(intI)("aTabIva2").Trim
            Catch ex As Exception
                strTabIva = "0"
            End Try
            ' A missing aStaSku falls back to "0", so the key below is replaced by aSku, which may
            ' itself be "".
            Try
                strStaSku = davCardex(intI)("aStaSku").Trim
            Catch ex As Exception
                strStaSku = "0"
            End Try
            Try
                ' Converted without Trim, unlike the other text columns, so any padding in aSku
                ' reaches the stored key.
                strSkuX = CType(davCardex(intI)("aSku"), String)
            Catch ex As Exception
                strSkuX = ""
            End Try
            ' Status "0" stores the SKU as the key: aStaSku "0", aClave "A1" and aSku "7501" store
            ' "7501". Any other status keeps aClave.
            If strStaSku = "0" Then
                strClave = strSkuX
            End If
            Try
                ' The values are positional, so they must follow RfcCardex's column order: folio,
                ' RFC, moment, status, key, description, quantity, unit price, unit and IVA table.
                ' The empty Catch covers only the building of the statement, since
                ' Actualiza_datos2 handles its own failures.
                strDatos = "INSERT INTO RfcCardex VALUES (" & PreparaStr(intFolio) & "," & PreparaStr(modVars.mCliRfc) & "," & PreparaStr(instante) & "," & PreparaStr(mStaFac) & "," & PreparaStr(strClave) & "," & PreparaStr(strDes) & "," & PreparaStr(decCan) & "," & PreparaStr(decUni) & "," & PreparaStr(strUni) & "," & PreparaStr(strTabIva) & ")"
                dapDatos.InsertCommand = New SqlClient.SqlCommand(strDatos, cnnBDRFC)
                ' Runs strDatos on cnnBDRFC, which must still be open here; it is closed only
                ' after the loop.
                Actualiza_datos2()
            Catch ex As Exception
            End Try
        Next
        cnnBDRFC.Close()
        cnnBDRFC.Dispose()
    End Sub
#End Region

#Region "Asignar_MetPag"
    ''' <summary>
    ''' Maps the two-digit payment code in mMetPagWeb to its labelled text in mMetPagDes. Codes not
    ''' listed, such as "07", a one-digit "1" or an empty string, all fall to "01 Efectivo", so
    ''' every call overwrites the label.
    ''' </summary>
    Private Sub Asignar_MetPag()
        Select Case mMetPagWeb
            Case "01"
                mMetPagDes = "01 Efectivo"
            Case "02"
                mMetPagDes = "02 Cheque nominativo"
            Case "03"
                mMetPagDes = "03 Transferencia electrónica de fondos"
            Case "04"
                mMetPagDes = "04 Tarjeta de crédito"
            Case "05"
                mMetPagDes = "05 Monedero electrónico"
            Case "06"
                mMetPagDes = "06 Dinero electrónico"
            Case "08"
                mMetPagDes = "08 Vales de despensa"
            Case "12"
                mMetPagDes = "12 Dación en pago"
            Case "13"
                mMetPagDes = "13 Pago por subrogación"
            Case "14"
                mMetPagDes = "14 Pago por consignación"
            Case "15"
                mMetPagDes = "15 Condonación"
            Case "17"
                mMetPagDes = "17 Compensación"
            Case "23"
                mMetPagDes = "23 Novación"
            Case "24"
                mMetPagDes = "24 Confusión"
            Case "25"
                mMetPagDes = "25 Remisión de deuda"
            Case "26"
                mMetPagDes = "26 Prescripción o caducidad"
            Case "27"
                mMetPagDes = "27 A satisfacción del acreedor"
            Case "28"
                mMetPagDes = "28 Tarjeta de débito"
            Case "29"
                mMetPagDes = "29 Tarjeta de servicios"
            Case "30"
                mMetPagDes = "30 Aplicacion de anticipos"
            Case "99"
                mMetPagDes = "99 Por Definir"
            Case Else
                mMetPagDes = "01 Efectivo"
        End Select
    End Sub
#End Region

#Region "ActualizarDatos2"
    ''' <summary>
    ''' Executes whatever statement strDatos holds against cnnBDRFC, so callers must set strDatos
    ''' and open the connection first. mBolErr is only ever set to True here, never cleared, so one
    ''' failed row keeps the flag raised.
    ''' </summary>
    Private Sub Actualiza_datos2()
        Try
            cmdDatos = New SqlClient.SqlCommand(strDatos, cnnBDRFC)
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            ' Logged and flagged for GenerateCFDI(), as Actualiza_datos does.
            WriteErrorLog("Grabar cardex: " + ex.Message)
            mBolErr = True
        Finally
            cmdDatos.Dispose()
        End Try
    End Sub
#End Region

#Region "Crear_PDF2"
    ''' <summary>
    ''' Renders the invoice PDF. Leer_Factura2 loads the invoice rows and Asignar_QRcode_a_vista
    ''' puts an image in each. With flag 43 of mVecRfc on, each row gets its discount added back and
    ''' takes the tax texts that CreaCFDI33_XMLWriter left in davCardex. The rows then feed the
    ''' Factura.rpt template, which is exported to mPathPdf &amp; mDoc &amp; ".pdf". Report failures
    ''' are only logged.
    ''' </summary>
    Public Sub Crear_Pdf2()
        Leer_Factura2()
        Asignar_QRcode_a_vista()
        Dim n As Integer
        mTipRel = ""
        mUuidRel = ""
        mTipoDeComprobante = "I  Ingreso"
        mLugExp = mLugExp2
        If Mid(mVecRfc, 43, 1) = "1" Then
            mMoneda = "MXN  Peso Mexicano"
        Else
            mMoneda = "Pesos"
        End If
        If Mid(modVars.mVecRfc, 43, 1) = "1" Then
            For n = 0 To davFactura.Count - 1
                ' Example: aSubtotal 90 and aDsc 10 print as a subtotal of 100, the amount before
                ' discount.
                decSub = CDec(davFactura(n)("aSubtotal"))
                decDsc = CDec(davFactura(n)("aDsc"))
                davFactura(n)("aSubtotal") = decSub + decDsc
                decCan = CDec(davFactura(n)("aCantidad"))
                decUni = CDec(davFactura(n)("aUnitario"))
                ' With flag 13 on, the whole document discount mdecDsc is added to each unit
                ' price, as the XML's ValorUnitario is. Otherwise the row's own discount is spread
                ' over its quantity: aDsc2 6 over quantity 3 adds 2 per unit, and a zero quantity
                ' adds nothing instead of dividing by zero.
                If Mid(mVecRfc, 13, 1) = "1" Then
                    davFactura(n)("aUnitario") = decUni + mdecDsc
                Else
                    decDscUni = 0
                    If decCan <> 0 Then decDscUni = davCardex(n)("aDsc2") / decCan
                    davFactura(n)("aUnitario") = decUni + decDscUni
                End If
                ' Rows are paired by position, so davCardex must list the items in the invoice
                ' view's order and have at least as many rows. A shorter davCardex throws here,
                ' outside any Try, and the exception leaves Crear_Pdf2.
                davFactura(n)("aDesCveSat") = davCardex(n)("aDesCveSat")
                davFactura(n)("aDesUniSat") = davCardex(n)("aDesUniSat")
                davFactura(n)("aTraslados") = davCardex(n)("aTraslados")
                davFactura(n)("aBase") = davCardex(n)("aBase")
                davFactura(n)("aImpuesto") = davCardex(n)("aImpuesto")
                davFactura(n)("aTipoFactor") = davCardex(n)("aTipoFactor")
                davFactura(n)("aTasaOCuota") = davCardex(n)("aTasaOCuota")
                davFactura(n)("aImporte") = davCardex(n)("aImporte")
                davFactura(n)("aDescuento") = davCardex(n)("aDescuento")
                mMoneda = "MXN  Peso Mexicano"
            Next
        End If
        modDataView = davFactura
        Try
            Using rptDoc As New ReportDocument()
                Try
                    'Pasamos el DataView a Tabla para usarlo como origen del reporte
                    davCdx = modVars.modDataView
                    ' The report takes a DataTable, so the view's rows are copied into datTabla
                    ' first.
                    Convierte_DataView_en_Tabla()
                    Dim st As String
                    st = mPathDocs & "\WSDL\RPT\Factura.rpt"
                    rptDoc.Load(st)
                    rptDoc.SetDataSource(datTabla)
                    rptDoc.SetParameterValue("NombreEmpresa", modVars.modNombreEmpresa)
                    rptDoc.SetParameterValue("DomicilioEmp", modVars.modDom.Trim & " " & modVars.modNum.Trim)
                    rptDoc.SetParameterValue("ColoniaEmp", modVars.modCol)
                    rptDoc.SetParameterValue("CiudadEmp", modVars.modCiu.Trim & ", " & modVars.modEdo.Trim)
                    rptDoc.SetParameterValue("RfcEmp", modVars.modRfc)
                    rptDoc.SetParameterValue("CpEmp", modVars.modCodPos)
                    rptDoc.SetParameterValue("PaisEmp", modVars.modPai)
                    rptDoc.SetParameterValue("MunicipioEmp", modVars.modMun)
                    rptDoc.SetParameterValue("Moneda", modVars.mMoneda)
                    rptDoc.SetParameterValue("Iva", modVars.mdecIva)
                    rptDoc.SetParameterValue("Piva", modVars.modDecPorIva)
                    rptDoc.SetParameterValue("ImporteTexto", modVars.modImpTxt)
                    rptDoc.SetParameterValue("Reimpresion", modVars.modStaRei)
                    rptDoc.SetParameterValue("Mensaje", modVars.modMensaje)
                    rptDoc.SetParameterValue("LugarExp", modVars.mLugExp)
                    rptDoc.SetParameterValue("Interes", modVars.modInteres)
                    rptDoc.SetParameterValue("Domicilio", modVars.mCliDom.Trim & " " & modVars.mCliNum.Trim)
                    rptDoc.SetParameterValue("Colonia", modVars.mCliCol.Trim)
                    rptDoc.SetParameterValue("Ciudad", modVars.mCliCiu.Trim & ", " & modVars.mCliEdo.Trim)
                    rptDoc.SetParameterValue("Municipio", modVars.mCliMun)
                    rptDoc.SetParameterValue("Cp", modVars.mCliCp)
                    rptDoc.SetParameterValue("Rfc", modVars.mCliRfc)
                    rptDoc.SetParameterValue("Folio", modVars.mCliFol)
                    rptDoc.SetParameterValue("Curp", modVars.mCliCurp)
                    strFolio = modVars.mFeFol.ToString
                    ' Pads the folio with zeros to eight characters, so "123" becomes "00000123".
                    ' A folio longer than eight makes StrDup throw; the inner handler logs it and
                    ' the parameters after this one stay unset.
                    rptDoc.SetParameterValue("FeFolio", StrDup(8 - Len(strFolio.Trim), "0") & strFolio.Trim)
                    rptDoc.SetParameterValue("FeSerie", modVars.mFeSer)
                    rptDoc.SetParameterValue("mMail", modVars.mMail)
                    rptDoc.SetParameterValue("CveCli", modVars.mCliCve)
                    rptDoc.SetParameterValue("TimbradoPor", "Timbrado por " & modVars.mNomPac)
                    rptDoc.SetParameterValue("RegFis", modVars.mRegFis)
                    rptDoc.SetParameterValue("ForPag", modVars.mForPag)
                    rptDoc.SetParameterValue("MetPag", modVars.mMetPagWeb)
                    rptDoc.SetParameterValue("CtaPag", modVars.mCtaPag)
                    rptDoc.SetParameterValue("DomExp", modVars.mDomExe.Trim & " " & modVars.mNumExe.Trim)
                    rptDoc.SetParameterValue("ColExp", modVars.mColExe.Trim)
                    rptDoc.SetParameterValue("CiuExp", modVars.mCiuExe.Trim & ", " & modVars.mEdoExe.Trim)
                    rptDoc.SetParameterValue("MunExp", modVars.mMunExe)
                    rptDoc.SetParameterValue("CpExp", modVars.mCpExe)
                    If Mid(mVecRfc, 43, 1) = "1" Then
                        rptDoc.SetParameterValue("TipoComprobante", modVars.mTipoDeComprobante)
                        rptDoc.SetParameterValue("RfcPac", modVars.mRfcPac)
                        rptDoc.SetParameterValue("TipRel", modVars.mTipRel)
                        rptDoc.SetParameterValue("UuidRel", modVars.mUuidRel)
                        rptDoc.SetParameterValue("Descuento", modVars.mdecDsc)
                    End If
                Catch exRpt As Exception
                    ' Only logged, and the export below still runs, so a template that failed to
                    ' load fails again at Export and is logged by the outer handler.
                    WriteErrorLog("error crystal -- " & exRpt.Message)
                End Try
                Dim discDestino As New DiskFileDestinationOptions
                Dim pdfFormatoRtf As New PdfRtfWordFormatOptions
                ' Must match the path Enviar_Correo attaches, or the mail goes out without the
                ' PDF.
                discDestino.DiskFileName = mPathPdf & mDoc & ".pdf"
                With rptDoc.ExportOptions
                    .ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                    .ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                    .DestinationOptions = discDestino
                    .FormatOptions = pdfFormatoRtf
                End With
                rptDoc.Export()
            End Using
        Catch ex As Exception
            WriteErrorLog("error crystal -- " & ex.Message)
        End Try
    End Sub
#End Region

#Region "ConvierteDataView_en_tabla"
    ''' <summary>
    ''' Clone copies only the schema, and each row is then imported in the view's order, so datTabla
    ''' is a fresh table holding just the rows the view shows.
    ''' </summary>
    Private Sub Convierte_DataView_en_Tabla()
        datTabla = davCdx.Table.Clone
        For intI = 0 To davCdx.Count - 1
            datTabla.ImportRow(davCdx(intI).Row)
        Next
    End Sub
#End Region

#Region "Asigna_QRCode a vista"
    ''' <summary>
    ''' Stores one image's bytes in the aJpg column of every invoice row. The image is the file
    ''' named by mFacAnt in mPathDocs when it exists, and a fixed fallback image otherwise. View
    ''' rows are matched to table rows by index, which holds because Leer_Factura2 set davFactura to
    ''' the unsorted default view. A row whose image cannot be read keeps its old aJpg.
    ''' </summary>
    Private Sub Asignar_QRcode_a_vista()

        Dim filaFac As DataRow
        Dim fs As FileStream = Nothing
        Dim br As BinaryReader = Nothing

        For intI = 0 To modVars.davFactura.Count - 1
            filaFac = dasFactura.Tables("tabFac").Rows(intI)
            Try
                ' The image is only read, so it is opened for reading.
                If File.Exists(mPathDocs & "\" & mFacAnt & ".jpg") Then
                    fs = New FileStream(mPathDocs & "\" & mFacAnt & ".jpg", FileMode.Open, FileAccess.Read)
                Else
                    fs = New FileStream("C:\SierraDocs\Imag\sierra6-2.jpg", FileMode.Open, FileAccess.Read)
                End If
                br = New BinaryReader(fs)
                ' Reads the whole file at once. Convert.ToInt32 throws for a file over
                ' Int32.MaxValue bytes, and the empty Catch leaves that row without the image.
                Dim bs() As Byte = br.ReadBytes(Convert.ToInt32(fs.Length))
                filaFac("aJpg") = bs
            Catch ex As Exception
            Finally
                ' Nothing when the image could not be opened.
                If br IsNot Nothing Then br.Close()
                If fs IsNot Nothing Then fs.Close()
            End Try
        Next
        modVars.davFactura = modVars.dasFactura.Tables("tabFac").DefaultView
    End Sub
#End Region

#Region "Leer_Factura2"
    ''' <summary>
    ''' Loads the lines for folio mintFolio and client mCveRfc into a new DataSet as table tabFac
    ''' and points davFactura at its default view. A folio with no lines gives an empty view, so
    ''' Crear_Pdf2's row loop does nothing. The connection is closed and disposed whatever happens.
    ''' </summary>
    Private Sub Leer_Factura2()
        Try
            cnnBDRFCfactura.ConnectionString = mstrCnnBDRFC
            cnnBDRFCfactura.Open()
            strFactura = "SELECT * FROM vwRfcFacturaWeb WHERE aNumeroFactura = " & PreparaStr(mintFolio) & " AND aCli = " & PreparaStr(mCveRfc)
            dapFactura.SelectCommand = New SqlClient.SqlCommand(strFactura, cnnBDRFCfactura)
            dasFactura = New DataSet
            dapFactura.Fill(dasFactura, "tabFac")
            If dasFactura IsNot Nothing Then
                davFactura = dasFactura.Tables("tabFac").DefaultView
            End If
        Catch ex As Exception
            ' The PDF then has no rows rather than an earlier invoice's.
            WriteErrorLog("Leer Factura2: " & ex.Message)
            dasFactura = New DataSet
            davFactura = dasFactura.Tables.Add("tabFac").DefaultView
        Finally
            dapFactura.Dispose()
            dasFactura.Dispose()
            cnnBDRFCfactura.Close()
            cnnBDRFCfactura.Dispose()
        End Try
    End Sub
#End Region

#Region "Enviar_Correo"
    ''' <summary>
    ''' Sends the PDF and XML for mDoc to mDllCorreo, which first replaces mCliEma. mSegSmtp 1 turns
    ''' SSL off, and any other value turns it on. Each attachment is added only when its file
    ''' exists. bolInter becomes True only after a successful send. Send failures are logged, but
    ''' errors while building the message, such as a non-numeric port or an invalid sender address,
    ''' come before the Try and leave the sub.
    ''' </summary>
    Public Sub Enviar_Correo()
        Dim msg As New MailMessage
        Dim clien As SmtpClient = New SmtpClient
        Dim strPathFile As String = mPathPdf & mDoc & ".pdf"
        Dim strPathFile1 As String = mPathCfd & mDoc & ".xml"
        modVars.modNombreEmpresa = modVars.modNombreEmpresa.Trim
        modVars.mCliEma = mDllCorreo
        intSsl = mSegSmtp
        Select Case intSsl
            Case 0
                bolSsl = True
            Case 1
                bolSsl = False
            Case Else
                bolSsl = True
        End Select
        clien.Credentials = New NetworkCredential(mDeEmi, mPswEmi)
        clien.Port = CInt(mPtoSmtp)
        clien.Host = modVars.mSvrSmtp
        clien.EnableSsl = bolSsl
        With msg
            .From = New MailAddress(modVars.mDeEmi)
            ' An empty address adds no recipient. SmtpClient.Send then throws for the missing
            ' recipient, and the handler below logs it.
            If Len(mCliEma) > 0 Then
                .To.Add(mCliEma)
            End If
            .Subject = "Factura " & mDoc & " de " & modVars.modNombreEmpresa & "  " & modVars.mAsuEmi
            .Body = modVars.mMsgEmi & "  ** Se adjunta Comprobante Fiscal Digital **"
            If File.Exists(strPathFile) Then
                Dim att As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(strPathFile)
                .Attachments.Add(att)
            End If
            If File.Exists(strPathFile1) Then
                Dim att As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(strPathFile1)
                .Attachments.Add(att)
            End If
        End With
        Try
            clien.Send(msg)
            bolInter = True
            msg.Attachments.Dispose()
            modFunctions.WriteEmailLog("Correo enviado a: " & modVars.mCliEma)
            modFunctions.WriteErrorLog("Correo enviado a: " & modVars.mCliEma)
        Catch ex As Exception
            modFunctions.WriteErrorLog("Error al enviar correo: " & ex.Message)
        Finally
            ' Releases the attachments' files and the connection whether or not the send worked.
            msg.Dispose()
            clien.Dispose()
        End Try
    End Sub
#End Region

#Region "Grabar_Mail"
    ''' <summary>
    ''' Records the sent mail in RfcEnv with today's date as yyyyMMdd without time, the fixed status
    ''' "A", the client's key, name and address, the subject and strMensaje. The subject joins mFac,
    ''' a space, and then mFec and mAsuEmi with nothing between them.
    ''' </summary>
    Private Sub Grabar_Mail()

        strFechaG = Format(Today.Date, "yyyyMMdd")
        strAsunto = modVars.mFac & " " & modVars.mFec & modVars.mAsuEmi

        strFacturas = "INSERT INTO RfcEnv VALUES (" & PreparaStr(strFechaG) & "," & PreparaStr("A") & "," & PreparaStr(modVars.mCliCve) & "," & PreparaStr(mCliNom) & "," & PreparaStr(mCliEma) & "," & PreparaStr(strAsunto) & "," & PreparaStr(strMensaje) & ")"

        dapFacturas.InsertCommand = New SqlClient.SqlCommand(strFacturas, cnnBDRFC)
        strDatos = strFacturas
        Actualiza_datos()

    End Sub
#End Region

End Class
