Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

' Every test goes through the library's process-wide state, so none run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the stand-ins that scripts/standins.sh starts (SQL Server stand-in on
''' 14330 with the schema and demo data, PAC stand-in, SMTP server), the working folder that is
''' the current directory, and direct SQL on the invoicing database.
''' </summary>
Friend Module Entorno

    Public ReadOnly Anio As String = CStr(Today.Year)
    Public ReadOnly CnnRfc As String = "Data Source=127.0.0.1,14330;User ID=sa;Password=x;Initial Catalog=BDRfc_DEMO_" & Anio & ";POOLING=FALSE"
    Public Const CnnWeb As String = "Data Source=127.0.0.1,14330;User ID=sa;Password=x;Initial Catalog=BDWeb;POOLING=FALSE"
    Public Const Rfc As String = "GODE561231GR8"

    Public Function Facturar(ByVal correo As String, ByVal ticket As String, Optional ByVal rfcCliente As String = Rfc) As ValreVex.classResponse
        Return New ValreVex.Facturacion().Factura(correo, "Cliente de prueba", rfcCliente, ticket, "127.0.0.1", Environment.CurrentDirectory)
    End Function

    Public Function Consultar(ByVal sql As String, ByVal ParamArray valores As Object()) As DataTable
        Return ConsultarEn(CnnRfc, sql, valores)
    End Function

    Public Function ConsultarEn(ByVal conexion As String, ByVal sql As String, ByVal ParamArray valores As Object()) As DataTable
        Using cnn As New SqlConnection(conexion), cmd As New SqlCommand(sql, cnn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim tabla As New DataTable
            cnn.Open()
            tabla.Load(cmd.ExecuteReader())
            Return tabla
        End Using
    End Function

    ''' <summary>Runs a change on the parameters, then puts the old value back, whatever happens.</summary>
    Public Sub ConParametro(ByVal columna As String, ByVal valor As Object, ByVal accion As Action)
        Dim anterior = Consultar("SELECT " & columna & " FROM RfcParametros").Rows(0)(0)
        Consultar("UPDATE RfcParametros SET " & columna & " = @p0", valor)
        Try
            accion()
        Finally
            Consultar("UPDATE RfcParametros SET " & columna & " = @p0", anterior)
        End Try
    End Sub

    ''' <summary>The working folder's files whose names (the library's Windows paths) start so.</summary>
    Public Function Archivos(ByVal inicio As String) As String()
        Return Directory.GetFiles(".").Select(Function(f) Path.GetFileName(f)).Where(Function(f) f.StartsWith(inicio)).ToArray()
    End Function

    ''' <summary>The messages the SMTP server kept for an address.</summary>
    Public Function Correos(ByVal para As String) As String()
        Dim buzon = Path.Combine(Environment.GetEnvironmentVariable("VALREVEX_MAIL"), "new")
        Return Directory.GetFiles(buzon).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("To: " & para)).ToArray()
    End Function

End Module
