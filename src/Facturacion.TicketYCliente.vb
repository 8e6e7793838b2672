' Loads the data needed to invoice one sale from SQL Server: the ticket totals from WebCta, the
' ticket lines into davCardex, and the customer record from RfcClientes. All results go into
' shared class fields rather than return values. Leer_Ticket must run before Leer_Plus, because it
' builds strcnnBDWeb, which Leer_Plus opens. Leer_Plus either adds one summarised line, filled in
' by Leer_Concepto2, or copies every vwCdx row for the folio mFolX. Flags such as bolExisteTkt,
' mExisteRfc and mBolProcessError tell the caller whether a record was found and whether a read
' failed.
Imports System.Drawing.Printing
Imports System.ServiceModel
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Drawing.Rectangle
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Security.Cryptography
Imports Logic21.DataBase

Partial Public Class Facturacion

    ''' <summary>
    ''' Reads the single WebCta row for folio mFolX into the ticket total fields. bolExisteTkt is
    ''' True only when a row was actually read. Any failure to open or query is logged and sets
    ''' mBolProcessError, leaving the totals at whatever they held before, apart from mdecPorDsc and
    ''' mMetPagWeb, which are reset first.
    ''' </summary>
    Private Sub Leer_Ticket()
        mdecPorDsc = 0
        mMetPagWeb = "01"
        strBDWeb = "BDWeb"
        ' Stored in strcnnBDWeb so that Leer_Plus can open the same BDWeb database after this
        ' method has closed and disposed the shared connection.
        strcnnBDWeb = "Data Source=" & mPathSvrVta & ";User ID=sa;Password=" & mstrPswSql & ";Initial Catalog=" & strBDWeb & ";POOLING=FALSE"
        Try
            bolExisteTkt = False
            'Abre tablas
            cnnBDWeb.ConnectionString = strcnnBDWeb
            ' The shared cnnBDWeb is disposed in Finally, so each method assigns its
            ' ConnectionString again before opening it.
            cnnBDWeb.Open()
            'Extrae total del ticket en web 
            strDatos = "SELECT * FROM WebCta WHERE WebCta_Fol = @Fol"
            cmdDatos = New SqlCommand(strDatos, cnnBDWeb)
            ' The folio is passed as a parameter, so its value never becomes part of the SQL text.
            cmdDatos.Parameters.AddWithValue("@Fol", mFolX)
            dapDatos.SelectCommand = New SqlCommand(strDatos, cnnBDWeb)
            DarDatos = cmdDatos.ExecuteReader
            If DarDatos.HasRows Then
                ' Only the first matching row is used; any further rows for the same folio are
                ' ignored.
                If DarDatos.Read Then
                    Try
                        ' Columns are read by position, so this depends on the column order of
                        ' WebCta. Each value has its own Try, so one NULL or non-decimal column
                        ' becomes 0 without affecting the others.
                        mdecSubtotalx = DarDatos.GetDecimal(3)
                    Catch ex As Exception
                        mdecSubtotalx = 0
                    End Try
                    Try
                        mdecDsc = DarDatos.GetDecimal(4)
                    Catch ex As Exception
                        mdecDsc = 0
                    End Try
                    Try
                        mdecSubTotal = DarDatos.GetDecimal(5)
                    Catch ex As Exception
                        mdecSubTotal = 0
                    End Try
                    Try
                        mdecIva = DarDatos.GetDecimal(6)
                    Catch ex As Exception
                        mdecIva = 0
                    End Try
                    Try
                        mdecTotal = DarDatos.GetDecimal(7)
                    Catch ex As Exception
                        mdecTotal = 0
                    End Try
                    Try
                        mdecPro = DarDatos.GetDecimal(8)
                    Catch ex As Exception
                        mdecPro = 0
                    End Try
                    Try
                        mdecSub2 = DarDatos.GetDecimal(10)
                    Catch ex As Exception
                        mdecSub2 = 0
                    End Try
                    Try
                        mdecDsc2 = DarDatos.GetDecimal(11)
                    Catch ex As Exception
                        mdecDsc2 = 0
                    End Try
                    ' Discount rate as a fraction. For example, mdecDsc2 = 15 and mdecSub2 = 100
                    ' give mdecPorDsc = 0.15. A zero or failed subtotal gives 0, which avoids
                    ' dividing by zero.
                    If mdecSub2 > 0 Then
                        mdecPorDsc = mdecDsc2 / mdecSub2
                    Else
                        mdecPorDsc = 0
                    End If
                    Try
                        ' If column 13 cannot be read, the payment method keeps the default "01"
                        ' that was also set at entry.
                        mMetPagWeb = DarDatos.ReadString(13).Trim
                    Catch ex As Exception
                        mMetPagWeb = "01"
                    End Try
                    Try
                        mLoc = DarDatos.ReadString(15).Trim
                    Catch ex As Exception
                        mLoc = "1"
                    End Try
                    ' Any location that does not parse to at least 1, such as "", "0" or a
                    ' non-numeric text, is forced to 1.
                    If Val(mLoc) < 1 Then mLoc = 1

                    bolExisteTkt = True
                End If
            End If
        Catch ex As Exception
            mDllMsg = ex.Message
            WriteErrorLog(mDllMsg)
            mBolProcessError = True
        Finally
            ' Cleanup has its own Try, so an error while closing is logged and flagged instead of
            ' escaping the method.
            Try
                cmdDatos.Dispose()
                dapDatos.Dispose()
                If DarDatos IsNot Nothing Then DarDatos.Close()
                cnnBDWeb.Close()
                cnnBDWeb.Dispose()
            Catch ex As Exception
                mDllMsg = ex.Message
                WriteErrorLog(mDllMsg)
                mBolProcessError = True
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Fills davCardex with the ticket's invoice lines. It runs in one of two modes, chosen by
    ''' character 13 of mVecRfc. Both modes open BDWeb through strcnnBDWeb, so Leer_Ticket must have
    ''' run first.
    ''' </summary>
    Private Sub Leer_Plus()
        ' Mid is 1-based, so this tests the thirteenth character. "1" selects a single summarised
        ' line; any other value copies the detailed lines from vwCdx.
        If Mid(mVecRfc, 13, 1) = "1" Then

            ' Summary mode: the line uses the manual-invoice concept key with a quantity of 1.
            strPluX = modClaveFacManual
            decCanX = 1
            ' Fills strDesX and strUniX from rfcConceptos for that key before the row is built
            ' below.
            Leer_Concepto2()
            'Abre tablas
            cnnBDWeb.ConnectionString = strcnnBDWeb
            cnnBDWeb.Open()
            strSum = "SELECT SUM(aNet) FROM vwCta WHERE aFol = @Fol"
            cmdSum = New SqlCommand(strSum, cnnBDWeb)
            cmdSum.Parameters.AddWithValue("@Fol", mFolX)
            Try
                ' A SUM over no matching rows returns NULL, which fails the decimal conversion, so
                ' a folio with no lines gives a unit price of 0.
                decUniX = cmdSum.ExecuteScalar()
            Catch ex As Exception
                decUniX = 0
            End Try

            strSum = "SELECT SUM(aIva) FROM vwCta WHERE aFol = @Fol"
            cmdSum = New SqlCommand(strSum, cnnBDWeb)
            cmdSum.Parameters.AddWithValue("@Fol", mFolX)
            Try
                ' This replaces the mdecIva value read by Leer_Ticket with the sum of the per-line
                ' IVA from vwCtaHere.
                mdecIva = cmdSum.ExecuteScalar()
            Catch ex As Exception
                mdecIva = 0
            End Try
            cnnBDWeb.Close()
            cnnBDWeb.Dispose()
            ' With quantity 1, the extension equals the unit price. For example, lines with net
            ' amounts of 40 and 60 give one row with unit 100 and extension 100.
            decExtX = decUniX
            strTabIva = ""

            Try
                ' Only the basic columns are set in this mode; the SAT and SKU columns of the row
                ' are left unassigned. The empty Catch means a failed row is simply not added.
                With davCardex.AddNew
                    .BeginEdit()
                    .Item("aClave") = strPluX
                    .Item("aDescripcion") = strDesX
                    .Item("aCantidad") = decCanX
                    .Item("aUnitario") = decUniX
                    .Item("aExtension") = decExtX
                    .Item("aUnidad") = strUniX
                    .Item("aTabIva") = strTabIva
                    .EndEdit()
                End With
            Catch ex As Exception

            End Try

            ' Copies of the summary line are kept in the XC fields after the row is added.
            strDesXC = strDesX
            decCanXC = decCanX
            decUniXC = decUniX
            decExtXC = decExtX
            strUniXC = strUniX
        Else
            Try
                bolExisteTkt = False
                'Extrae total del ticket en web 
                cnnBDWeb.ConnectionString = strcnnBDWeb
                cnnBDWeb.Open()
                strCdx = "SELECT * FROM vwCdx WHERE aFol = @Fol"
                dapCdx.SelectCommand = New SqlCommand(strCdx, cnnBDWeb)
                dapCdx.SelectCommand.Parameters.AddWithValue("@Fol", mFolX)
                dasCdx = New DataSet
                ' Loads every vwCdx row for the folio into table tabCdx, whose DefaultView drives
                ' the loop below.
                dapCdx.Fill(dasCdx, "tabCdx")
                If dasCdx IsNot Nothing Then
                    davCdx = dasCdx.Tables("tabCdx").DefaultView
                End If
            Catch ex As Exception
                ' No items are taken from an earlier view; TicketSearch then finds none.
                WriteErrorLog("Leer Plus: " + ex.Message)
                davCdx = New DataView
            Finally
                cmdCdx.Dispose()
                dapCdx.Dispose()
                cnnBDWeb.Close()
                cnnBDWeb.Dispose()
            End Try
            ' The loop is bounded by the view's count but reads rows from the table by index.
            ' These match because the DefaultView has no filter or sort applied here. After the
            ' loop, the str/dec X fields hold the values of the last row.
            For intI = 0 To davCdx.Count - 1
                Try
                    ' The outer Try with an empty Catch makes a failing row skip silently, so the
                    ' loop always continues with the next index.
                    dr1 = dasCdx.Tables("tabCdx").Rows(intI)
                    Try
                        strPluX = dr1.Item("aPlu")
                    Catch ex As Exception
                        strPluX = ""
                    End Try
                    Try
                        strDesX = dr1.Item("aDes").Trim
                    Catch ex As Exception
                        strDesX = ""
                    End Try
                    Try
                        decCanX = dr1.Item("aCan")
                    Catch ex As Exception
                        decCanX = 0
                    End Try
                    Try
                        decUniX = dr1.Item("aUniNet")
                    Catch ex As Exception
                        decUniX = 0
                    End Try
                    Try
                        ' Extension is recomputed from the quantity and the net unit price rather
                        ' than read from the view. For example, 2 × 12.50 = 25.00.
                        decExtX = decCanX * decUniX
                    Catch ex As Exception
                        decExtX = 0
                    End Try
                    Try
                        strUniX = dr1.Item("aUnd").Trim
                    Catch ex As Exception
                        strUniX = ""
                    End Try


                    Try
                        ' Column aCar feeds the row's aTabIva. The view's own aTabIva column goes
                        ' separately into aTabIva2, which defaults to "0".
                        strTabIva = dr1.Item("aCar").ToString
                    Catch ex As Exception
                        strTabIva = ""
                    End Try

                    Try
                        strStaSku = dr1("aStaSku").Trim
                    Catch ex As Exception
                        strStaSku = ""
                    End Try
                    Try
                        strCveSat = dr1("aCveSat").Trim
                    Catch ex As Exception
                        strCveSat = ""
                    End Try
                    Try
                        strUniSat = dr1("aUniSat").Trim
                    Catch ex As Exception
                        strUniSat = ""
                    End Try

                    Try
                        strTabIva2 = dr1("aTabIva")
                    Catch ex As Exception
                        strTabIva2 = "0"
                    End Try
                    Try
                        strCveSatDes = dr1("aCveSatDes").Trim
                    Catch ex As Exception
                        strCveSatDes = ""
                    End Try
                    Try
                        strUniSatDes = dr1("aUniSatDes").Trim
                    Catch ex As Exception
                        strUniSatDes = ""
                    End Try
                    Try
                        decPorcIva = dr1("aPorcIva")
                    Catch ex As Exception
                        decPorcIva = 0
                    End Try
                    Try
                        ' The SKU is converted with CDec, so a NULL or non-numeric value falls
                        ' back to 0.
                        strSkuX = CDec(dr1("aSku"))
                    Catch ex As Exception
                        strSkuX = 0
                    End Try
                    Try
                        decUni2X = dr1("aUni2")
                    Catch ex As Exception
                        decUni2X = 0
                    End Try
                    Try
                        decDsc2X = dr1("aDsc2")
                    Catch ex As Exception
                        decDsc2X = 0
                    End Try

                    ' mCtaPred is cleared for each row, so aCtaPred is always written as an empty
                    ' value in this mode.
                    modVars.mCtaPred = ""
                    Try
                        With davCardex.AddNew
                            .BeginEdit()
                            .Item("aClave") = strPluX
                            .Item("aDescripcion") = strDesX
                            .Item("aCantidad") = decCanX
                            .Item("aUnitario") = decUniX
                            .Item("aExtension") = decExtX
                            .Item("aUnidad") = strUniX
                            .Item("aTabIva") = strTabIva
                            .Item("aCveSat") = strCveSat
                            .Item("aUniSat") = strUniSat
                            .Item("aCtaPred") = mCtaPred
                            .Item("aStaSku") = strStaSku
                            .Item("aTabIva2") = strTabIva2
                            .Item("aDesCveSat") = strCveSatDes
                            .Item("aDesUniSat") = strUniSatDes
                            .Item("aPorcIva") = decPorcIva
                            .Item("aSku") = strSkuX
                            .Item("aUni2") = decUni2X
                            .Item("aDsc2") = decDsc2X
                            .EndEdit()
                        End With
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try

            Next
        End If
    End Sub
    ''' <summary>
    ''' Looks up the manual-invoice concept modClaveFacManual in rfcConceptos and sets the line's
    ''' description and unit. If no row matches, strDesX and strUniX keep their previous values.
    ''' </summary>
    Private Sub Leer_Concepto2()
        Try
            'Abre tablas
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()
            'lee concepto de pago
            strConceptos = "SELECT * FROM rfcConceptos WHERE rfcConceptos_ClaveConcepto = @Clave"
            cmdConceptos = New SqlCommand(strConceptos, cnnBDRFC)
            cmdConceptos.Parameters.AddWithValue("@Clave", modVars.modClaveFacManual)
            dapConceptos.SelectCommand = New SqlCommand(strConceptos, cnnBDRFC)
            darConceptos = cmdConceptos.ExecuteReader
            If darConceptos.HasRows Then
                If darConceptos.Read Then
                    Try
                        strDesX = darConceptos.ReadString(1).Trim
                    Catch ex As Exception
                        strDesX = ""
                    End Try
                    Try
                        strUniX = darConceptos.ReadString(3).Trim
                    Catch ex As Exception
                        ' Only an unreadable unit column falls back to "PZA"; if no row is found,
                        ' the previous unit is kept.
                        strUniX = "PZA"
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Errors here are only logged. mBolProcessError is not set, so Leer_Plus continues and
            ' builds the summary line anyway.
            WriteErrorLog("Leer Concepto2: " + ex.Message)
        Finally
            cmdConceptos.Dispose()
            dapConceptos.Dispose()
            If darConceptos IsNot Nothing Then darConceptos.Close()
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()

        End Try
    End Sub
    ''' <summary>
    ''' Loads the customer whose RFC key equals mDllRFC, comparing in upper case. It fills both the
    ''' str fields and their txt mirrors. mExisteRfc is True only when a row was read.
    ''' </summary>
    Private Sub Leer_Rfc()
        ' Called before mstrCnnBDRFC is used to open the connection below.
        Asignar_ConexionBD()
        Try
            mExisteRfc = False
            'Abre tablas
            cnnBDRFC.ConnectionString = mstrCnnBDRFC
            cnnBDRFC.Open()
            'Lee Clientes
            strClientes = "SELECT * FROM RfcClientes WHERE RfcClientes_ClaveRfc = @Rfc"
            cmdClientes = New SqlCommand(strClientes, cnnBDRFC)
            ' The lookup uses the upper-cased RFC, and mDllRFC itself is also upper-cased once a
            ' row is found.
            cmdClientes.Parameters.AddWithValue("@Rfc", mDllRFC.ToUpper)
            dapClientes.SelectCommand = New SqlCommand(strClientes, cnnBDRFC)
            darClientes = cmdClientes.ExecuteReader
            If darClientes.HasRows Then
                If darClientes.Read Then
                    Try
                        ' Columns are read by ordinal position in RfcClientes. Each read falls
                        ' back to "" on failure, so missing fields never stop the load.
                        mCveRfc = darClientes.ReadString(0).Trim
                    Catch ex As Exception
                        mCveRfc = ""
                    End Try
                    mCveRfc = mCveRfc.ToUpper
                    mDllRFC = mDllRFC.ToUpper
                    Try
                        strRfc = mDllRFC.Trim
                    Catch ex As Exception
                        strRfc = ""
                    End Try
                    ' Each txt field mirrors its normalised str value. Names and addresses are
                    ' upper-cased, emails are lower-cased, and the postal code and number keep
                    ' their original case.
                    txtrfc = strRfc
                    Try
                        mCliCurp = darClientes.ReadString(2).Trim
                    Catch ex As Exception
                        mCliCurp = ""
                    End Try
                    mCliCurp = mCliCurp.ToUpper

                    Try
                        strNom = darClientes.ReadString(3).Trim
                    Catch ex As Exception
                        strNom = ""
                    End Try
                    strNom = strNom.ToUpper
                    txtNom = strNom
                    Try
                        strDom = darClientes.ReadString(4).Trim
                    Catch ex As Exception
                        strDom = ""
                    End Try
                    strDom = strDom.ToUpper
                    txtDom = strDom
                    Try
                        strCol = darClientes.ReadString(5).Trim
                    Catch ex As Exception
                        strCol = ""
                    End Try
                    strCol = strCol.ToUpper
                    txtCol = strCol
                    Try
                        strCp = darClientes.ReadString(6).Trim
                    Catch ex As Exception
                        strCp = ""
                    End Try
                    txtCp = strCp
                    Try
                        mCliFol = darClientes.ReadString(10).Trim
                    Catch ex As Exception
                        mCliFol = ""
                    End Try

                    Try
                        strEma = darClientes.ReadString(14).Trim
                    Catch ex As Exception
                        strEma = ""
                    End Try
                    strEma = strEma.ToLower
                    txtEma = strEma
                    ' The email received in mDllCorreo replaces the stored one in txtEma, while
                    ' strEma keeps the database value.
                    txtEma = mDllCorreo
                    Try
                        strNum = darClientes.ReadString(15).Trim
                    Catch ex As Exception
                        strNum = ""
                    End Try
                    txtNum = strNum
                    Try
                        strMun = darClientes.ReadString(16).Trim
                    Catch ex As Exception
                        strMun = ""
                    End Try
                    strMun = strMun.ToUpper
                    txtMun = strMun
                    Try
                        strEma2 = darClientes.ReadString(17).Trim
                    Catch ex As Exception
                        strEma2 = ""
                    End Try
                    ' The second email is normalised but has no txt mirror.
                    strEma2 = strEma2.ToLower
                    Try
                        strCiu = darClientes.ReadString(19).Trim
                    Catch ex As Exception
                        strCiu = ""
                    End Try
                    strCiu = strCiu.ToUpper
                    txtCiu = strCiu

                    Try
                        strEdo = darClientes.ReadString(20).Trim
                    Catch ex As Exception
                        strEdo = ""
                    End Try
                    strEdo = strEdo.ToUpper
                    txtEdo = strEdo

                    Try
                        strPai = darClientes.ReadString(21).Trim
                    Catch ex As Exception
                        strPai = ""
                    End Try
                    strPai = strPai.ToUpper
                    txtPai = strPai

                    ' Set only after every column has been attempted, so a row whose individual
                    ' columns failed still counts as an existing customer.
                    mExisteRfc = True
                End If
            End If
        Catch ex As Exception
            ' RFCSearch reads mBolProcessError, so a failed read is not taken for a missing
            ' customer.
            mDllMsg = ex.Message
            WriteErrorLog("Leer Rfc: " + mDllMsg)
            mBolProcessError = True
        Finally

            ' Closes the reader before the connection, then disposes the shared cnnBDRFC. The next
            ' use must assign its ConnectionString again.
            dapClientes.Dispose()
            If darClientes IsNot Nothing Then darClientes.Close()
            cnnBDRFC.Close()
            cnnBDRFC.Dispose()
        End Try
    End Sub

End Class
