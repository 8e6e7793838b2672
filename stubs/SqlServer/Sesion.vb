' One client connection of the SQL Server stand-in: TDS 7.4 packets in, tokens out.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Friend Class Sesion

    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly _cliente As TcpClient
    Private ReadOnly _red As NetworkStream
    Private _paquete As Integer = 4096
    Private _base As SqliteConnection

    Public Sub New(ByVal cliente As TcpClient)
        _cliente = cliente
        _red = cliente.GetStream()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte
                Dim mensaje = LeerMensaje(tipo)
                If mensaje Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12
                        Enviar(&H4, Prelogin())
                    Case &H10
                        If Not Login(mensaje) Then Exit Do
                    Case &H1
                        Dim inicio = BitConverter.ToInt32(mensaje, 0)
                        Enviar(&H4, Ejecutar(Encoding.Unicode.GetString(mensaje, inicio, mensaje.Length - inicio), Nothing))
                    Case &H3
                        Enviar(&H4, Rpc(mensaje))
                    Case &H6
                        Enviar(&H4, Tokens(Sub(w) Done(w, &H20, 0)))
                    Case Else
                        Enviar(&H4, Tokens(Sub(w)
                                               ErrorToken(w, 40000, "Unsupported TDS message type " & tipo & ".")
                                               Done(w, &H2, 0)
                                           End Sub))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            If _base IsNot Nothing Then _base.Dispose()
            _cliente.Close()
        End Try
    End Sub

    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream
        Do
            Dim cabecera = LeerExacto(8)
            If cabecera Is Nothing Then Return Nothing
            tipo = cabecera(0)
            Dim largo = cabecera(2) * 256 + cabecera(3)
            Dim cuerpo = LeerExacto(largo - 8)
            If cuerpo Is Nothing Then Return Nothing
            datos.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return datos.ToArray()
        Loop
    End Function

    Private Function LeerExacto(ByVal n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim leidos = 0
        While leidos < n
            Dim r = _red.Read(buf, leidos, n - leidos)
            If r = 0 Then Return Nothing
            leidos += r
        End While
        Return buf
    End Function

    Private Sub Enviar(ByVal tipo As Byte, ByVal datos As Byte())
        Dim maximo = _paquete - 8
        Dim pos = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(maximo, datos.Length - pos)
            Dim ultimo = pos + n >= datos.Length
            Dim paquete(n + 7) As Byte
            paquete(0) = tipo
            paquete(1) = If(ultimo, CByte(1), CByte(0))
            paquete(2) = CByte((n + 8) >> 8)
            paquete(3) = CByte((n + 8) And &HFF)
            paquete(5) = &H33
            paquete(6) = id
            Buffer.BlockCopy(datos, pos, paquete, 8, n)
            _red.Write(paquete, 0, paquete.Length)
            pos += n
            id = CByte((id + 1) And &HFF)
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Shared Function Tokens(ByVal escribir As Action(Of BinaryWriter)) As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            escribir(w)
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function

    ' PRELOGIN answer: version, encryption not supported, no instance check, no MARS.
    Private Shared Function Prelogin() As Byte()
        Dim opciones = New(Byte, Byte())() {(0, New Byte() {15, 0, 7, 208, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Return Tokens(Sub(w)
                          Dim desplazamiento = opciones.Length * 5 + 1
                          For Each o In opciones
                              w.Write(o.Item1)
                              w.Write(CByte(desplazamiento >> 8)) : w.Write(CByte(desplazamiento And &HFF))
                              w.Write(CByte(0)) : w.Write(CByte(o.Item2.Length))
                              desplazamiento += o.Item2.Length
                          Next
                          w.Write(CByte(&HFF))
                          For Each o In opciones
                              w.Write(o.Item2)
                          Next
                      End Sub)
    End Function

    Private Function Login(ByVal datos As Byte()) As Boolean
        _paquete = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(datos, 8)))
        Dim ib = BitConverter.ToUInt16(datos, 68)
        Dim cch = BitConverter.ToUInt16(datos, 70)
        Dim baseNombre = Encoding.Unicode.GetString(datos, ib, cch * 2)
        If baseNombre = "" OrElse Not File.Exists(RutaBase(baseNombre)) Then
            Enviar(&H4, Tokens(Sub(w)
                                   ErrorToken(w, 4060, "Cannot open database """ & baseNombre & """ requested by the login. The login failed.", 11)
                                   ErrorToken(w, 18456, "Login failed for user 'sa'.", 14)
                                   Done(w, &H2, 0)
                               End Sub))
            Return False
        End If
        _base = New SqliteConnection("Data Source=" & RutaBase(baseNombre) & ";Mode=ReadWrite")
        _base.Open()
        Enviar(&H4, Tokens(Sub(w)
                               CambioEntorno(w, 1, baseNombre, "master")
                               w.Write(CByte(&HE3)) : w.Write(CUShort(1 + 1 + Intercalacion.Length + 1))
                               w.Write(CByte(7)) : w.Write(CByte(Intercalacion.Length)) : w.Write(Intercalacion) : w.Write(CByte(0))
                               CambioEntorno(w, 4, _paquete.ToString(), "4096")
                               Dim programa = "Microsoft SQL Server"
                               w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + programa.Length * 2 + 4))
                               w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                               BVarchar(w, programa)
                               w.Write(New Byte() {15, 0, 7, 208})
                               Done(w, 0, 0)
                           End Sub))
        Return True
    End Function

    Private Function Rpc(ByVal datos As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(datos), Encoding.Unicode)
        r.BaseStream.Position = BitConverter.ToInt32(datos, 0)
        Dim largoNombre = r.ReadUInt16()
        Dim procedimiento As String
        If largoNombre = &HFFFF Then
            procedimiento = If(r.ReadUInt16() = 10, "sp_executesql", "?")
        Else
            procedimiento = Encoding.Unicode.GetString(r.ReadBytes(largoNombre * 2))
        End If
        r.ReadUInt16()
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        Try
            While r.BaseStream.Position < datos.Length
                Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                valores.Add(New KeyValuePair(Of String, Object)(nombre, LeerParametro(r)))
            End While
        Catch ex As NotSupportedException
            Return Tokens(Sub(w)
                              ErrorToken(w, 8016, ex.Message)
                              Done(w, &H2, 0)
                          End Sub)
        End Try
        If Not procedimiento.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse valores.Count = 0 Then
            Return Tokens(Sub(w)
                              ErrorToken(w, 2812, "Could not find stored procedure '" & procedimiento & "'.")
                              Done(w, &H2, 0)
                          End Sub)
        End If
        Dim parametros As New Dictionary(Of String, Object)
        For Each v In valores.Skip(2)
            parametros(v.Key) = v.Value
        Next
        Return Ejecutar(CStr(valores(0).Value), parametros)
    End Function

    ' Reads a parameter's TYPE_INFO and value: the character types and INTN.
    Private Shared Function LeerParametro(ByVal r As BinaryReader) As Object
        Dim tipo = r.ReadByte()
        Select Case tipo
            Case &HE7, &HEF, &HA7, &HAF
                Dim maximo = r.ReadUInt16()
                r.ReadBytes(5)
                Dim cod = If(tipo = &HE7 OrElse tipo = &HEF, Encoding.Unicode, Encoding.Latin1)
                If maximo = &HFFFF Then
                    Dim total = r.ReadUInt64()
                    If total = UInt64.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream
                    Do
                        Dim trozo = r.ReadUInt32()
                        If trozo = 0 Then Exit Do
                        ms.Write(r.ReadBytes(CInt(trozo)))
                    Loop
                    Return cod.GetString(ms.ToArray())
                End If
                Dim largo = r.ReadUInt16()
                If largo = &HFFFF Then Return Nothing
                Return cod.GetString(r.ReadBytes(largo))
            Case &H63, &H23
                r.ReadInt32()
                r.ReadBytes(5)
                Dim largo = r.ReadInt32()
                If largo = -1 Then Return Nothing
                Return If(tipo = &H63, Encoding.Unicode, Encoding.Latin1).GetString(r.ReadBytes(largo))
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & tipo.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Function Ejecutar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object)) As Byte()
        Dim afectadas As Integer
        Dim resultados As List(Of Resultado)
        Try
            resultados = Correr(_base, sql, parametros, afectadas)
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is ErrorSql
            Dim numero = If(TypeOf ex Is ErrorSql, DirectCast(ex, ErrorSql).Numero, 50000)
            Return Tokens(Sub(w)
                              ErrorToken(w, numero, ex.Message)
                              Done(w, &H2, 0)
                          End Sub)
        End Try
        Return Tokens(Sub(w)
                          If resultados.Count = 0 Then Done(w, &H10, afectadas)
                          For i = 0 To resultados.Count - 1
                              EscribirResultado(w, resultados(i))
                              Done(w, If(i < resultados.Count - 1, &H11, &H10), resultados(i).Filas.Count)
                          Next
                      End Sub)
    End Function

    Private Enum Clase
        Entero
        Flotante
        Dec
        Fecha
        Texto
        Binario
    End Enum

    ' The SQL Server type of each column: from its declared type where it has one, else from its
    ' values, as SUM(...) or a literal gives them; a column of NULLs only is text. FLOAT is only
    ' for columns declared so.
    Private Shared Function Clasificar(ByVal res As Resultado, ByVal i As Integer, ByRef escala As Integer, ByRef largo As Integer) As Clase
        escala = 0 : largo = 4
        Dim decl = res.Tipos(i)
        If decl IsNot Nothing Then
            Dim u = decl.ToUpperInvariant()
            Dim m = RegularExpressions.Regex.Match(u, "\(\s*\d+\s*,\s*(\d+)\s*\)")
            If u.StartsWith("BIGINT") Then largo = 8 : Return Clase.Entero
            If u.Contains("INT") OrElse u.StartsWith("BIT") Then Return Clase.Entero
            If u.StartsWith("DECIMAL") OrElse u.StartsWith("NUMERIC") Then
                If m.Success Then escala = Integer.Parse(m.Groups(1).Value)
                Return Clase.Dec
            End If
            If u.Contains("MONEY") Then escala = 4 : Return Clase.Dec
            If u.StartsWith("FLOAT") OrElse u.StartsWith("REAL") Then Return Clase.Flotante
            If u.Contains("DATE") OrElse u.Contains("TIME") Then Return Clase.Fecha
            If u.Contains("IMAGE") OrElse u.Contains("BINARY") Then Return Clase.Binario
            Return Clase.Texto
        End If
        Dim valores = res.Filas.Select(Function(f) f(i)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If valores.Count = 0 OrElse valores.Any(Function(v) TypeOf v Is String) Then Return Clase.Texto
        If valores.Any(Function(v) TypeOf v Is Byte()) Then Return Clase.Binario
        If valores.Any(Function(v) TypeOf v Is Double) Then
            ' SQLite keeps DECIMAL values as REAL, so a sum or product of them is a decimal again,
            ' at the fewest places that hold every value.
            Dim decimales = valores.Select(Function(v) Convert.ToDecimal(v)).ToList()
            Dim lugares = 0
            While lugares < 10 AndAlso decimales.Any(Function(d) Math.Round(d, lugares) <> d)
                lugares += 1
            End While
            escala = lugares
            Return Clase.Dec
        End If
        If valores.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then largo = 8
        Return Clase.Entero
    End Function

    Private Shared Sub EscribirResultado(ByVal w As BinaryWriter, ByVal res As Resultado)
        Dim n = res.Nombres.Count
        Dim clases(n - 1) As Clase, escalas(n - 1) As Integer, largos(n - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            clases(i) = Clasificar(res, i, escalas(i), largos(i))
            w.Write(0UI) : w.Write(CUShort(1))
            Select Case clases(i)
                Case Clase.Entero : w.Write(CByte(&H26)) : w.Write(CByte(largos(i)))
                Case Clase.Flotante : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                Case Clase.Dec : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(38)) : w.Write(CByte(escalas(i)))
                Case Clase.Fecha : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                Case Clase.Texto : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Intercalacion)
                Case Clase.Binario : w.Write(CByte(&HA5)) : w.Write(CUShort(&HFFFF))
            End Select
            BVarchar(w, res.Nombres(i))
        Next
        For Each fila In res.Filas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                EscribirValor(w, clases(i), escalas(i), largos(i), fila(i))
            Next
        Next
    End Sub

    Private Shared Sub EscribirValor(ByVal w As BinaryWriter, ByVal clase As Clase, ByVal escala As Integer, ByVal largo As Integer, ByVal valor As Object)
        Dim inv = CultureInfo.InvariantCulture
        Dim nulo = valor Is Nothing OrElse TypeOf valor Is DBNull
        Try
            Select Case clase
                Case Clase.Entero
                    If nulo Then w.Write(CByte(0)) : Return
                    Dim v = Convert.ToInt64(valor, inv)
                    w.Write(CByte(largo))
                    If largo = 8 Then w.Write(v) Else w.Write(CInt(v))
                Case Clase.Flotante
                    If nulo Then w.Write(CByte(0)) : Return
                    Dim v = Convert.ToDouble(valor, inv)
                    w.Write(CByte(8)) : w.Write(v)
                Case Clase.Dec
                    If nulo Then w.Write(CByte(0)) : Return
                    Dim v = Math.Round(Convert.ToDecimal(valor, inv), escala, MidpointRounding.AwayFromZero)
                    Dim sinEscala = Decimal.Truncate(Math.Abs(v) * CDec(Math.Pow(10, escala)))
                    Dim partes = Decimal.GetBits(sinEscala)
                    w.Write(CByte(17)) : w.Write(If(v < 0, CByte(0), CByte(1)))
                    w.Write(partes(0)) : w.Write(partes(1)) : w.Write(partes(2)) : w.Write(0)
                Case Clase.Fecha
                    Dim f As Date
                    If nulo OrElse Not LeerFecha(Convert.ToString(valor, inv), f) Then w.Write(CByte(0)) : Return
                    w.Write(CByte(8))
                    w.Write(CInt((f.Date - New Date(1900, 1, 1)).TotalDays))
                    w.Write(CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 3 / 10)))
                Case Clase.Texto, Clase.Binario
                    If nulo Then w.Write(UInt64.MaxValue) : Return
                    Dim bytes = If(TypeOf valor Is Byte(), DirectCast(valor, Byte()),
                        If(clase = Clase.Texto, Encoding.Unicode, Encoding.UTF8).GetBytes(Convert.ToString(valor, inv)))
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then w.Write(CUInt(bytes.Length)) : w.Write(bytes)
                    w.Write(0UI)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' A value SQLite kept that the column's type cannot hold reads as NULL.
            w.Write(CByte(0))
        End Try
    End Sub

    Private Shared Function LeerFecha(ByVal texto As String, ByRef fecha As Date) As Boolean
        Dim formatos = {"yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fff"}
        Return Date.TryParseExact(texto.Trim(), formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, fecha)
    End Function

    Private Shared Sub BVarchar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub CambioEntorno(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal nuevo As String, ByVal viejo As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + 1 + nuevo.Length * 2 + 1 + viejo.Length * 2))
        w.Write(tipo) : BVarchar(w, nuevo) : BVarchar(w, viejo)
    End Sub

    Private Shared Sub ErrorToken(ByVal w As BinaryWriter, ByVal numero As Integer, ByVal mensaje As String, Optional ByVal gravedad As Byte = 16)
        Dim servidor = "SqlServerStandIn"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length * 2 + 1 + 4))
        w.Write(numero) : w.Write(CByte(1)) : w.Write(gravedad)
        w.Write(CUShort(mensaje.Length)) : w.Write(Encoding.Unicode.GetBytes(mensaje))
        BVarchar(w, servidor) : w.Write(CByte(0)) : w.Write(1)
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal estado As Integer, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(estado)) : w.Write(CUShort(0)) : w.Write(filas)
    End Sub

End Class
