' The host's part of invoicing a ticket, as a web page would do it: the customer's e-mail, name,
' RFC and ticket number in, the caller's address and the working folder alongside.
'   Example <correo> <nombre> <rfc> <ticket>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Example <correo> <nombre> <rfc> <ticket>")
            Return 2
        End If
        Dim facturacion As New ValreVex.Facturacion()
        Dim respuesta = facturacion.Factura(args(0), args(1), args(2), args(3), "127.0.0.1", Environment.CurrentDirectory)
        Console.WriteLine("Status:  " & respuesta.Status)
        Console.WriteLine("Serie:   " & respuesta.Serie)
        Console.WriteLine("Folio:   " & respuesta.Folio)
        Console.WriteLine("UUID:    " & respuesta.UUID)
        Console.WriteLine("Mensaje: " & respuesta.opcion)
        If respuesta.Status = "200" Then Console.WriteLine("QR:      " & facturacion.Crear_QRstring())
        Return If(respuesta.Status = "200" OrElse respuesta.Status = "201", 0, 1)
    End Function

End Module
