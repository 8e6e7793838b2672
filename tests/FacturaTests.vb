Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Factura as a host calls it, with the stand-ins running.</summary>
Public Class FacturaTests

    Public Sub New()
        ' The runner starts in the test assembly's folder; the host's working folder is the one
        ' scripts/test.sh laid out.
        Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("VALREVEX_RUN"))
    End Sub

    ''' <summary>
    ''' A new instance of the class is made for each test, so this constructor sets the working
    ''' folder again before every one.
    ''' </summary>
    <Fact>
    Public Sub FacturaUnTicketPorArticulos()
        Dim correo = "articulos@cliente-demo.test"
        ' The instance is kept so that Crear_QRstring can be read from the same object after
        ' Factura has run.
        Dim facturacion As New ValreVex.Facturacion()
        ' One item has an empty IVA table, which counts as table 0.
        ConsultarEn(CnnWeb, "UPDATE WebCdx SET WebCdx_TablaIva = '' WHERE WebCdx_Fol = '000102' AND WebCdx_Plu = '2003'")
        Dim r = facturacion.Factura(correo, "Cliente de prueba", Rfc, "0010001021201261", "127.0.0.1", Environment.CurrentDirectory)
        ' The table is put back before any assertion runs, so a failed assertion does not leave
        ' the blank value in place for later tests.
        ConsultarEn(CnnWeb, "UPDATE WebCdx SET WebCdx_TablaIva = '3' WHERE WebCdx_Fol = '000102' AND WebCdx_Plu = '2003'")
        Assert.Equal("200", r.Status)
        Assert.Equal("A", r.Serie)
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-", r.UUID)
        ' Archivos matches file names by prefix: a folder per year, then "A" and the folio padded
        ' to eight digits (folio 57 gives A00000057), then today's date and a space.
        Dim nombre = "C:\SierraDocs\FE\Ventas\Cfd\" & Anio & "\A" & r.Folio.PadLeft(8, "0"c) & " " & Today.ToString("dd-MM-yyyy") & " "
        Dim xml = File.ReadAllText(Archivos(nombre).Single())
        Assert.Contains("UUID=""" & r.UUID & """", xml)
        For Each plu In {"2001", "2002", "2003"}
            Assert.Contains("NoIdentificacion=""" & plu & """", xml)
        Next
        ' Flag 44: each concept carries its item's SAT keys, not those of concept 0000.
        Assert.Equal(3, Regex.Matches(xml, "ClaveProdServ=""90101501""").Count)
        ' Code page 28591 maps each byte to one character, so the PDF bytes can be searched as
        ' text without decoding errors.
        Dim pdf = File.ReadAllText(Archivos(nombre.Replace("\Cfd\", "\Pdf\")).Single(Function(f) f.EndsWith(".pdf")), Text.Encoding.GetEncoding(28591))
        Assert.Contains("ImporteTexto: DOSCIENTOS CUARENTA Y NUEVE PESOS 40/100 M.N.", pdf)
        Assert.Contains("PAPAS A LA FRANCESA", pdf)
        ' No .jpg file may be left anywhere under that root except in a path that contains \Imag\.
        Assert.Empty(Archivos("C:\SierraDocs\").Where(Function(f) f.EndsWith(".jpg") AndAlso Not f.Contains("\Imag\")))
        Dim factura = Consultar("SELECT RfcFacturas_Uuid, RfcFacturas_Cli FROM RfcFacturas WHERE RfcFacturas_Folio = @p0 AND RfcFacturas_Tipo = 'F'", CInt(r.Folio))
        Assert.Equal(r.UUID, factura.Rows(0)(0))
        ' There is one cardex row for each of the three items, 2001 to 2003.
        Assert.Equal(3, Consultar("SELECT * FROM RfcCardex WHERE RfcCardex_Folio = @p0", CInt(r.Folio)).Rows.Count)
        Assert.Equal(1, Consultar("SELECT * FROM RfcEnv WHERE RfcEnv_Email = @p0", correo).Rows.Count)
        ' The client's stored address becomes the one passed to Factura.
        Assert.Equal(correo, Consultar("SELECT RfcClientes_Email FROM RfcClientes WHERE RfcClientes_ClaveRfc = @p0", Rfc).Rows(0)(0))
        Dim mensaje = Correos(correo).Single()
        Assert.Matches("filename=""[^""]*\.pdf""", mensaje)
        Assert.Matches("filename=""[^""]*\.xml""", mensaje)
        ' tt is the total written with ten integer digits and six decimals: 249.40 gives
        ' 0000000249.400000. This agrees with the amount in words in the PDF.
        Assert.Equal("?re=EKU9003173C9&rr=" & Rfc & "&tt=0000000249.400000&id=" & r.UUID, facturacion.Crear_QRstring())
    End Sub

    <Fact>
    Public Sub FacturaUnTicketEnUnaLinea()
        ' Only the character at index 12 (the thirteenth) is set to "1". ConParametro puts the old
        ' vector back after the lambda, even if an assertion fails.
        Dim vector = CStr(Consultar("SELECT RfcParametros_VectorConfiguracion FROM RfcParametros").Rows(0)(0))
        ConParametro("RfcParametros_VectorConfiguracion", vector.Substring(0, 12) & "1" & vector.Substring(13),
            Sub()
                Dim r = Facturar("linea@cliente-demo.test", "0010001031201268")
                Assert.Equal("200", r.Status)
                Dim xml = File.ReadAllText(Archivos("C:\SierraDocs\FE\Ventas\Cfd\" & Anio & "\A" & r.Folio.PadLeft(8, "0"c)).Single())
                Dim doc = XDocument.Parse(xml)
                Dim cfdi As XNamespace = "http://www.sat.gob.mx/cfd/3"
                Dim concepto = doc.Descendants(cfdi + "Concepto").Single()
                Assert.Equal("CONSUMO DE ALIMENTOS", concepto.@Descripcion)
                ' The tax is 16% of the amount: 131 × 0.16 = 20.96. The total is 131 + 20.96 =
                ' 151.96.
                Assert.Equal("131.0000", concepto.@Importe)
                Assert.Equal("20.9600", concepto.Descendants(cfdi + "Traslado").Single().@Importe)
                Assert.Equal("151.96", doc.Root.@Total)
            End Sub)
    End Sub

    <Fact>
    Public Sub FacturaConLosParametrosDeTexto()
        ' Flag 43 off leaves the days of validity unread, so a load with the flag on sets them first.
        Assert.Equal("No se encontro cliente!!", Facturar("x@cliente-demo.test", "0010001011201264", "XEXX010101000").opcion)
        ' Here the character at index 42, the forty-third, is set to "0", which is flag 43 in the
        ' comment above.
        Dim vector = CStr(Consultar("SELECT RfcParametros_VectorConfiguracion FROM RfcParametros").Rows(0)(0))
        ConParametro("RfcParametros_VectorConfiguracion", vector.Substring(0, 42) & "0" & vector.Substring(43),
            Sub()
                Dim r = Facturar("texto@cliente-demo.test", "0010001011201264")
                Assert.Equal("200", r.Status)
                ' The trailing space ends the folio part of the prefix, so Single sees only this
                ' folio's file.
                Dim xml = File.ReadAllText(Archivos("C:\SierraDocs\FE\Ventas\Cfd\" & Anio & "\A" & r.Folio.PadLeft(8, "0"c) & " ").Single())
                Assert.Contains("Moneda=""MXN""", xml)
                Assert.Equal(r.UUID, Consultar("SELECT RfcFacturas_Uuid FROM RfcFacturas WHERE RfcFacturas_Folio = @p0 AND RfcFacturas_Tipo = 'F'", CInt(r.Folio)).Rows(0)(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub ElMismoTicketOtraVezDevuelveLaPrimeraFactura()
        ' The same ticket is sent twice with the same address.
        Dim primera = Facturar("repetida@cliente-demo.test", "0010001041201265")
        Assert.Equal("200", primera.Status)
        Dim otra = Facturar("repetida@cliente-demo.test", "0010001041201265")
        ' The repeat is answered with status 201, not 200, and the first invoice's serie, folio
        ' and UUID come back.
        Assert.Equal("201", otra.Status)
        Assert.Equal("La Nota 0010001041201265 ya se encuentra facturada", otra.opcion)
        Assert.Equal({primera.Serie, primera.Folio, primera.UUID}, {otra.Serie, otra.Folio, otra.UUID})
    End Sub

    <Fact>
    Public Sub UnTimbradoRechazadoRegistraElFolioNoTimbrado()
        ' The PAC refuses the account, or the seal can't be opened: nothing is invoiced or mailed.
        For Each caso In {(Columna:="RfcParametros_PswPac", Correo:="rechazo@cliente-demo.test"), (Columna:="RfcParametros_PswSello", Correo:="sello@cliente-demo.test")}
            ' Each wrong password is set only for the call and restored afterwards. Both cases use
            ' the same ticket, because neither invoices it.
            ConParametro(caso.Columna, "clave-equivocada",
                Sub()
                    Dim r = Facturar(caso.Correo, "0010001051201262")
                    Assert.Equal("Error al generar factura...", r.opcion)
                    Assert.Equal("400", r.Status)
                End Sub)
            ' The current value of the F counter is taken as the folio the refused attempt used
            ' up.
            Dim folioTomado = Consultar("SELECT RfcFolios_Numero FROM RfcFolios WHERE RfcFolios_Clave = 'F'").Rows(0)(0)
            ' That folio is recorded with RFC 'NO TIMBRADA' and type 'Z'.
            Dim registro = Consultar("SELECT RfcFacturas_Tipo FROM RfcFacturas WHERE RfcFacturas_Folio = @p0 AND RfcFacturas_Rfc = 'NO TIMBRADA'", folioTomado)
            Assert.Equal("Z", registro.Rows(0)(0))
            Assert.Empty(Correos(caso.Correo))
        Next
    End Sub

    <Fact>
    Public Sub RechazosQueLeenLasBases()
        ' A folio with a good check digit that the branch never sold.
        Dim desconocido = Facturar("x@cliente-demo.test", "0019999991201262")
        ' Either message is accepted for a folio the branch never sold.
        Assert.Contains(desconocido.opcion, {"No existe la nota...", "Nota en cero..."})
        Assert.Equal("400", desconocido.Status)
        ' With validity set to 5 days, this ticket is refused with a message that starts with
        ' "Sólo desde ".
        ConParametro("RfcParametros_DiasVigencia", 5,
            Sub() Assert.StartsWith("Sólo desde ", Facturar("x@cliente-demo.test", "0010001051201262").opcion))
        ' The ticket is valid but the RFC has no client record, so the lookup fails.
        Assert.Equal("No se encontro cliente!!", Facturar("x@cliente-demo.test", "0010001051201262", "XEXX010101000").opcion)
    End Sub

    <Fact>
    Public Sub VersionDeLaBaseSinActualizar()
        Dim vector = Consultar("SELECT RfcVersion_Vector FROM RfcVersion").Rows(0)(0)
        ' Forty-four "1" characters are written as the version vector, and Facturar must refuse
        ' with the message naming 45.
        Consultar("UPDATE RfcVersion SET RfcVersion_Vector = @p0", New String("1"c, 44))
        Try
            Assert.Equal("Versión no actualizada 45...", Facturar("x@cliente-demo.test", "0010001051201262").opcion)
        Finally
            ' The old vector goes back in Finally, so a failed assertion cannot leave the database
            ' rejecting every later test.
            Consultar("UPDATE RfcVersion SET RfcVersion_Vector = @p0", vector)
        End Try
    End Sub

    <Fact>
    Public Sub RechazosSinLlegarALasBases()
        ' The ticket is fourteen characters long instead of sixteen.
        Assert.Equal("Número de nota inválido...", Facturar("x@cliente-demo.test", "00100010512012").opcion)
        ' Only the last digit differs from the valid ticket, 3 instead of 2, so the check digit
        ' fails.
        Assert.Equal("Número de nota inválido...", Facturar("x@cliente-demo.test", "0010001051201263").opcion)
        ' A branch or a date that is not digits.
        Assert.Equal("Número de nota inválido...", Facturar("x@cliente-demo.test", "AB10001051201262").opcion)
        Assert.Equal("Número de nota inválido...", Facturar("x@cliente-demo.test", "00100010512XX262").opcion)
        ' This RFC is ten characters long and has no final three.
        Assert.Equal("RFC no valido!!", Facturar("x@cliente-demo.test", "0010001051201262", "GODE561231").opcion)
        ' The last character of the RFC is X instead of a digit.
        Assert.Equal("RFC no valido!!", Facturar("x@cliente-demo.test", "0010001051201262", "GODE561231GRX").opcion)
        Dim url = "C:\SierraDocs\WSDL\Url.txt"
        ' Url.txt is moved aside and put back in Finally, so the later tests still find it.
        File.Move(url, url & ".aparte")
        Try
            Assert.Equal("Archivo URL.txt no existe...", Facturar("x@cliente-demo.test", "0010001051201262").opcion)
        Finally
            File.Move(url & ".aparte", url)
        End Try
    End Sub

End Class
