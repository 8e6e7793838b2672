''' <summary>
''' Writes an amount in Spanish words, upper case, as invoices print it for pesos:
''' 1160.50 gives "MIL CIENTO SESENTA PESOS 50/100 M.N.". Set Clase_DblImporte and
''' Clase_StrMoneda, call Clase_ConvierteImporteAtexto and read Clase_StrImporte.
''' </summary>
Public Class claseImporteAtexto

    Public Clase_DblImporte As Decimal
    Public Clase_StrImporte As String
    Public Clase_StrMoneda As String

    ''' <summary>
    ''' Values 0 to 29 come straight from this table because Spanish writes them as single words.
    ''' Index 0 is empty so a zero part adds nothing, and UN and VEINTIUN are the short forms used
    ''' before PESOS or MIL.
    ''' </summary>
    Private Shared ReadOnly Unidades() As String = {"", "UN", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE",
        "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE",
        "VEINTE", "VEINTIUN", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
    ''' <summary>
    ''' Indices 0 to 2 are never read, since Centenar takes any remainder under 30 from Unidades.
    ''' </summary>
    Private Shared ReadOnly Decenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
    Private Shared ReadOnly Centenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

    Public Sub Clase_ConvierteImporteAtexto()
        ' The sign is dropped and cents are rounded first: -0.999 becomes 1.00 and gives "UN PESO
        ' 00/100 M.N.".
        Dim importe As Decimal = Math.Round(Math.Abs(Clase_DblImporte), 2, MidpointRounding.AwayFromZero)
        Dim enteros As Long = CLng(Math.Floor(importe))
        Dim centavos As Integer = CInt((importe - enteros) * 100)
        Dim letras As String
        If enteros = 0 Then
            letras = "CERO PESOS"
        ElseIf enteros = 1 Then
            letras = "UN PESO"
        ElseIf enteros Mod 1000000 = 0 Then
            ' Whole millions take "DE": "UN MILLON DE PESOS".
            letras = EnLetras(enteros) & " DE PESOS"
        Else
            letras = EnLetras(enteros) & " PESOS"
        End If
        Clase_StrImporte = letras & " " & centavos.ToString("00") & "/100 M.N."
    End Sub

    Private Shared Function EnLetras(ByVal numero As Long) As String
        ' Splits the number into millions, thousands and the last three digits, and the millions
        ' part recurses. 1250300 gives "UN MILLON", "DOSCIENTOS CINCUENTA MIL" and "TRESCIENTOS",
        ' joined with spaces.
        Dim millones As Long = numero \ 1000000
        Dim miles As Long = (numero \ 1000) Mod 1000
        Dim resto As Long = numero Mod 1000
        Dim partes As New List(Of String)
        If millones = 1 Then
            partes.Add("UN MILLON")
        ElseIf millones > 1 Then
            partes.Add(EnLetras(millones) & " MILLONES")
        End If
        If miles = 1 Then
            partes.Add("MIL")
        ElseIf miles > 1 Then
            partes.Add(Centenar(CInt(miles)) & " MIL")
        End If
        If resto > 0 Then partes.Add(Centenar(CInt(resto)))
        Return String.Join(" ", partes)
    End Function

    Private Shared Function Centenar(ByVal numero As Integer) As String
        ' Only exactly 100 is CIEN; 115 takes CIENTO and gives "CIENTO QUINCE".
        If numero = 100 Then Return "CIEN"
        Dim texto As String = Centenas(numero \ 100)
        Dim decena As Integer = numero Mod 100
        Dim resto As String
        If decena < 30 Then
            resto = Unidades(decena)
        ElseIf decena Mod 10 = 0 Then
            resto = Decenas(decena \ 10)
        Else
            resto = Decenas(decena \ 10) & " Y " & Unidades(decena Mod 10)
        End If
        ' Trim drops the space left when one half is empty, as for 300 or 45.
        Return (texto & " " & resto).Trim()
    End Function

End Class
