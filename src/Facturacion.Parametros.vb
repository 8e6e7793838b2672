Imports System.Data.SqlClient

Partial Public Class Facturacion

#Region "Rutinas Cliente"

    ''' <summary>
    ''' Loads the single parameters row with key "0001" into shared values. Each column has its own
    ''' Try, so one missing or unreadable column falls back to its default without stopping the
    ''' rest. If no row matches, every value keeps what it held before.
    ''' </summary>
    Private Sub Leer_Parametros()
        Try
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()

            ' SELECT * with reads by ordinal ties every index below to the column order of
            ' RfcParametros. Inserting or reordering a column shifts the reads. A read of the
            ' wrong type then drops silently into its default instead of failing.
            strParametros = "SELECT * FROM RfcParametros " & _
            "WHERE RfcParametros_ClaveParametros = " & PreparaStr("0001")

            cmdParametros = New SqlClient.SqlCommand(strParametros, cnnBDRFC)
            dapParametros.SelectCommand = New SqlClient.SqlCommand(strParametros, cnnBDRFC)
            darParametros = cmdParametros.ExecuteReader

            If darParametros.HasRows Then
                If darParametros.Read Then
                    'Version de factura
                    Try
                        ' "000" is used when the version column cannot be read.
                        mVersionFactura = darParametros.ReadString(6).Trim
                    Catch ex As Exception
                        mVersionFactura = "000"
                    End Try
                    'Clave manual de negativo facturacion
                    Try
                        modClaveFacManual = darParametros.ReadString(9).Trim
                    Catch ex As Exception
                        modClaveFacManual = "0001"
                    End Try
                    'Carga el valor del iva
                    Try
                        modIvaIncluido = darParametros.ReadString(11)
                    Catch ex As Exception
                        modIvaIncluido = "1"
                    End Try
                    'Carga la serie de facturacion
                    Try
                        mFeSer = darParametros.ReadString(22).Trim
                    Catch ex As Exception
                        mFeSer = ""
                    End Try
                    'Ruta de los archivos selladores
                    Try
                        mFeRutSel = darParametros.ReadString(23).Trim
                    Catch ex As Exception
                        mFeRutSel = ""
                    End Try
                    ':::: Obtener el ultimo valor de la ruta del sello :::::
                    Dim VecRutSel As String() = mFeRutSel.Split("\")
                    mFeRutSel = mPathDocs & "\WSDL\Cer\" & VecRutSel(VecRutSel.Length - 1)

                    'Password del sello
                    Try
                        mFeSelPsw = darParametros.ReadString(24).Trim
                    Catch ex As Exception
                        mFeSelPsw = ""
                    End Try
                    'Ruta del certificado
                    Try
                        mFeRutCer = darParametros.ReadString(25).Trim
                    Catch ex As Exception
                        mFeRutCer = ""
                    End Try
                    ':::: Obtener el ultimo valor de la ruta del certificado :::::
                    Dim VecRutCer As String() = mFeRutCer.Split("\")
                    mFeRutCer = mPathDocs & "\WSDL\Cer\" & VecRutCer(VecRutCer.Length - 1)
                    'Numero del certificado
                    Try
                        mFeNumCer = darParametros.ReadString(26).Trim
                    Catch ex As Exception
                        mFeNumCer = ""
                    End Try
                    'Carga el Valor/ObtenerCadena de la cadena SSL del certificado
                    Try
                        mfecadCer = darParametros.ReadString(27).Trim
                    Catch ex As Exception
                        mfecadCer = ""
                    End Try
                    Try
                        mFeNumApr = darParametros.ReadString(28).Trim
                    Catch ex As Exception
                        mFeNumApr = ""
                    End Try
                    'Carga el Valor del aprobación de facturación.
                    Try
                        mFeAnoApr = darParametros.ReadString(29).Trim
                    Catch ex As Exception
                        mFeAnoApr = ""
                    End Try
                    ' Carga el valor del numero exterior para tomarlo como numero en documentos electronicos
                    Try
                        modNum = darParametros.ReadString(30).Trim
                    Catch ex As Exception
                        modNum = ""
                    End Try
                    ' Carga el código postal
                    Try
                        modCodPos = darParametros.ReadString(31).Trim
                    Catch ex As Exception
                        modCodPos = ""
                    End Try
                    ' Carga el valor de la Municipio
                    Try
                        modMun = darParametros.ReadString(32).Trim
                    Catch ex As Exception
                        modMun = ""
                    End Try
                    'Carga el valor de SVR SMTP
                    Try
                        mSvrSmtp = darParametros.ReadString(34).Trim
                    Catch ex As Exception
                        ' Fallback mail settings apply per field. A missing server gives
                        ' "smtp.live.com" and a missing port gives "587", independently of each
                        ' other.
                        mSvrSmtp = "smtp.live.com"
                    End Try
                    'Carga el valor de Clave SMTP
                    Try
                        mCveSmtp = darParametros.ReadString(35).Trim
                    Catch ex As Exception
                        mCveSmtp = ""
                    End Try
                    'Carga el valor de segurdad SMTP
                    Try
                        mSegSmtp = darParametros.ReadString(36).Trim
                    Catch ex As Exception
                        mSegSmtp = "0"
                    End Try
                    'Carga el puerto SMTP
                    Try
                        mPtoSmtp = darParametros.ReadString(37).Trim
                    Catch ex As Exception
                        mPtoSmtp = "587"
                    End Try
                    'Carga el valor del Correo de Envio
                    Try
                        mDeEmi = darParametros.ReadString(38).Trim
                    Catch ex As Exception
                        mDeEmi = ""
                    End Try
                    Try
                        mPswEmi = darParametros.ReadString(39).Trim
                    Catch ex As Exception
                        mPswEmi = ""
                    End Try
                    'Carga el Asunto
                    Try
                        mAsuEmi = darParametros.ReadString(40).Trim
                    Catch ex As Exception
                        mAsuEmi = ""
                    End Try
                    'Carga el mensaje
                    Try
                        mMsgEmi = darParametros.ReadString(41).Trim
                    Catch ex As Exception
                        mMsgEmi = ""
                    End Try
                    'Carga el valor de la Copia
                    Try
                        mCopia = darParametros.ReadString(42).Trim
                    Catch ex As Exception
                        mCopia = ""
                    End Try
                    'Carga el valor del Vector de Configuracion
                    Try
                        mVecRfc = darParametros.ReadString(43).Trim
                    Catch ex As Exception
                        ' The all-zero default makes Mid(mVecRfc, 43, 1) read "0", so a missing
                        ' vector always takes the text-column branch below.
                        mVecRfc = StrDup(100, "0")
                    End Try
                    'Carga el valor de la calle del domicilio de la empresa
                    Try
                        modDom = darParametros.ReadString(44).Trim
                    Catch ex As Exception
                        modDom = ""
                    End Try
                    'Carga el valor de la colonia del domicilio de la empresa
                    Try
                        modCol = darParametros.ReadString(45).Trim
                    Catch ex As Exception
                        modCol = ""
                    End Try
                    'Carga el valor de la ciudad del la empresa
                    Try
                        ' Column 33 is read out of order because strCveCiu must be set just before
                        ' Leer_Ciudad. The result fields are reset to empty first. If the lookup
                        ' leaves them unset, the company city, state and country come out empty
                        ' rather than holding earlier values.
                        strCveCiu = darParametros.ReadString(33).Trim
                    Catch ex As Exception
                        strCveCiu = ""
                    End Try

                    strCiuX = ""
                    strEdoX = ""
                    strPaiX = ""

                    Leer_Ciudad()

                    modCiu = strCiuX
                    modEdo = strEdoX
                    modPai = strPaiX

                    'Carga el valor de RFC de la Empresa  
                    Try
                        modRfc = darParametros.ReadString(47).Trim
                    Catch ex As Exception
                        modRfc = ""
                    End Try
                    'Carga el valor del lugar de expedicion de la empresa
                    Try
                        mLugExp = darParametros.ReadString(48).Trim
                    Catch ex As Exception
                        mLugExp = ""
                    End Try
                    'Carga el valor de Tasa interes
                    Try
                        ' Stored as text. CStr formats the decimal with the current culture's
                        ' separator.
                        modInteres = CStr(darParametros.GetDecimal(49))
                    Catch ex As Exception
                        modInteres = CStr(0)
                    End Try
                    'Carga el valor del mensaje para la factura electronica
                    Try
                        modMensaje = darParametros.ReadString(51).Trim
                    Catch ex As Exception
                        modMensaje = ""
                    End Try
                    'Carga el valor del mUrl y modPathUrl
                    Try
                        mUrl = darParametros.ReadString(56).Trim
                    Catch ex As Exception
                        mUrl = ""
                    End Try
                    ' modPathUrl always mirrors mUrl, including the empty fallback.
                    modPathUrl = mUrl
                    'Carga el valor del servidor de red
                    Try
                        mSvrRed = darParametros.ReadString(63).Trim
                    Catch ex As Exception
                        mSvrRed = ""
                    End Try
                    'Carga el valor si va el Iva incluido en el precio del producto o desglosado
                    Try
                        ' This overwrites the value read from column 11. What remains is always
                        ' column 58 or the default "1".
                        modIvaIncluido = darParametros.ReadString(58).Trim
                    Catch ex As Exception
                        modIvaIncluido = "1"
                    End Try
                    'Carga el valor del Tasa IVA
                    Try
                        modDecIva = darParametros.GetDecimal(59)
                    Catch ex As Exception
                        modDecIva = 0.0
                    End Try
                    'Carga el valor del Numero de proveedor PAC
                    Try
                        mNumPac = darParametros.GetInt32(60)
                    Catch ex As Exception
                        mNumPac = 0
                    End Try
                    'Carga el valor del Usuario PAC
                    Try
                        mUsuPac = darParametros.ReadString(61).Trim
                    Catch ex As Exception
                        mUsuPac = ""
                    End Try
                    'Carga el valor del Password PAC
                    Try
                        mPswPac = darParametros.ReadString(62).Trim
                    Catch ex As Exception
                        mPswPac = ""
                    End Try
                    'Carga el valor de la domicilio del Expedido en donde se produce
                    Try
                        mDomExe = darParametros.ReadString(65).Trim
                    Catch ex As Exception
                        mDomExe = ""
                    End Try
                    'Carga el valor del numero del Expedido en donde se produce
                    Try
                        mNumExe = darParametros.ReadString(66).Trim
                    Catch ex As Exception
                        mNumExe = ""
                    End Try
                    'Carga el valor de la colonia del Expedido en donde se produce
                    Try
                        mColExe = darParametros.ReadString(67).Trim
                    Catch ex As Exception
                        mColExe = ""
                    End Try
                    'Carga el valor de la ciudad la empresa
                    Try
                        mExpEn = darParametros.ReadString(68).Trim
                    Catch ex As Exception
                        mExpEn = ""
                    End Try
                    ' The same shared fields are reused for the place of issue. This is why the
                    ' company values were copied out above, before this second call.
                    strCveCiu = mExpEn
                    strCiuX = ""
                    strEdoX = ""
                    strPaiX = ""
                    Leer_Ciudad()
                    mCiuExe = strCiuX
                    mEdoExe = strEdoX
                    mPaiExe = strPaiX
                    'codigo postal
                    Try
                        mCpExe = darParametros.ReadString(69).Trim
                    Catch ex As Exception
                        mCpExe = ""
                    End Try
                    'municipio
                    Try
                        mMunExe = darParametros.ReadString(70).Trim
                    Catch ex As Exception
                        mMunExe = ""
                    End Try

                    ' Position 43 of the configuration vector (1-based Mid) picks the source. "1"
                    ' reads integer columns 71-73. Anything else, including a vector shorter than
                    ' 43 characters, reads text columns 74-76 and builds mMetPagDes.
                    If Mid(mVecRfc, 43, 1) = "1" Then
                        'REGIMEN FISCAL
                        Try
                            intRegFis = darParametros.GetInt32(71)
                        Catch ex As Exception
                            intRegFis = 0
                        End Try
                        'FORMA DE PAGO
                        Try
                            intForPag = darParametros.GetInt32(72)
                        Catch ex As Exception
                            intForPag = 0
                        End Try
                        'METODO DE PAGO
                        Try
                            intMetPag = darParametros.GetInt32(73)
                        Catch ex As Exception
                            intMetPag = 0
                        End Try
                    Else
                        'REGIMEN FISCAL
                        Try
                            mRegFis = darParametros.ReadString(74).Trim
                        Catch ex As Exception
                            mRegFis = ""
                        End Try
                        'FORMA DE PAGO
                        Try
                            mForPag = darParametros.ReadString(75).Trim
                        Catch ex As Exception
                            mForPag = ""
                        End Try
                        'METODO DE PAGO
                        Try
                            mMetPag = darParametros.ReadString(76).Trim
                        Catch ex As Exception
                            mMetPag = ""
                        End Try
                        ' Called only in the text branch, after mMetPag is loaded.
                        Asignar_mMetPagDes()
                    End If

                    'TIPO DE CAMBIO
                    Try
                        modTca = darParametros.GetDecimal(77)
                    Catch ex As Exception
                        ' An unreadable exchange rate defaults to 1 rather than 0.
                        modTca = 1
                    End Try
                    'RESPALDO CONSECUTIVO DE CLIENTES PROVEEDORES USUARIOS
                    Try
                        ' An unreadable consecutive defaults to 1.
                        mUltCli = darParametros.GetInt32(78)
                    Catch ex As Exception
                        mUltCli = 1
                    End Try
                    'RAZON SOCIAL DE LA EMPRESA
                    Try
                        modNombreEmpresa = darParametros.ReadString(79).Trim
                    Catch ex As Exception
                        modNombreEmpresa = ""
                    End Try

                    Try
                        mSisAut = darParametros.ReadString(80)
                    Catch ex As Exception
                        mSisAut = "0"
                    End Try

                    Try
                        mSisDem = darParametros.ReadString(81)
                    Catch ex As Exception
                        mSisDem = "0"
                    End Try

                    Try
                        ' An unreadable operation date falls back to today's date without time.
                        mdatFecOpe = darParametros.GetDateTime(82) 'FECHA DE OPERACION DEL SISTEMA
                    Catch ex As Exception
                        mdatFecOpe = Today.Date
                    End Try

                    Try
                        mTab = darParametros.GetInt32(83)
                    Catch ex As Exception
                        ' An unreadable value defaults to 3.
                        mTab = 3
                    End Try

                    Try
                        mCar = darParametros.ReadString(84)
                    Catch ex As Exception
                        mCar = ""
                    End Try

                    ' In the "1" branch, mRegFis, mForPag and mMetPag are set only here, from
                    ' columns 91-93. The integer reads above do not fill them. This test must stay
                    ' in step with the one above.
                    If Mid(mVecRfc, 43, 1) = "1" Then
                        'REGIMEN FISCAL
                        Try
                            mRegFis2 = darParametros.ReadString(91).Trim
                        Catch ex As Exception
                            mRegFis2 = ""
                        End Try
                        ' Keeps the leading code, e.g. "123 ABC" gives "123". Shorter or empty
                        ' text comes through unchanged.
                        mRegFis = Mid(mRegFis2, 1, 3)
                        'FORMA DE PAGO
                        Try
                            mForPag2 = darParametros.ReadString(92).Trim
                        Catch ex As Exception
                            mForPag2 = ""
                        End Try
                        ' Only two characters are kept here, e.g. "12 ABC" gives "12".
                        mForPag = Mid(mForPag2, 1, 2)
                        'METODO DE PAGO
                        Try
                            mMetPag2 = darParametros.ReadString(93).Trim
                        Catch ex As Exception
                            mMetPag2 = ""
                        End Try
                        mMetPag = Mid(mMetPag2, 1, 3)
                        'USO DE CFDI
                        Try
                            mUsoCfdi2 = darParametros.ReadString(94).Trim
                        Catch ex As Exception
                            mUsoCfdi2 = ""
                        End Try
                        mUsoCfdi = Mid(mUsoCfdi2, 1, 3)
                        'RFC DEL PAC
                        Try
                            mRfcPac = darParametros.ReadString(95).Trim
                        Catch ex As Exception
                            mRfcPac = ""
                        End Try
                        'NOVEDADES DIAS DE VENCIMIENTO
                        Try
                            ' An unreadable number of days defaults to 29.
                            mintDias = darParametros.GetInt32(97)
                        Catch ex As Exception
                            mintDias = 29
                        End Try
                    End If
                End If
            End If
            ' Reached only when no exception escapes. Otherwise, closing the connection in Finally
            ' is the only cleanup.
            cmdParametros.Dispose()
            darParametros.Close()
            dapParametros.Dispose()
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell a failed load. Values
            ' read before the failure stay loaded and the rest keep their earlier contents.
            WriteErrorLog("Leer Parametros: " & ex.Message)
        Finally
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first column of the first row of RfcVersion. There is no WHERE, so with several
    ''' rows the one SQL Server returns first wins. An empty table leaves mVersionBD unchanged. An
    ''' unreadable value becomes 100 zeros.
    ''' </summary>
    Public Sub Leer_VectorVersion()
        Try
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()
            strParametros = "SELECT * FROM RfcVersion"
            cmdParametros = New SqlClient.SqlCommand(strParametros, cnnBDRFC)
            dapParametros.SelectCommand = New SqlClient.SqlCommand(strParametros, cnnBDRFC)
            darParametros = cmdParametros.ExecuteReader
            If darParametros.HasRows Then
                If darParametros.Read Then
                    Try
                        'Carga el vector de version de la base de datos
                        mVersionBD = darParametros.ReadString(0).Trim()
                    Catch ex As Exception
                        mVersionBD = StrDup(100, "0")
                    End Try
                End If
            End If
            cmdParametros.Dispose()
            dapParametros.Dispose()
            darParametros.Close()
        Catch ex As Exception
            WriteErrorLog("Vector version: " & ex.Message)
        Finally
            ' Runs on success and on failure, so the connection is always closed and disposed
            ' here.
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

#End Region

End Class
