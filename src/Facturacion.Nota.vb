' Checks the license state, reads single rows from SQL Server tables into shared fields, maps
' payment-method text to codes, computes a check digit, and packs an earlier invoice's PDF and XML
' into a ZIP. Methods pass data through class fields, not parameters or return values. Each query
' method sets its connection's string from mstrCnnBDRFC, opens it, reads the first row by column
' position, and closes and disposes it in Finally. Valida_Nota must run before Copiar_Docs,
' because it fills intFactX, datFechX and strNombX, which build the file names. Copiar_Docs sets
' mArch and mArchTemp, which Compacta_Bk and Borrar_Zip use.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO

Partial Public Class Facturacion

#Region "Autorizar empresa"

    ''' <summary>
    ''' Reports only through mDllMsg and the error log, with no return value. mDllMsg keeps its old
    ''' value when the system passes. A value other than "0" or "1" in either field passes silently.
    ''' </summary>
    Public Sub Autorizar_Sistema()
        'Validar si está autorizado el sistema...
        Select Case mSisDem
            Case "0"
                Select Case mSisAut
                    Case "0"
                        mDllMsg = "Sistema de Facturación Web, no autorizado..."
                        WriteErrorLog(mDllMsg)
                        Exit Sub
                    Case "1"
                        ' A mdatFecOpe equal to today still passes; only earlier dates count as
                        ' expired.
                        If mdatFecOpe < Today.Date Then
                            mDllMsg = "La licencia expiró..."
                            WriteErrorLog(mDllMsg)
                            Exit Sub
                        End If
                End Select

            Case "1"
                Select Case mSisAut
                    Case "0"
                        mDllMsg = "Sistema de Facturación Web, no autorizado..."
                        WriteErrorLog(mDllMsg)
                        Exit Sub

                    Case "1"
                        If mdatFecOpe < Today.Date Then
                            mDllMsg = "La licencia Demo expiró..."
                            WriteErrorLog(mDllMsg)
                        End If
                End Select
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Reads the row with concept key "0000" and puts columns 4 to 8 into mCveSat, mUniSat,
    ''' mCtaPred, mCveSatDes and mUniSatDes. The ordinals follow the table's column order under
    ''' SELECT *. Only mCveSat and mUniSat are reset first, so with no row the other three keep
    ''' their earlier values.
    ''' </summary>
    Public Sub Leer_Concepto0000()
        Try
            bolExisteRegistro = False
            mCveSat = "" : mUniSat = ""
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()

            strConceptos = "SELECT * FROM rfcConceptos WHERE rfcConceptos_ClaveConcepto = " & PreparaStr("0000")
            cmdConceptos = New SqlCommand(strConceptos, cnnBDRFC)
            dapConceptos.SelectCommand = New SqlCommand(strConceptos, cnnBDRFC)
            darConceptos = cmdConceptos.ExecuteReader()

            If darConceptos.HasRows Then
                If darConceptos.Read() Then
                    ' Each column has its own Try, so a NULL or non-string value (GetString
                    ' throws) blanks only that field.
                    Try
                        mCveSat = darConceptos.GetString(4).Trim()
                    Catch ex As Exception
                        mCveSat = ""
                    End Try
                    Try
                        mUniSat = darConceptos.GetString(5).Trim()
                    Catch ex As Exception
                        mUniSat = ""
                    End Try
                    Try
                        mCtaPred = darConceptos.GetString(6).Trim()
                    Catch ex As Exception
                        mCtaPred = ""
                    End Try
                    Try
                        mCveSatDes = darConceptos.GetString(7).Trim()
                    Catch ex As Exception
                        mCveSatDes = ""
                    End Try
                    Try
                        mUniSatDes = darConceptos.GetString(8).Trim()
                    Catch ex As Exception
                        mUniSatDes = ""
                    End Try
                End If
            End If
            cmdConceptos.Dispose()
            dapConceptos.Dispose()
            darConceptos.Close()
        Catch ex As Exception
            WriteErrorLog("Leer Concepto000: " + ex.Message)
        Finally
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the city keyed by strCveCiu and fills strCiuX, strEdoX and strPaiX from columns 1
    ''' to 3. They are not reset first, so when no row matches they keep earlier values.
    ''' </summary>
    Public Sub Leer_Ciudad()
        Try

            cnnBDRFCCiu.ConnectionString = mstrCnnBDRFC
            cnnBDRFCCiu.Open()

            strCiudades = "SELECT * FROM RfcCiudades WHERE RfcCiudades_ClaveCiudad = " & PreparaStr(strCveCiu)
            cmdCiudades = New SqlCommand(strCiudades, cnnBDRFCCiu)
            dapCiudades.SelectCommand = New SqlCommand(strCiudades, cnnBDRFCCiu)
            darCiudades = cmdCiudades.ExecuteReader()

            If darCiudades.HasRows Then
                If darCiudades.Read() Then
                    Try
                        strCiuX = darCiudades.GetString(1).Trim()
                    Catch ex As Exception
                        strCiuX = ""
                    End Try
                    Try
                        strEdoX = darCiudades.GetString(2).Trim()
                    Catch ex As Exception
                        strEdoX = ""
                    End Try
                    Try
                        strPaiX = darCiudades.GetString(3).Trim()
                    Catch ex As Exception
                        strPaiX = ""
                    End Try
                End If
            End If
            cmdCiudades.Dispose()
            dapCiudades.Dispose()
            darCiudades.Close()
        Catch ex As Exception
            WriteErrorLog("Leer Ciudades: " + ex.Message)
        Finally
            cnnBDRFCCiu.Close()
            cnnBDRFCCiu.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Matches only the exact accented mixed-case or unaccented upper-case spellings. Any other
    ''' text, such as "efectivo" in lower case, falls to Case Else and gets "01", the same as cash.
    ''' For example, "TARJETA DE DEBITO" gives "28".
    ''' </summary>
    Private Sub Asignar_mMetPagDes()
        Select Case mMetPag
            Case "Efectivo", "EFECTIVO"
                mMetPagDes = "01"
            Case "Tarjeta de Crédito", "TARJETA DE CREDITO"
                mMetPagDes = "04"
            Case "Tarjeta de Débito", "TARJETA DE DEBITO"
                mMetPagDes = "28"
            Case "Cheque nominativo", "CHEQUE NOMINATIVO"
                mMetPagDes = "02"
            Case "Transferencia electrónica de fondos", "TRANSFERENCIA ELECTRONICA DE FONDOS"
                mMetPagDes = "03"
            Case "Tarjeta de Servicio", "TARJETA DE SERVICIO"
                mMetPagDes = "29"
            Case "Otros", "OTROS", "NO IDENTIFICADO"
                mMetPagDes = "99"
            Case "Monedero electrónico", "MONEDERO ELECTRONICO"
                mMetPagDes = "05"
            Case "Dinero electrónico", "DINERO ELECTRONICO"
                mMetPagDes = "06"
            Case "Vales de despensa", "VALES DE DESPENSA"
                mMetPagDes = "08"
            Case Else
                mMetPagDes = "01"
        End Select
    End Sub

    ''' <summary>
    ''' Uses mArch for the ZIP and mArchTemp for the PDF, so it must follow Copiar_Docs. A missing
    ''' file is ignored.
    ''' </summary>
    Private Sub Borrar_Zip()
        Try
            Kill(mPathDocs & "\WSDL\Docs\" & mArch & ".zip")
        Catch ex As Exception
        End Try
        Try
            Kill(mPathDocs & "\WSDL\Docs\" & mArchTemp & ".pdf")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Borrar_jpg()
        Try
            Kill(mPathDocs & "\" & mFacAnt & ".jpg")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears dasCardex first so repeated calls don't stack rows in "tabCdx". davCardex then shows
    ''' that table's columns and any rows matching the fixed key.
    ''' </summary>
    Private Sub Carga_FormatoGrid()
        Try
            dasCardex.Clear()
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()

            strCardex = "SELECT * FROM vwRfcCardex WHERE aClave='AAAA'"
            dapCardex.SelectCommand = New SqlCommand(strCardex, cnnBDRFC)
            dapCardex.Fill(dasCardex, "tabCdx")
            davCardex = dasCardex.Tables("tabCdx").DefaultView
            dapCardex.Dispose()

        Catch ex As Exception
            WriteErrorLog("CargaFormatoGrid: " + ex.Message)
        Finally
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Weights the first 12 characters of mFolX + mFecX as 1,3,1,3,… (intK flips from 0 to 1 on the
    ''' first pass). A non-digit or missing character counts 0 through Val. intSup is the next
    ''' multiple of ten above the sum, and the digit is the gap. For example, a sum of 47 gives 50 -
    ''' 47 = 3, and a sum of 123 gives 130 - 123 = 7.
    ''' </summary>
    Public Sub Calcular_DigVer()
        mCveX = mFolX + mFecX
        intSum = 0 : intK = 0
        For intI = 1 To 12
            If intK = 1 Then
                intK = 3
            Else
                intK = 1
            End If
            intSum = CInt(intSum + intK * Val(Mid(mCveX, intI, 1)))
        Next
        strSum = intSum.ToString.Trim
        Select Case Len(strSum)
            Case 2
                intSup = CInt(Val(Mid(strSum, 1, 1)) * 10 + 10)
            Case 3
                intSup = CInt(Val(Mid(strSum, 1, 1)) * 100 + Val(Mid(strSum, 2, 1)) * 10 + 10)
        End Select
        intDig = intSup - intSum
        ' An exact multiple such as 40 gives 50 - 40 = 10, which wraps to 0.
        If intDig = 10 Then
            intDig = 0
        End If
    End Sub

    ''' <summary>
    ''' Uses mFolX as the note folio (0 if not numeric) and takes the first "F" invoice by aFactura.
    ''' Its folio, date, cleaned name and total go into intFactX, datFechX, strNombX and decTotaX.
    ''' Returns True both when a row is found and when none exists. Returns False, with
    ''' mBolProcessError set, only on an exception or when HasRows is true but Read fails.
    ''' </summary>
    Private Function Valida_Nota() As Boolean
        Try
            intFolNotaX = CInt(mFolX)
        Catch ex As Exception
            intFolNotaX = 0
        End Try

        Try
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()

            strCdx = "SELECT * FROM vwRfcFacturas WHERE aTipo = " & PreparaStr("F") & " AND aFolioNota = " & PreparaStr(CStr(intFolNotaX)) & " ORDER BY aFactura"
            cmdCdx = New SqlCommand(strCdx, cnnBDRFC)
            dapCdx.SelectCommand = New SqlCommand(strCdx, cnnBDRFC)
            darCdx = cmdCdx.ExecuteReader()
            If darCdx.HasRows Then
                If darCdx.Read Then
                    'Obtener el folio de facturacion
                    Try
                        intFactX = darCdx.GetInt32(0)
                    Catch ex As Exception
                        intFactX = 0
                    End Try
                    Try
                        datFechX = darCdx.GetDateTime(1)
                    Catch ex As Exception
                        datFechX = Today.Date
                    End Try
                    Try
                        strNombX = darCdx.GetString(3).Trim()
                    Catch ex As Exception
                        strNombX = ""
                    End Try
                    'Limpiar el campo de nombre, para guardar el archivo del PDF sin error al guardarlo
                    mCli = strNombX
                    ' Elimina_caracteres works only on the shared mCli field, so the name is
                    ' copied in and out, and mCli is overwritten.
                    Elimina_caracteres()
                    strNombX = mCli
                    Try
                        decTotaX = darCdx.GetDecimal(8)
                    Catch ex As Exception
                        decTotaX = 0
                    End Try

                    Finalizar_Rfc()
                Else
                    Finalizar_Rfc()
                    mBolProcessError = True
                    Return False
                End If
            Else
                Finalizar_Rfc()
                ' With no invoice for the note, intFactX and the other result fields keep earlier
                ' values.
                Return True
            End If
        Catch ex As Exception
            WriteErrorLog("Valida Nota: " + ex.Message)
            Finalizar_Rfc()
            mBolProcessError = True
            Return False
        End Try
        Finalizar_Rfc()
        Return True
    End Function

    ''' <summary>
    ''' Builds mArch as series + folio padded to 8 digits + " " + date as dd-MM-yyyy + " " + name;
    ''' mArchTemp is series + padded folio. For example, folio 125 becomes "00000125". Copy failures
    ''' are swallowed, so success is judged only by whether the ZIP exists at the end.
    ''' </summary>
    Private Sub Copiar_Docs()
        mbolErrCop = False
        mArch = mFeSer + StrDup(8 - Len(intFactX.ToString.Trim), "0") + intFactX.ToString.Trim() + " " + Format(datFechX, "dd-MM-yyyy") + " " + strNombX
        mArchTemp = mFeSer + StrDup(8 - Len(intFactX.ToString.Trim()), "0") + intFactX.ToString.Trim()

        'Borrar ZIP's previos
        Try
            Kill(mPathDocs & "\WSDL\Docs\" & mArch & ".zip")
        Catch ex As Exception
        End Try

        'Borrar PDF's previos
        Try
            Kill(mPathDocs & "\WSDL\Docs\" & mArchTemp & ".pdf")
        Catch ex As Exception
        End Try

        'Copia PDF anterior con el cambio de nombre a la carpeta de Docs
        Try
            ' mPathPdf and mPathCfd are joined directly to the file name, so they must end with a
            ' path separator.
            FileCopy(mPathPdf & mArch & ".pdf", mPathDocs & "\WSDL\Docs\" & mArch & ".pdf")
        Catch ex As Exception
        End Try

        'Copia XML anterior con el cambio de nombre a la carpeta de Docs
        Try
            FileCopy(mPathCfd & mArch & ".xml", mPathDocs & "\WSDL\Docs\" & mArch & ".xml")
        Catch ex As Exception
        End Try

        'Genera el ZIP
        Compacta_Bk()

        'Borrar PDF's previos
        Try
            ' The loose copies are removed once zipped, leaving only the ZIP in Docs.
            Kill(mPathDocs & "\WSDL\Docs\" & mArch & ".pdf")
        Catch ex As Exception
        End Try
        'Borrar XML's previos
        Try
            Kill(mPathDocs & "\WSDL\Docs\" & mArch & ".xml")
        Catch ex As Exception
        End Try

        ' Compacta_Bk deletes a partial ZIP, so a missing PDF or XML also lands here as a failure.
        If Not File.Exists(mPathDocs & "\WSDL\Docs\" & mArch & ".zip") Then
            mbolErrCop = True
        End If
    End Sub

    ''' <summary>
    ''' Releases the objects used by Valida_Nota and closes cnnBDRFC. It runs on every exit path
    ''' there, including after errors.
    ''' </summary>
    Public Sub Finalizar_Rfc()
        cmdCdx.Dispose()
        dapCdx.Dispose()
        ' The reader is Nothing when the connection or the query failed before it was made.
        If darCdx IsNot Nothing Then darCdx.Close()
        cnnBDRFC.Close()
        cnnBDRFC.Dispose()
    End Sub

    ''' <summary>
    ''' Turns separators, quotes and the characters Windows forbids in file names into spaces. The
    ''' last Replace makes one pass, so "a--b" becomes "a b", but three spaces only shrink to two.
    ''' </summary>
    Public Sub Elimina_caracteres()
        mCli = Replace(mCli, ".", " ")
        mCli = Replace(mCli, "-", " ")
        mCli = Replace(mCli, ",", " ")
        mCli = Replace(mCli, "'", " ")
        mCli = Replace(mCli, "\", " ")
        mCli = Replace(mCli, "/", " ")
        mCli = Replace(mCli, ":", " ")
        mCli = Replace(mCli, "*", " ")
        mCli = Replace(mCli, "?", " ")
        mCli = Replace(mCli, "<", " ")
        mCli = Replace(mCli, ">", " ")
        mCli = Replace(mCli, "|", " ")
        mCli = Replace(mCli, """", " ")
        mCli = Replace(mCli, "  ", " ")
    End Sub

    ''' <summary>
    ''' Zips the PDF and XML from WSDL\Docs. Create mode opens the file with FileMode.CreateNew, so
    ''' an existing ZIP makes it fail; Copiar_Docs deletes any earlier one first.
    ''' </summary>
    Private Sub Compacta_Bk()
        Try
            Using zip = System.IO.Compression.ZipFile.Open(mPathDocs & "\WSDL\Docs\" & mArch & ".zip", System.IO.Compression.ZipArchiveMode.Create)
                For Each ext In {".pdf", ".xml"}
                    ' Entries are stored under the bare file name, with no folder path.
                    System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, mPathDocs & "\WSDL\Docs\" & mArch & ext, mArch & ext)
                Next
            End Using
        Catch ex As Exception
            ' A ZIP without both documents is no ZIP: Copiar_Docs then counts the copy failed.
            Try
                Kill(mPathDocs & "\WSDL\Docs\" & mArch & ".zip")
            Catch exKill As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sets bolExisteFac only when vwTkt has a row for intTkt. Failures are logged and flag
    ''' mBolProcessError, leaving bolExisteFac False.
    ''' </summary>
    Private Sub Leer_TktMul()
        bolExisteFac = False
        Try
            cnnBDRFCfolio.ConnectionString = mstrCnnBDRFC
            cnnBDRFCfolio.Open()

            strFolioF = "SELECT * FROM vwTkt WHERE aTkt = " & PreparaStr(CStr(intTkt))
            cmdFolioF = New SqlCommand(strFolioF, cnnBDRFCfolio)
            dapFolioF.SelectCommand = New SqlCommand(strFolioF, cnnBDRFCfolio)
            darFolioF = cmdFolioF.ExecuteReader()

            ' Read returns True only when a row exists, so HasRows always holds inside this
            ' branch.
            If darFolioF.Read Then
                If darFolioF.HasRows Then
                    bolExisteFac = True
                End If
            End If
        Catch ex As Exception
            mDllMsg = ex.Message
            WriteErrorLog("Leer TktMul: " + mDllMsg)
            mBolProcessError = True
        Finally
            cmdFolioF.Dispose()
            dapFolioF.Dispose()
            If darFolioF IsNot Nothing Then darFolioF.Close()
            cnnBDRFCfolio.Close()
            cnnBDRFCfolio.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs Asignar_ConexionBD before mstrCnnBDRFC is read. It then loads the branch keyed by mSuc
    ''' into mNomSuc and mPathSvrVta. mExisteRfc turns True once the row is read, even if both
    ''' columns come back blank.
    ''' </summary>
    Private Sub Leer_SvrVtas()
        'Generacion de conexion del sistema
        Asignar_ConexionBD()
        Try
            mExisteRfc = False
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()

            strClientes = "SELECT * FROM RfcSuc WHERE RfcSuc_Cve = " & PreparaStr(mSuc)
            cmdClientes = New SqlCommand(strClientes, cnnBDRFC)
            dapClientes.SelectCommand = New SqlCommand(strClientes, cnnBDRFC)
            darClientes = cmdClientes.ExecuteReader()

            If darClientes.HasRows Then
                If darClientes.Read Then
                    Try
                        mNomSuc = darClientes.GetString(1).Trim
                    Catch ex As Exception
                        mNomSuc = ""
                    End Try
                    Try
                        mPathSvrVta = darClientes.GetString(2).Trim()
                    Catch ex As Exception
                        mPathSvrVta = ""
                    End Try
                    mExisteRfc = True
                End If
            End If
        Catch ex As Exception
            mDllMsg = ex.Message
            WriteErrorLog("Leer SvrVtas: " + mDllMsg)
            ' Callers check mBolProcessError, not an exception, to see that the branch lookup
            ' failed.
            mBolProcessError = True
        Finally
            dapClientes.Dispose()
            If darClientes IsNot Nothing Then darClientes.Close()
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

End Class
