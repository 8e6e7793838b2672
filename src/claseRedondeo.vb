''' <summary>
''' Commercial rounding as invoices use it: a midpoint goes away from zero, so 2.345 gives 2.35
''' and -2.345 gives -2.35, where Math.Round alone would round half to even.
''' </summary>
Public Class claseRedondeo

    Public Function Redondeo(ByVal valor As Decimal, ByVal decimales As Integer) As Decimal
        Return Math.Round(valor, decimales, MidpointRounding.AwayFromZero)
    End Function

End Class
