' Checks whether a sales note already has an invoice, inserts or updates the customer record,
' draws an internal folio, and builds, signs, validates and stamps a CFDI 3.3 document.
' Crear_Factura_y_Timbrar is the public entry: it names the output files, runs Timbrar33, and only
' when mBolErr stays False fills in totals and the amount in words. The methods share class fields
' rather than passing arguments: mBolErr carries failure, bolExisteCli and strClave carry key
' checks, and prmDatos carries parameters. AgregaPrmDatos fills prmDatos while a statement string
' is built, then Actualiza_datos runs that statement and empties the list.
Imports System.Collections.Generic
Imports System.Data.SqlClient

Partial Public Class Facturacion
    '-----------------------------------------------------------------------------------------------------
    Private prmDatos As New List(Of SqlParameter)

    '-----------------------------------------------------------------------------------------------------
    '------------ Declara variables generales ---------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    '----------------------- Verifica si la nota ya ha sido facturada -------------------------------------------------------------------------------------------------------
    Private Function Verifica_Nota() As Boolean
        Try
            ' A non-numeric mFolX makes CInt throw, so the note folio becomes 0 and the lookup
            ' searches for note 0.
            intFolNotaX = CInt(mFolX)
        Catch ex As Exception
            intFolNotaX = 0
        End Try
        Try
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()
            ' Ordering by aFactura makes the first row read the lowest invoice number linked to
            ' the note.
            strCdx = "SELECT * FROM vwRfcFacturas WHERE aTipo = " & PreparaStr("F") & " AND aFolioNota = " & PreparaStr(CStr(intFolNotaX)) & " ORDER BY aFactura"
            cmdCdx = New SqlCommand(strCdx, cnnBDRFC)
            dapCdx.SelectCommand = New SqlCommand(strCdx, cnnBDRFC)
            darCdx = cmdCdx.ExecuteReader
            ' Any matching row means the note is already invoiced: the first row's columns are
            ' copied by ordinal position, so they depend on the column order of vwRfcFacturas.
            If darCdx.HasRows Then
                If darCdx.Read Then
                    mDllUUID = darCdx.Item(47).ToString
                    mDllSerie = darCdx.Item(24).ToString
                    mDllFolio = darCdx.Item(0).ToString
                    mDllMsg = CDate(darCdx.Item(1)).ToString("dd-MM-yyyy")
                    mDllStatus = darCdx.Item(3).ToString
                    Finalizar_Rfc()
                    Return False
                End If
                Finalizar_Rfc()
                Return False
            End If
            Finalizar_Rfc()
            ' True only when the query ran and found no invoice for the note.
            Return True
        Catch ex As Exception
            ' A failed check is no proof that the note is free: GenerateCFDI() stops on mBolErr.
            mDllMsg = ex.Message
            WriteErrorLog("Verifica Nota: " + mDllMsg)
            mBolErr = True
            Finalizar_Rfc()
            Return False
        End Try
    End Function
    '----------------------- Graba en tablas Rfc Clientes y Rfc Folios Internos -------------------------------------------------------------------------------------------------------
    Private Sub Grabar_Rfc()
        ' A customer not yet on file gets a new key and an INSERT; a known one is updated under
        ' its existing mCveRfc.
        If mExisteRfc = False Then
            mCliCurp = ""
            mCliFol = ""
            '--------- validar tipos de Cliente -----------------------------------------
            Select Case Len(mDllRFC)
                Case 12
                    strTip = "0"
                Case 13
                    strTip = "1"
                Case Else
                    strTip = "0"
            End Select
            '------------ Carga clave de Cliente ----------------------------------------------
            intKont = 0
            ' Each pass waits a random 100 to 999 ms, takes the first free key, then checks it
            ' again on a fresh connection; on the pass where intKont is 5 a key still found taken
            ' sets mBolErr and leaves without saving.
            Do
                intNumAle = NumAle.Next(100, 1000)
                System.Threading.Thread.Sleep(intNumAle)
                Asignar_mCveRfc()
                If bolExisteCli = False Then
                    strClave = mCveRfc
                    '----------- Verificar que no exista otro con el mismo rfc
                    cnnBDRFCCli.ConnectionString = mstrCnnBDRFC
                    cnnBDRFCCli.Open()
                    Existe_Cli()
                    cnnBDRFCCli.Close()
                    cnnBDRFCCli.Dispose()
                    If bolExisteCli = False Then
                        mBolErr = False
                        Exit Do
                    Else
                        If intKont = 5 Then
                            mBolErr = True
                            Exit Sub
                        End If
                    End If
                End If
                intKont += 1
            Loop Until intKont > 5
            Try
                prmDatos.Clear()
                ' Twenty-six positional values in RfcClientes column order; the AgregaPrmDatos
                ' calls run left to right, so they become @p0 through @p25 with mCveRfc as @p0.
                strClientes = "INSERT INTO RfcClientes VALUES (" & AgregaPrmDatos(mCveRfc) & "," & AgregaPrmDatos(strRfc) & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos(strNom) & "," & AgregaPrmDatos(strDom) & "," & AgregaPrmDatos(strCol) & "," & AgregaPrmDatos(strCp) & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("WEB") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos(strTip) & "," & AgregaPrmDatos("1") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos(strEma) & "," & AgregaPrmDatos(strNum) & "," & AgregaPrmDatos(strMun) & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos(strCiu) & "," & AgregaPrmDatos(strEdo) & "," & AgregaPrmDatos(strPai) & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("") & "," & AgregaPrmDatos("") & ")"
                dapClientes.InsertCommand = New SqlCommand(strClientes, cnnBDRFC)
                ' The statement runs through strDatos in Actualiza_datos, which opens its own
                ' connection and adds the collected parameters.
                strDatos = strClientes
                Actualiza_datos()
            Catch ex As Exception
                mBolErr = True
            Finally
                dapClientes.Dispose()
            End Try
        Else
            Try
                prmDatos.Clear()
                ' The WHERE key is added last, so with eleven SET values before it, mCveRfc
                ' becomes @p11.
                strClientes = "UPDATE RfcClientes SET RfcClientes_ClaveRfc = " & AgregaPrmDatos(strRfc) & " ,RfcClientes_Nombre = " & AgregaPrmDatos(strNom) & " ,RfcClientes_Domicilio = " & AgregaPrmDatos(strDom) & " ,RfcClientes_Colonia = " & AgregaPrmDatos(strCol) & " ,RfcClientes_Cp = " & AgregaPrmDatos(strCp) & " ,RfcClientes_Email = " & AgregaPrmDatos(strEma) & " ,RfcClientes_Num = " & AgregaPrmDatos(strNum) & " ,RfcClientes_Mun = " & AgregaPrmDatos(strMun) & " ,RfcClientes_Ciudad = " & AgregaPrmDatos(strCiu) & " ,RfcClientes_Estado = " & AgregaPrmDatos(strEdo) & " ,RfcClientes_Pais = " & AgregaPrmDatos(strPai) & " WHERE RfcClientes_Cli = " & AgregaPrmDatos(mCveRfc)
                dapClientes.UpdateCommand = New SqlCommand(strClientes, cnnBDRFC)
                strDatos = strClientes
                Actualiza_datos()
            Catch ex As Exception
                mBolErr = True
            Finally
                dapClientes.Dispose()
            End Try
        End If
    End Sub

    Private Function AgregaPrmDatos(ByVal strValor As String) As String
        ' The name follows the current count: with three parameters already collected this returns
        ' "@p3"; Nothing is stored as an empty string.
        Dim strNombre As String = "@p" & prmDatos.Count.ToString
        prmDatos.Add(New SqlParameter(strNombre, If(strValor, "")))
        Return strNombre
    End Function

    ''' <summary>
    ''' Scans five-digit keys for the first one not in RfcClientes; if none is free, mCveRfc keeps
    ''' its earlier value and bolExisteCli is left True.
    ''' </summary>
    Private Sub Asignar_mCveRfc()
        cnnBDRFCCli.ConnectionString = mstrCnnBDRFC
        cnnBDRFCCli.Open()
        intNumIni = 1
        ' A "1" at position 29 of mVecRfc starts the scan just after mUltCli instead of at 1.
        If Mid(mVecRfc, 29, 1) = "1" Then
            intNumIni = mUltCli + 1
        End If
        For intI = intNumIni To 99999
            ' Left-pads with zeros to five digits, so 42 becomes "00042" and 12345 gets no
            ' padding.
            strClave = StrDup(5 - Len(intI.ToString.Trim), "0") & intI.ToString.Trim
            Existe_Cli()
            If bolExisteCli = False Then
                mCveRfc = strClave
                cnnBDRFCCli.Close()
                cnnBDRFCCli.Dispose()
                Exit Sub
            End If
        Next
        cnnBDRFCCli.Close()
        cnnBDRFCCli.Dispose()
    End Sub

    ''' <summary>
    ''' Expects cnnBDRFCCli already open; sets bolExisteCli when any row has strClave as key, and a
    ''' failed query leaves it False.
    ''' </summary>
    Private Sub Existe_Cli()
        Try
            bolExisteCli = False
            strCli = "SELECT * FROM RfcClientes WHERE RfcClientes_Cli = " & PreparaStr(strClave)
            cmdCli = New SqlCommand(strCli, cnnBDRFCCli)
            dapCli.SelectCommand = New SqlCommand(strCli, cnnBDRFCCli)
            darCli = cmdCli.ExecuteReader
            If darCli.HasRows = True Then
                bolExisteCli = True
            End If
        Catch ex As Exception
            'para errores
        Finally
            cmdCli.Dispose()
            dapCli.Dispose()
            ' The reader is closed on every path, because SqlClient lets a connection have one
            ' open reader at a time and the caller runs this in a loop on the same connection.
            If darCli IsNot Nothing Then darCli.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs strDatos with the collected parameters on a newly opened connection, setting mBolErr on
    ''' any error.
    ''' </summary>
    Private Sub Actualiza_datos()
        '-------------------- Actualiza_Datos -------------------------------------------------
        Try
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()
            cmdDatos = New SqlCommand(strDatos, cnnBDRFC)
            cmdDatos.Parameters.AddRange(prmDatos.ToArray())
            cmdDatos.ExecuteNonQuery()
        Catch ex As Exception
            mBolErr = True
        Finally
            ' Clearing here makes the next statement start again at @p0.
            prmDatos.Clear()
            cmdDatos.Dispose()
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Position 35 of mVecRfc selects exactly one of this pair to call Genera_FolioInterno, so the
    ''' folio is drawn either before or after stamping.
    ''' </summary>
    Private Sub Generar_FolioAntesDeTimbrar()
        If Mid(mVecRfc, 35, 1) <> "1" Then
            Genera_FolioInterno()
        End If
    End Sub

    Private Sub Generar_FolioDespuesDeTimbrar()
        If Mid(mVecRfc, 35, 1) = "1" Then
            Genera_FolioInterno()
        End If
    End Sub

    ''' <summary>
    ''' Runs strIncFolio as a scalar query; if it fails, or returns something CInt cannot convert,
    ''' the error is swallowed and mintFolio keeps its previous value.
    ''' </summary>
    Private Sub Genera_FolioInterno()
        Try
            cnnBDRFCfolio.ConnectionString = mstrCnnBDRFC
            cnnBDRFCfolio.Open()
            cmdFolio = New SqlCommand(strIncFolio, cnnBDRFCfolio)
            intFolio = CInt(cmdFolio.ExecuteScalar)
            mintFolio = intFolio
        Catch ex As Exception
            'para errores
        Finally
            cmdFolio.Dispose()
            cnnBDRFCfolio.Close()
            cnnBDRFCfolio.Dispose()
        End Try
    End Sub

    Public Sub Crear_Factura_y_Timbrar()
        mFac = strReferencia
        mFec = Format(Now, "dd-MM-yyyy")
        mCli = mCliNom
        Elimina_caracteres()
        ' The document label joins series, reference, date and customer name; with mFeSer "A" and
        ' mFac "123" it starts "A123 " followed by the date.
        mDoc = mFeSer & mFac & " " & mFec & " " & mCli
        '------------ Declara extensiones -------------------------------------------------------------------------------------------
        cfdiXmlTemp = "C:\SybeDex\WSDL\TEMP\" & mFac & ".nt.xml"
        ' With mFac "123" the stamped file is "123.xml" under mPathCfd, the unsigned temp file is
        ' "123.nt.xml", and the QR image is "123.png".
        cfdiXmlTimb = mPathCfd & mFac & ".xml"
        qrFile = mFac & ".png"
        '---------------- Inicializa el CDFI a Timbrar ----------------------------------------------------------------------------
        okValida = False
        CfdiXML = New System.Xml.XmlDocument
        CFDITimbrado = New System.Xml.XmlDocument
        '-----------------------------------------------   Timbrar CFDI 3.3 --------------------------------------
        Timbrar33()
        '----------------------------------------------------------------------------------------------------------
        If mBolErr = False Then
            ' A zero VAT percentage falls back to 16.
            modDecPorIva = modDecIva
            If modDecPorIva = 0 Then
                modDecPorIva = 16
            End If
            decIva = decTotIva
            ' Only mdecTotal feeds the amount in words; decTotal is recomputed from the subtotal
            ' plus VAT and rounded separately.
            mdecTotal = Math.Round(mdecTotal, 2)
            decTotal = decTotSub + decTotIva
            modDecIva = decTotIva
            decTotal = Math.Round(decTotal, 2)
            claImpTxt.Clase_DblImporte = mdecTotal
            ' The text field is cleared before the conversion, and the result is read back from
            ' that same property.
            claImpTxt.Clase_StrImporte = ""
            claImpTxt.Clase_StrMoneda = "P"
            claImpTxt.Clase_ConvierteImporteAtexto()
            modImpTxt = claImpTxt.Clase_StrImporte
            modStaRei = "A"
            mMail = "Documento PDF y XML enviado a: " & mCliEma
            mCliCve = mCveRfc
            mNomPac = "Solución Factible"
            mCtaPag = "0000"
            mBolErr = False
        End If
    End Sub


    Private Sub Timbrar33()
        CertificadoPac = mUsuPac.Trim
        ClaveCertPac = mPswPac.Trim
        ' The signing certificate path is the .cer path with ".cer" replaced, so "sello.cer"
        ' becomes "sello.pfx".
        mcertificadoSello = Replace(mFeRutCer, ".cer", ".pfx")
        mclaveCertSello = mFeSelPsw
        mPathBase = mPathDocs & "\WSDL\Base\"
        CfdiBase = mPathBase & "cfdi-base33.xml"
        xsltCadenaoriginal = mPathBase & "cadenaoriginal_3_3.xslt"
        esquemaCFDv3 = mPathBase & "cfdv33.xsd"
        bolTimbrar = False
        ' Stays set unless TimbraCFDI33 gets the document stamped, so a build, seal, schema or
        ' service failure takes GenerateCFDI()'s failure branch.
        mBolErr = True
        CFDICompleto = New System.Xml.XmlDocument
        CreaCFDI33_XMLWriter()
        ' Blanks are removed before signing so that the signed content is exactly what gets saved
        ' and stamped. A document whose build failed (bolTimbrar False) is neither signed nor
        ' stamped.
        If bolTimbrar Then
            remueveBlancos33()
            FirmaCFDI33()
        End If
        If okValida Then
            If Valida33() Then
                ' The signed, schema-valid document is written to the temp path before
                ' TimbraCFDI33 runs.
                CFDICompleto.Save(cfdiXmlTemp)
                TimbraCFDI33()
            End If
        End If
    End Sub

End Class
