' Records the form's current folio as a row in RfcFacturas marked "NO TIMBRADA", with the current
' timestamp and the RFC key. The insert text is set on the adapter's insert command over the RFC
' connection, then passed to Actualiza_datos through the shared strDatos field.
Imports System.Windows.Forms
Imports ValreVex.modFunctions
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports ValreVex.com.sf.ws.Timbrado
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class Facturacion


#Region "Respaldar Timbrar"

    Private Sub Registrar_FolioNoTimbrado()

        ' The same timestamp fills both date values, so they always match within this row.
        strFechaG = Format(Now, "yyyyMMdd HH:mm:ss")

        ' Values are positional with no column list, so their count and order must match the
        ' table's columns exactly; every value other than the folio, status, dates and mCveRfc is
        ' a fixed constant, mostly zero or empty.
        strFacturas = "INSERT INTO RfcFacturas VALUES (" & PreparaStr(mintFolio.ToString()) & "," & PreparaStr("NO TIMBRADA") & "," &
                        PreparaStr(strFechaG) & "," & PreparaStr(0) & "," & PreparaStr(0) & "," & PreparaStr(0) & "," &
                        PreparaStr(0) & "," & PreparaStr(0) & "," & PreparaStr(0) & "," & PreparaStr("0") & "," &
                        PreparaStr(0) & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," &
                        PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," &
                        PreparaStr(0) & "," & PreparaStr(0) & "," & PreparaStr(strFechaG) & "," & PreparaStr("Z") & "," &
                        PreparaStr(mCveRfc) & "," & PreparaStr("0") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," &
                        PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr(0) & "," & PreparaStr(1) & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("") & "," & PreparaStr("2") & "," & PreparaStr("0") & "," &
                        PreparaStr("") & "," & PreparaStr(0) & "," & PreparaStr("0") & ")"

        dapFacturas.InsertCommand = New SqlCommand(strFacturas, cnnBDRFC)

        ' Actualiza_datos gets the statement through strDatos, not as an argument, so this
        ' assignment must come before the call.
        strDatos = strFacturas
        Actualiza_datos()

    End Sub

#End Region

End Class
