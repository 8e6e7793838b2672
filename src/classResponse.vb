''' <summary>
''' Holds eleven string values as read/write properties, each a plain pass-through to its own
''' private field with no validation, conversion or side effects. Nothing ties the properties
''' together or requires an order of assignment, so a caller fills the ones it needs and reads them
''' back. Any property never assigned reads back as Nothing, not an empty string.
''' </summary>
Public Class classResponse

    'Propiedades
    Private _folio As String
    ''' <summary>
    ''' The setter stores the value exactly as given, without trimming, so surrounding whitespace
    ''' and Nothing pass through unchanged.
    ''' </summary>
    Public Property Folio() As String
        Get
            Return _folio
        End Get
        Set(ByVal value As String)
            _folio = value
        End Set
    End Property

    Private _serie As String
    Public Property Serie() As String
        Get
            Return _serie
        End Get
        Set(ByVal value As String)
            _serie = value
        End Set
    End Property

    Private _uuid As String
    Public Property UUID() As String
        Get
            Return _uuid
        End Get
        Set(ByVal value As String)
            _uuid = value
        End Set
    End Property

    Private _status As String
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    Private _msg As String
    Public Property Msg() As String
        Get
            Return _msg
        End Get
        Set(ByVal value As String)
            _msg = value
        End Set
    End Property

    Private _ticket As String
    Public Property Ticket() As String
        Get
            Return _ticket
        End Get
        Set(ByVal value As String)
            _ticket = value
        End Set
    End Property

    Private _rfc As String
    Public Property Rfc() As String
        Get
            Return _rfc
        End Get
        Set(ByVal value As String)
            _rfc = value
        End Set
    End Property

    Private _nombre As String
    Public Property Nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property

    Private _correo As String
    Public Property Correo() As String
        Get
            Return _correo
        End Get
        Set(ByVal value As String)
            _correo = value
        End Set
    End Property

    Private _produccion As String
    ''' <summary>
    ''' Produccion holds text, not a flag: whatever string is assigned is kept as is, so any test of
    ''' its value happens in the caller.
    ''' </summary>
    Public Property Produccion() As String
        Get
            Return _produccion
        End Get
        Set(ByVal value As String)
            _produccion = value
        End Set
    End Property

    Private _opcion As String
    ''' <summary>
    ''' The name opcion is lower-case unlike the others, but VB name lookup ignores case, so callers
    ''' may write it either way.
    ''' </summary>
    Public Property opcion() As String
        Get
            Return _opcion
        End Get
        Set(ByVal value As String)
            _opcion = value
        End Set
    End Property
End Class
