Imports Xunit

Public Class ImporteYRedondeoTests

    ''' <summary>
    ''' The helper sets the amount and the currency "P", runs the conversion, and returns the text
    ''' it produces.
    ''' </summary>
    Private Shared Function EnLetras(ByVal importe As Decimal) As String
        Dim cla As New ValreVex.claseImporteAtexto
        cla.Clase_DblImporte = importe
        cla.Clase_StrMoneda = "P"
        cla.Clase_ConvierteImporteAtexto()
        Return cla.Clase_StrImporte
    End Function

    <Fact>
    Public Sub ImporteEnLetras()
        Assert.Equal("SIETE PESOS 00/100 M.N.", EnLetras(7D))
        Assert.Equal("QUINCE PESOS 05/100 M.N.", EnLetras(15.05D))
        ' Twenty-one shortens to VEINTIUN before PESOS. A round 100 is CIEN, while 101 is CIENTO
        ' UN.
        Assert.Equal("VEINTIUN PESOS 00/100 M.N.", EnLetras(21D))
        Assert.Equal("CUARENTA Y OCHO PESOS 99/100 M.N.", EnLetras(48.99D))
        Assert.Equal("CIEN PESOS 00/100 M.N.", EnLetras(100D))
        Assert.Equal("CIENTO UN PESOS 00/100 M.N.", EnLetras(101D))
        Assert.Equal("QUINIENTOS DIEZ PESOS 00/100 M.N.", EnLetras(510D))
        Assert.Equal("MIL CIENTO SESENTA PESOS 50/100 M.N.", EnLetras(1160.5D))
        Assert.Equal("CIEN MIL DOSCIENTOS PESOS 00/100 M.N.", EnLetras(100200D))
        ' One million takes "DE PESOS", but 2021003.10 is followed by a plain "PESOS".
        Assert.Equal("UN MILLON DE PESOS 00/100 M.N.", EnLetras(1000000D))
        Assert.Equal("DOS MILLONES VEINTIUN MIL TRES PESOS 10/100 M.N.", EnLetras(2021003.1D))
    End Sub

    <Fact>
    Public Sub RedondeoComercialEnElPuntoMedio()
        Dim cla As New ValreVex.claseRedondeo
        ' Midpoints round away from zero. For example, 2.345 becomes 2.35, -2.345 becomes -2.35,
        ' and 1160.005 becomes 1160.01, while 2.344 rounds down.
        Assert.Equal(2.35D, cla.Redondeo(2.345D, 2))
        Assert.Equal(2.34D, cla.Redondeo(2.344D, 2))
        Assert.Equal(-2.35D, cla.Redondeo(-2.345D, 2))
        Assert.Equal(1160.01D, cla.Redondeo(1160.005D, 2))
    End Sub

End Class
