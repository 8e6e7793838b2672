' Turns a sales ticket number, a customer RFC and an email address into a stamped electronic
' invoice, and reports the outcome as a classResponse. Factura is the entry point: it resets the
' response fields and runs PrepInitialData, TicketSearch, RFCSearch and GenerateCFDI in that
' order, each step running only when the previous one returned True. The steps share state through
' many instance fields and shared values such as mDllMsg, mDllStatus and mVecRfc, so the error
' text a step leaves in mDllMsg is what the caller receives. Single-character flags in mVecRfc,
' read by position, switch behaviours such as accepting only current-month tickets or how the
' PDF's payment fields are filled. Database connection strings are built from Url.txt and the
' current year, so PrepInitialData must succeed before any database work.
Imports System.IO
Imports System.Net.Mail
Imports System.Text

Partial Public Class Facturacion
    'conexiones
    Dim cnnBDWeb As New SqlClient.SqlConnection
    ''' <summary>
    ''' Each connection object is created with the class instance and has an empty connection string
    ''' until one is assigned.
    ''' </summary>
    Dim cnnBDRFC As New SqlClient.SqlConnection
    Dim cnnBDRFCfactura As New SqlClient.SqlConnection
    Dim cnnBDRFCCiu As New SqlClient.SqlConnection
    Dim cnnBDRFCCli As New SqlClient.SqlConnection
    Dim cnnBDRFCfolio As New SqlClient.SqlConnection
    Dim cnnBDRFCRef As New SqlClient.SqlConnection
    Dim cnnBDRFCIva As New SqlClient.SqlConnection
    Dim cnnBD As New SqlClient.SqlConnection

    'Conexion a base de datos: Profit plus
    'Proviene de la tabla parámetros de Profit
    Dim strcnnBD As String    'Connection string a ProfitWin
    'Connection strins
    Dim strcnnBDWeb As String
    Dim strBDWeb As String

    'Conexión a SvrVentas para meter facturas
    Dim dapCveS As New SqlClient.SqlDataAdapter
    Dim cmdCveS As New SqlClient.SqlCommand
    Dim darCveS As SqlClient.SqlDataReader
    Dim strCveS As String   ' Clave de SAT en Catalogo_Sat
    Dim dapUniS As New SqlClient.SqlDataAdapter
    Dim cmdUniS As New SqlClient.SqlCommand
    Dim darUniS As SqlClient.SqlDataReader
    Dim strUniS As String   ' Clave de Unidad en Catalogo_Sat

    'Conexion a BDRFC para meter facturas
    Dim cmdDatos As New SqlClient.SqlCommand
    Dim dapDatos As New SqlClient.SqlDataAdapter
    Dim dasDatos As New DataSet
    Dim DarDatos As SqlClient.SqlDataReader
    Dim davDatos As New DataView
    Dim datDatos As New DataTable
    Dim strDatos As String

    Dim dapParametros As New SqlClient.SqlDataAdapter
    Dim cmdParametros As New SqlClient.SqlCommand
    Dim darParametros As SqlClient.SqlDataReader
    Dim strParametros As String

    Dim dapCiudades As New SqlClient.SqlDataAdapter
    Dim cmdCiudades As New SqlClient.SqlCommand
    Dim darCiudades As SqlClient.SqlDataReader
    Dim strCiudades As String

    Dim dapFacturas As New SqlClient.SqlDataAdapter
    Dim dasFacturas As New DataSet
    Dim cmdFacturas As New SqlClient.SqlCommand
    Dim strFacturas As String

    Dim dapCli As New SqlClient.SqlDataAdapter
    Dim cmdCli As New SqlClient.SqlCommand
    Dim darCli As SqlClient.SqlDataReader
    Dim dasCli As New DataSet
    Dim strCli As String

    Dim dapFolioF As New SqlClient.SqlDataAdapter
    Dim cmdFolioF As New SqlClient.SqlCommand
    Dim dasFolioF As New DataSet
    Dim darFolioF As SqlClient.SqlDataReader
    Dim strFolioF As String

    'Conexion a Catalogo_RFC para meter RFC
    Dim dapClientes As New SqlClient.SqlDataAdapter
    Dim dasClientes As New DataSet
    Dim davClientes As New DataView
    Dim cmdClientes As New SqlClient.SqlCommand
    Dim darClientes As SqlClient.SqlDataReader
    Dim strClientes As String

    'Catalogo_Concepto
    Dim dapConceptos As New SqlClient.SqlDataAdapter
    Dim cmdConceptos As New SqlClient.SqlCommand
    Dim strConceptos As String
    Dim darConceptos As SqlClient.SqlDataReader

    'Tablas Cardex
    Dim dapCdx As New SqlClient.SqlDataAdapter
    Dim darCdx As SqlClient.SqlDataReader
    Dim dasCdx As New DataSet
    Dim cmdCdx As New SqlClient.SqlCommand
    Dim strCdx As String
    Dim davCdx As New DataView
    Dim datCdx As New DataTable

    Dim cmdSum As New SqlClient.SqlCommand
    Dim strSum As String

    ''' <summary>
    ''' Holds a stored-procedure call as text rather than a query; strIncRef below does the same for
    ''' dbo.FolioRef.
    ''' </summary>
    Dim strIncFolio As String = "EXEC dbo.FolioRfc"
    Dim cmdFolio As New SqlClient.SqlCommand
    Dim strFolio As String
    Dim intFolio As Integer

    'Tabla de IVAs
    Dim dapIvas As New SqlClient.SqlDataAdapter
    Dim cmdIvas As New SqlClient.SqlCommand
    Dim darIvas As SqlClient.SqlDataReader
    Dim strIvas As String

    Dim strIncRef As String = "EXEC dbo.FolioRef"
    Dim cmdRef As New SqlClient.SqlCommand
    Dim strRef As String
    Dim intRef As Integer

    ''' <summary>
    ''' UTF8Encoding(False) writes no byte-order mark, so text written with it starts directly with
    ''' its content.
    ''' </summary>
    Private UTF8withoutBOM As New System.Text.UTF8Encoding(False)
    'ruta del log de errores, nombre de archivo de comprobante temporal y timbrado
    Dim cfdiXmlTemp As String
    Dim cfdiXmlTimb As String

    'body del xml de facturas
    Dim pathXml As String, qrFile As String
    'fecha, sello, certificado, total, folio, concepto, subtotal
    Dim t As String, folio As String, concepto As String, subtotal As String
    Dim iva As String, total As String, fol As String
    Dim id_c As String
    'rfc, cliente, clave cliente,cp, pais,estado,municipio,colonia
    Dim rfc As String, nombre As String
    Dim cp As String
    Dim pais As String, estado As String, municipio As String, colonia As String
    Dim noext As String, calle As String, regimen As String
    Dim email As String
    'cadenas originales
    Dim CfdiBase As String, xsltCadenaoriginal As String, esquemaCFDv3 As String, cfdiTimTxt As String
    Dim totalCFDI As String
    'Variables para ticket
    Dim strTkt As String
    Dim strFec As String
    Dim strBKmmddaaaa As String
    Dim strNom As String
    Dim strDom As String
    Dim strNum As String
    Dim strCol As String
    Dim strCp As String
    Dim strCiu As String
    Dim strEdo As String
    Dim strPai As String
    Dim strMun As String
    Dim strEma As String
    Dim strEma2 As String
    Dim strAno As String
    Dim strFue As String

    Dim strDes As String
    Dim strReferencia As String
    Dim strDocXmlAnt As String
    Dim strDocXml As String
    Dim strBDRFC As String
    Dim strcnnBDRFC As String
    Dim strRfc As String
    Dim strTip As String
    Dim strFechaG As String
    'Variables para amortización
    Dim strClave As String
    Dim strLinea As String
    Dim intFolNotaX As Integer
    Dim intFactX As Integer

    Dim intI As Integer
    Dim intDias As Integer
    Dim intSum As Integer
    ''' <summary>
    ''' Check digit computed by Calcular_DigVer; TicketSearch compares it with the 16th character of
    ''' the ticket.
    ''' </summary>
    Dim intDig As Integer
    Dim intK As Integer
    Dim intSup As Integer

    Dim datFechX As Date
    Dim datFecSel As Date
    Dim strNombX As String

    Dim decTotaX As Decimal
    Dim bolErrTransf As Boolean
    Dim bolExisteFolio As Boolean

    Dim bolExiste As Boolean
    Dim strOrder1 As String = "ORDER1.QUE"
    Dim strDestino As String
    Dim ExisteCarpeta As Boolean
    Dim bolExisteCli As Boolean
    Dim strPswUsr, strPswSft
    Dim strZip As String
    Dim strUrl = "http://"
    Dim intNumIni As Integer
    Dim intSsl As Integer
    Dim strUniX As String
    Dim strSkuX As String
    Dim strPtrUlt As String
    Dim strPtrCta As String
    Dim strPluX As String
    Dim strDesX As String
    Dim strDesConX As String

    Dim strProp As String
    Dim strPorcIva As String
    Dim strNumSiva As String
    Dim strCiuX As String
    Dim strEdoX As String
    Dim strPaiX As String
    Dim strCveCiu As String
    Dim strLicencia As String
    Dim strEmailX As String
    Dim strMensaje As String
    Dim strB10, strB40, dblP1, dblP2, dblP3, dblP4, dblB10 As String
    ''' <summary>
    ''' Holds the ticket in its normalized 16-character form, built in TicketSearch.
    ''' </summary>
    Dim strPathUrl, strSku As String
    Dim strMsg, strAsunto As String
    Dim strTabIva As String
    Dim decExtX As Decimal

    Dim decTotIvaX As Decimal
    Dim decTotNotX As Decimal
    Dim decPropX As Decimal

    Dim decAjuTotX As Decimal
    Dim decAjuX As Decimal

    Dim decCanX As Decimal
    Dim decUniX As Decimal
    Dim decPropTotX As Decimal
    Dim decPorDscX As Decimal
    'Facturación
    Dim decPropina As Decimal
    Dim decSubSiva As Decimal
    Dim decTotal As Decimal
    Dim decPorDsc As Decimal

    Dim claImpTxt As New claseImporteAtexto
    Dim claRedondeo As New claseRedondeo
    Dim proProc As New Process

    Dim bolInter As Boolean
    Dim bolSsl As Boolean
    Dim bolFac As Boolean
    Dim bolExisteTkt As Boolean

    ' Facturas electrónicas
    Dim datTabla As New DataTable
    Dim dr1 As DataRow
    Dim intKont As Integer
    Dim objStreamReader As System.IO.StreamReader
    Dim objDesencriptado
    Dim flg1 As Boolean = False
    Dim flg2 As Boolean = False
    Dim validSchema As Boolean = True
    Dim okValida As Boolean = False
    'XML del CFDI
    Dim CfdiXML As New Xml.XmlDocument
    Dim CFDITimbrado As New Xml.XmlDocument
    Dim CFDICompleto As New Xml.XmlDocument
    'Variables tomadas del archivo de configuración
    Dim prod_endpoint As String = "TimbradoEndpoint_PRODUCCION"
    Dim test_endpoint As String = "TimbradoEndpoint_TESTING"
    Dim strPswBD As String = "<db-password>"

    'nuevo prefactura
    Dim NumAle As New Random
    Dim intNumAle As Integer
    Dim strFecTkt As String
    Dim strFecAct As String
    Dim intRegFis As Integer
    Dim intMetPag As Integer
    Dim intForPag As Integer
    ''' <summary>
    ''' Number of "1" flags among the first 100 positions of mVersionBD, counted in PrepInitialData.
    ''' </summary>
    Dim intVer As Integer
    Dim certificadoSello, claveCertSello As String
    Dim CertificadoPac, ClaveCertPac As String
    Dim bolTimbrar As Boolean = True
    Dim bolExisteRegistro As Boolean
    Dim decTotIva As Decimal
    Dim decCan As Decimal
    Dim decUni As Decimal
    Dim decExt As Decimal
    Dim decIva As Decimal
    Dim decPiv As Decimal
    Dim decDif As Decimal
    Dim decTotSub As Decimal
    Dim strCveSat As String
    Dim strUniSat As String
    Dim strDescripcion As String
    Dim strUni As String
    Dim strMsgError As String
    Dim strStaSku As String
    Dim strTabIva2 As String
    Dim strCveSatDes As String
    Dim strUniSatDes As String
    Dim strClaveIva As String
    Dim decPorcIva As Decimal
    Dim strDesc As String
    Dim datFecAut As Date
    Dim bolIvaCero As Boolean = False
    Dim decUltIva As Decimal = 0
    Dim intUltIva As Integer = 0
    Dim decUltPorIva As Decimal = 0
    Dim datFecTkt As Date
    Dim decUni2X As Decimal
    Dim decDsc2X As Decimal
    Dim decSub As Decimal
    Dim decDsc As Decimal
    Dim decDscUni As Decimal
    Dim decSubY As Decimal
    Dim decIvaY As Decimal
    ''' <summary>
    ''' Ticket folio as a number; it is 0 when the folio digits are not numeric.
    ''' </summary>
    Dim intTkt As Integer
    Dim bolExisteFac As Boolean
    ''' <summary>
    ''' Records the caller's inputs in shared fields and starts from status 400 with empty serie,
    ''' folio, UUID and message. Status 400 stays unless GenerateCFDI changes it, so any earlier
    ''' failure returns 400 with that step's message. The return value of GenerateCFDI is not read;
    ''' only the shared fields decide the response.
    ''' </summary>
    Public Function Factura(ByVal stCorreo As String, ByVal stNombre As String, ByVal stRFC As String _
                         , ByVal stTicket As String, ByVal stIp As String, ByVal stPath As String) As classResponse
        mIp = stIp
        mDllCorreo = stCorreo
        mDllRFC = stRFC
        mDllNombre = stNombre
        mDllTicket = stTicket
        mDllStatus = "400"
        mDllSerie = String.Empty
        mDllFolio = String.Empty
        mDllUUID = String.Empty
        mDllMsg = String.Empty

        ' CreateDirectory creates every missing folder on the path and does nothing when the
        ' folder already exists, so it can run on every call.
        System.IO.Directory.CreateDirectory(mPathDocs + "\WSDL\Base")
        If PrepInitialData() Then
            If TicketSearch(stTicket) Then
                If RFCSearch(stRFC) Then
                    GenerateCFDI()
                End If
            End If
        End If

        ' Statuses 201 and 200 replace whatever message the steps left with a fixed text naming
        ' the ticket; any other status returns mDllMsg unchanged.
        If mDllStatus = "201" Then
            mDllMsg = "La Nota " + mDllTicket + " ya se encuentra facturada"
        End If

        If mDllStatus = "200" Then
            mDllMsg = "Nota " + mDllTicket + " facturada con exito"
        End If

        Return New classResponse With {.Serie = mDllSerie, .Folio = mDllFolio, _
                                       .UUID = mDllUUID, .opcion = mDllMsg, _
                                       .Status = mDllStatus}
    End Function

    Public Function PrepInitialData() As Boolean

        ' Url.txt supplies the licence key as its first entry and the SQL server as its second
        ' entry, and the server also becomes mstrSvrSql.
        If File.Exists(mPathDocs + "\WSDL\Url.txt") Then
            Dim arr1 As String()
            arr1 = FileToArray(mPathDocs + "\WSDL\Url.txt")
            modClaveLicencia = arr1(0)
            mPathSvrFac = arr1(1)
            mstrSvrSql = mPathSvrFac
            mstrPswSql = "<db-password>"
            modAno = CStr(Today.Year)
            ' Output folders are split by the current year, for example ...\FE\Ventas\Pdf\
            ' followed by the four-digit year.
            mPathPdf = mPathDocs + "\FE\Ventas\Pdf\" + modAno + "\"
            mPathCfd = mPathDocs + "\FE\Ventas\Cfd\" + modAno + "\"
            ' Asignar_ConexionBD needs the server and password set just above, and it runs before
            ' the readers that follow it.
            Asignar_ConexionBD()
            Verificar_carpeta()
            Leer_Parametros()
            Leer_VectorVersion()
            intVer = 0
            ' Mid returns an empty string past the end of mVersionBD, so a shorter value simply
            ' counts fewer ones. At least 45 are required: a value with 44 ones is rejected.
            For intI = 1 To 100
                If Mid(mVersionBD, intI, 1) = "1" Then
                    intVer = intVer + 1
                End If
            Next
            If intVer < 45 Then
                mDllMsg = "Versión no actualizada 45..."
                WriteErrorLog(mDllMsg)
                mBolProcessError = True
                Return False
            End If
            Autorizar_Sistema()
            Leer_Concepto0000()
            ' Forcing flag 35 to "0" means that whenever stamping fails in GenerateCFDI(),
            ' Registrar_FolioNoTimbrado always runs and records the folio taken before the
            ' failure.
            Mid(mVecRfc, 35, 1) = "0"
            Return True
        Else
            mDllMsg = "Archivo URL.txt no existe..."
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
            Return False
        End If
    End Function
    Public Function TicketSearch(ByVal stTicket As String) As Boolean
        'Proceso de 1-Buscar ticket
        Borrar_Zip()
        Carga_FormatoGrid()
        Leer_Parametros()
        ' Only 13- and 16-character tickets are accepted. A 13-character one gets "000" in front,
        ' which places it in branch 000, so both forms share one layout: branch (1-3), folio
        ' (4-9), date as MMDDYY (10-15) and check digit (16).
        Select Case Len(stTicket)
            Case 13
                strSku = "000" + stTicket
            Case 16
                strSku = stTicket
            Case Else
                mDllMsg = "Número de nota inválido..."
                WriteErrorLog(mDllMsg)
                mBolProcessError = True
                Return False
        End Select
        mSuc = Mid(strSku, 1, 3)
        Try
            ' CInt throws on non-numeric branch digits, and that rejects the ticket.
            mintSuc = CInt(mSuc)
        Catch ex As Exception
            mDllMsg = "Número de nota inválido..."
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
            Return False
        End Try
        Try
            mFolX = Mid(strSku, 4, 6)
        Catch ex As Exception
            mFolX = ""
        End Try
        Try
            mFecX = Mid(strSku, 10, 6)
        Catch ex As Exception
            mFecX = ""
        End Try
        Try
            mDigX = Mid(strSku, 16, 1)
        Catch ex As Exception
            mDigX = ""
        End Try
        ' For date digits MMDDYY, mBk becomes "BK" + MMDD + "20" + YY and strFecTkt becomes MM +
        ' "20" + YY. strFecAct is the current month padded to two digits followed by the
        ' four-digit year, so it compares directly with strFecTkt.
        mBk = "BK" + Mid(strSku, 10, 4) + "20" + Mid(strSku, 14, 2)
        strFecTkt = Mid(strSku, 10, 2) + "20" + Mid(strSku, 14, 2)
        strFecAct = StrDup(2 - Len(Now.Month.ToString), "0") + Now.Month.ToString + Now.Year.ToString
        ' Date digits that cannot be turned into a date make the ticket invalid.
        Try
            ' DateSerial takes year "20"+YY, month MM and day DD, converted from strings. It rolls
            ' out-of-range numbers over instead of failing, so month 13 becomes January of the
            ' next year. Only digits that cannot be read as numbers reach the Catch.
            mdatFecTkt = DateSerial("20" + Mid(mFecX, 5, 2), Mid(mFecX, 1, 2), Mid(mFecX, 3, 2))
        Catch ex As Exception
            mDllMsg = "Número de nota inválido..."
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
            Return False
        End Try
        ' Flag 39 of mVecRfc accepts only tickets from the current calendar month; otherwise the
        ' limit is an age of mintDias days.
        If Mid(mVecRfc, 39, 1) = "1" Then
            If strFecTkt = strFecAct Then

            Else
                mDllMsg = "Solo notas del Mes..."
                WriteErrorLog(mDllMsg)
                mBolProcessError = True
                Return False
            End If
        Else
            Try
                ' Date digits that cannot be turned into a date were rejected above; if this
                ' still fails, the age is taken as 0 days and the age check below passes.
                intDias = DateDiff(DateInterval.Day, DateSerial("20" + Mid(mFecX, 5, 2), Mid(mFecX, 1, 2), Mid(mFecX, 3, 2)), Now)
            Catch ex As Exception
                intDias = 0
            End Try
            ' With mintDias = 3, a ticket 5 days old fails (5 > 3) and the message names the date
            ' 3 days before now, while a ticket exactly 3 days old passes. With mintDias = 0 only
            ' a ticket dated today passes.
            If intDias > mintDias Then
                datFecAut = DateAdd(DateInterval.Day, 0 - mintDias, Now)
                If mintDias = 0 Then
                    mDllMsg = "Sólo notas de hoy... " + datFecAut.Date.ToShortDateString
                    WriteErrorLog(mDllMsg)
                Else
                    mDllMsg = "Sólo desde " + datFecAut.Date.ToShortDateString
                    WriteErrorLog(mDllMsg)
                End If
                mBolProcessError = True
                Return False
            End If
        End If
        ' Val returns 0 for a non-digit character, so such a ticket can only pass when the
        ' computed digit is 0.
        Calcular_DigVer()
        If intDig = Val(mDigX) Then
            ' Valida_Nota returning False is reported as already invoiced, except when mbolErrCop
            ' is set, which is reported as a missing docs folder.
            If Not Valida_Nota() Then
                If Not mbolErrCop Then
                    mDllMsg = "Nota ya facturada..."
                    WriteErrorLog(mDllMsg)
                    mBolProcessError = True
                    Return False
                Else
                    mDllMsg = "No existe carpeta docs..."
                    WriteErrorLog(mDllMsg)
                    mBolProcessError = True
                    Return False
                End If
            Else
                Try
                    ' A non-numeric folio becomes 0 here instead of rejecting the ticket.
                    intTkt = CInt(mFolX)
                Catch ex As Exception
                    intTkt = 0
                End Try
                Leer_TktMul()
                ' The outcome of Leer_TktMul is read from bolExisteFac and reported with the same
                ' two messages as the Valida_Nota check.
                If bolExisteFac Then
                    If Not mbolErrCop Then
                        mDllMsg = "Nota ya facturada..."
                        WriteErrorLog(mDllMsg)
                        mBolProcessError = True
                        Return False
                    Else
                        mDllMsg = "No existe carpeta docs..."
                        WriteErrorLog(mDllMsg)
                        mBolProcessError = True
                        Return False
                    End If
                Else
                    Leer_SvrVtas()
                    Leer_Ticket()
                    ' The zero-total test comes before the existence test, so whenever mdecTotal
                    ' is 0 the reply is "Nota en cero" even if bolExisteTkt is False.
                    If mdecTotal = 0 Then
                        mDllMsg = "Nota en cero..."
                        WriteErrorLog(mDllMsg)
                        mBolProcessError = True
                        Return False
                    End If
                    If bolExisteTkt Then
                        Leer_Plus()
                        ' Leer_Plus is judged by the number of rows visible in davCardex; none
                        ' means there is nothing to bill.
                        If davCardex.Count = 0 Then
                            mDllMsg = "Cuenta sin productos..."
                            WriteErrorLog(mDllMsg)
                            mBolProcessError = True
                            Return False
                        End If
                    Else
                        mDllMsg = "No existe la nota..."
                        WriteErrorLog(mDllMsg)
                        mBolProcessError = True
                        Return False
                    End If
                End If
            End If
        Else
            mDllMsg = "Número de nota inválido..."
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
            Return False
        End If
        Return True
    End Function
    Public Function RFCSearch(ByVal stRFC As String) As Boolean
        ' An RFC shorter than 12 characters is rejected. After upper-casing, its last character
        ' must be "A" or a digit, so an RFC ending in "Z" fails while one ending in "7" or "a"
        ' passes.
        If Len(stRFC) < 12 Then
            mDllMsg = "RFC no valido!!"
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
            Return False
        Else
            ' The upper-cased value lives only in the ByVal parameter; the caller's string and
            ' mDllRFC keep their original case.
            stRFC = stRFC.ToUpper
            If Mid(stRFC, Len(stRFC), 1) <> "A" Then
                If Not IsNumeric(Mid(stRFC, Len(stRFC), 1)) Then
                    mDllMsg = "RFC no valido!!"
                    WriteErrorLog(mDllMsg)
                    mBolProcessError = True
                    Return False
                End If
            End If
            ' A failed read sets mBolProcessError and leaves its error in mDllMsg, so an
            ' existing customer is not reported as missing.
            mBolProcessError = False
            Leer_Rfc()
            If mBolProcessError Then Return False
            If Not mExisteRfc Then
                mDllMsg = "No se encontro cliente!!"
                WriteErrorLog(mDllMsg)
                mBolProcessError = True
                Return False
            Else
                ' On success, the RFC reported to the caller is replaced by the value found in
                ' strRfc.
                mDllRFC = strRfc
                Return True
            End If
        End If
    End Function
    Public Function GenerateCFDI() As Boolean
        'Proceso de 2-Generar CFDI
        mBolErr = False
        If Not Verifica_Nota() Then
            ' When the check itself failed, mBolErr is set and mDllMsg holds the error: nothing
            ' is invoiced and nothing is reported as already invoiced.
            If mBolErr Then Return False
            ' For an already invoiced ticket, the response fields serve as carriers: whatever
            ' Verifica_Nota left in serie, folio, message and status is trimmed into mFeSer, mFac,
            ' mFec and mCli. The folio is left-padded to 8 digits, so serie "A" with folio "123"
            ' gives mFac "00000123" and an mDoc starting with "A00000123 ". mDllSerie and
            ' mDllFolio are not cleared, so the 201 response carries them.
            mFeSer = mDllSerie.TrimEnd
            mFac = mDllFolio.PadLeft(8, "0"c).TrimEnd
            mFec = mDllMsg.TrimEnd
            mCli = mDllStatus.TrimEnd
            mDoc = mFeSer + mFac + " " + mFec + " " + mCli
            mDllMsg = "Nota ya facturada..."
            mDllStatus = "201"
            WriteErrorLog(mDllMsg)
            Return False
        End If
        Asignar_variables_Receptor()
        ' The connection string is rebuilt here, picking up the current year again before the RFC
        ' is written.
        Asignar_ConexionBD()
        mBolErr = False
        Grabar_Rfc()
        If mBolErr Then
            mDllMsg = "Error al grabar RFC..."
            WriteErrorLog(mDllMsg)
            Return False
        End If
        mBolErr = False
        ' The reference and the folio are taken before Crear_Factura_y_Timbrar runs. The mBolErr
        ' cleared just above is what reports the stamping outcome.
        Proceso_Referencia()
        Generar_FolioAntesDeTimbrar()
        Crear_Factura_y_Timbrar()
        If Not mBolErr Then
            Grabar_factura()
            Grabar_cardex()
            ' A stamped invoice whose record or cardex rows could not be written is not
            ' reported as done; the PDF and mail still go out.
            If mBolErr Then
                mDllStatus = "400"
                mDllMsg = "Error al grabar factura..."
                WriteErrorLog(mDllMsg)
            End If
            ' Before Crear_Pdf2 runs, flag 43 fills the fiscal fields from a second set of values.
            ' The payment method is cut to its first two characters before Asignar_MetPag. mCtaPag
            ' takes the old mUsoCfdi before mUsoCfdi is replaced by mUsoCfdi2, so these lines must
            ' keep their order. In both branches, mLugExp2 keeps the previous place of issue
            ' before mLugExp becomes modCodPos.
            If Mid(mVecRfc, 43, 1) = "1" Then
                mRegFis = mRegFis2
                Try
                    mMetPagWeb = Mid(mMetPagWeb, 1, 2)
                Catch ex As Exception
                    mMetPagWeb = "01"
                End Try
                Asignar_MetPag()
                mForPag = mMetPagDes
                mMetPagWeb = mMetPag2
                mCtaPag = mUsoCfdi
                mLugExp2 = mLugExp
                mLugExp = modCodPos
                mUsoCfdi = mUsoCfdi2
            Else
                mCtaPag = "0000"
                mLugExp2 = mLugExp
                mLugExp = modCodPos
                mRfcPac = ""
            End If
            Crear_Pdf2()
            ' strMensaje starts as the email-failure text and changes only when Enviar_Correo
            ' returns: bolInter False gives the internet message and True gives the sent message.
            ' An exception leaves strMensaje at its default and writes that same text into
            ' mDllMsg.
            strMensaje = "No se envió correo.  Revise su email - Web."
            Try
                Enviar_Correo()
                If bolInter = False Then
                    strMensaje = "No se envió correo.  Error en internet - Web."
                Else
                    strMensaje = "Documento PDF y XML enviado - Web."
                End If
            Catch ex As Exception
                mDllMsg = "No se envió correo.  Revise su email - Web."
            End Try
            ' Grabar_Mail runs whatever the email outcome was.
            Grabar_Mail()
            ' Valida_Nota is the same check TicketSearch used; Copiar_Docs runs only when it now
            ' returns False.
            If Not Valida_Nota() Then
                Copiar_Docs()
            End If
        Else
            If Mid(mVecRfc, 35, 1) <> "1" Then
                Registrar_FolioNoTimbrado()
            End If
            mDllMsg = "Error al generar factura..."
            WriteErrorLog(mDllMsg)
            Return False
        End If
        ' Borrar_jpg runs only on the stamped path. True is returned even when saving the invoice
        ' set status 400, and Factura does not read the return value.
        Borrar_jpg()
        Return True
    End Function
    Private Sub Asignar_ConexionBD()

        ' The catalog name carries the licence key and the current year: key "X1" gives
        ' "BDRfc_X1_" followed by the year, so the catalog changes with the year. mstrSvrSql and
        ' mstrPswSql must already be set by PrepInitialData. POOLING=FALSE makes each opened
        ' connection a new physical one.
        modAno = CStr(Today.Year)
        strBDRFC = "BDRfc_" + modClaveLicencia + "_" + modAno
        mstrCnnBDRFC = "Data Source=" & mstrSvrSql & ";User ID=sa;Password=" & mstrPswSql & ";Initial Catalog=" & strBDRFC & ";POOLING=FALSE"
    End Sub

End Class
