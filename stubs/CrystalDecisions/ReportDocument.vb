' Stand-in for the Crystal Reports engine, a renderer with a Windows-only runtime that no
' package registry serves. It keeps only what Crear_Pdf2 calls: it reads no .rpt file, and
' Export writes a plain one-font PDF listing each parameter with its value, then one line per
' data row with that row's text and number columns (long texts such as seals left out).
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.Shared

    Public Enum ExportDestinationType
        NoDestination = 0
        DiskFile = 1
    End Enum

    Public Enum ExportFormatType
        NoFormat = 0
        PortableDocFormat = 5
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    ''' <summary>
    ''' This class is empty here, while the library's class carries page-range settings such as
    ''' FirstPageNumber and LastPageNumber.
    ''' </summary>
    Public Class PdfRtfWordFormatOptions
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As Object
        Public Property FormatOptions As Object
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable
        Private ReadOnly _parametros As New List(Of KeyValuePair(Of String, Object))
        Private _datos As DataTable
        Private _ruta As String

        Public ReadOnly Property ExportOptions As New CrystalDecisions.Shared.ExportOptions

        Public Sub Load(ByVal filename As String)
            _ruta = filename
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataTable)
            _datos = dataSet
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal val As Object)
            _parametros.RemoveAll(Function(p) p.Key = name)
            _parametros.Add(New KeyValuePair(Of String, Object)(name, val))
        End Sub

        Public Sub Export()
            Dim destino = TryCast(ExportOptions.DestinationOptions, CrystalDecisions.Shared.DiskFileDestinationOptions)
            ' Any destination other than a disk file, or any format other than PDF, throws here.
            ' The library's ReportDocument also exports to other destinations and to formats such
            ' as Excel or Word, and its enums hold more members than these two.
            If ExportOptions.ExportDestinationType <> CrystalDecisions.Shared.ExportDestinationType.DiskFile OrElse destino Is Nothing Then
                Throw New InvalidOperationException("Only export to a disk file is supported.")
            End If
            If ExportOptions.ExportFormatType <> CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then
                Throw New InvalidOperationException("Only PDF export is supported.")
            End If
            Dim lineas As New List(Of String)
            For Each p In _parametros
                lineas.Add(p.Key & ": " & Convert.ToString(p.Value))
            Next
            If _datos IsNot Nothing Then
                For Each fila As DataRow In _datos.Rows
                    Dim partes As New List(Of String)
                    For Each col As DataColumn In _datos.Columns
                        Dim valor = fila(col)
                        If Not (TypeOf valor Is String OrElse TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Integer) Then Continue For
                        Dim texto = Convert.ToString(valor).Trim()
                        If texto <> "" AndAlso texto.Length <= 60 Then partes.Add(texto)
                    Next
                    ' Long rows wrap at the page width.
                    Dim renglon As String = String.Join(" | ", partes)
                    For inicio = 0 To renglon.Length - 1 Step 115
                        lineas.Add(renglon.Substring(inicio, Math.Min(115, renglon.Length - inicio)))
                    Next
                Next
            End If
            File.WriteAllBytes(destino.DiskFileName, EscribirPdf(lineas))
        End Sub

        ' Releases what the document holds, as the engine's report does when its job ends.
        Public Sub Dispose() Implements IDisposable.Dispose
            _parametros.Clear()
            _datos = Nothing
        End Sub

        Private Shared Function EscribirPdf(ByVal lineas As List(Of String)) As Byte()
            Const porPagina As Integer = 60
            Dim objetos As New List(Of String)
            Dim paginas As New List(Of Integer)
            Dim totalPaginas = Math.Max(1, CInt(Math.Ceiling(lineas.Count / porPagina)))
            ' 1 catalog, 2 page tree, 3 font, then a page and its content for each page.
            For p = 0 To totalPaginas - 1
                Dim contenido As New StringBuilder("BT /F1 8 Tf 10 TL 36 806 Td" & vbLf)
                For Each linea In lineas.Skip(p * porPagina).Take(porPagina)
                    contenido.Append("(" & linea.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                contenido.Append("ET")
                paginas.Add(4 + p * 2)
                objetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + p * 2) & " 0 R >>")
                objetos.Add("<< /Length " & contenido.Length & " >>" & vbLf & "stream" & vbLf & contenido.ToString() & vbLf & "endstream")
            Next
            objetos.Insert(0, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            objetos.Insert(0, "<< /Type /Pages /Kids [" & String.Join(" ", paginas.Select(Function(n) n & " 0 R")) & "] /Count " & totalPaginas & " >>")
            objetos.Insert(0, "<< /Type /Catalog /Pages 2 0 R >>")
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim posiciones As New List(Of Integer)
            For i = 0 To objetos.Count - 1
                posiciones.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each pos In posiciones
                pdf.Append(pos.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objetos.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            ' One byte per character (Latin-1, which WinAnsiEncoding matches for the letters used
            ' in Spanish), so lengths and offsets above count bytes.
            Return pdf.ToString().Select(Function(c) If(AscW(c) < 256, CByte(AscW(c)), CByte(63))).ToArray()
        End Function
    End Class

End Namespace
