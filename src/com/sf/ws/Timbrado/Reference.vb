Namespace com.sf.ws.Timbrado
    
    ''' <summary>
    ''' One certification result for a single CFDI. This class is generated from the service
    ''' reference, so hand edits are lost when the reference is updated.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com/xsd")>  _
    Public Class CFDIResultadoCertificacion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The class's own code changes this field only through the cadenaOriginal setter, so every
        ''' change raises PropertyChanged. Code in this class that assigned the field directly would
        ''' skip the notification.
        ''' </summary>
        Private cadenaOriginalField As String
        
        ''' <summary>
        ''' This field starts as Nothing. It stays Nothing when the response has no certificadoSAT
        ''' element or has a nil one, so callers must test it before use.
        ''' </summary>
        Private certificadoSATField As String
        
        ''' <summary>
        ''' The property hands out this array by reference, in both directions. Changing bytes
        ''' inside the returned array changes this object's data without calling the setter, so no
        ''' PropertyChanged event is raised.
        ''' </summary>
        Private cfdiTimbradoField() As Byte
        
        ''' <summary>
        ''' This field is Nullable(Of Date), so a missing or nil fechaTimbrado reads back as Nothing
        ''' rather than Date.MinValue. Callers must check HasValue, or fechaTimbradoSpecified,
        ''' before reading Value.
        ''' </summary>
        Private fechaTimbradoField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' This follows the XmlSerializer "Specified" pattern. When reading, it is true only if
        ''' fechaTimbrado was present. When writing, fechaTimbrado is emitted only while it is true.
        ''' </summary>
        Private fechaTimbradoFieldSpecified As Boolean
        
        ''' <summary>
        ''' This field holds the mensaje text exactly as received. No code here trims, checks or
        ''' localizes it.
        ''' </summary>
        Private mensajeField As String
        
        ''' <summary>
        ''' Like cfdiTimbradoField, this array is stored and returned by reference with no copy
        ''' made.
        ''' </summary>
        Private qrCodeField() As Byte
        
        Private selloSATField As String
        
        ''' <summary>
        ''' As a value type this field defaults to 0, both on a new instance and after deserializing
        ''' a response that has no status element.
        ''' </summary>
        Private statusField As Integer
        
        ''' <summary>
        ''' This flag defaults to False. A CFDIResultadoCertificacion built in code therefore
        ''' serializes without a status element until statusSpecified is set to True, even if status
        ''' holds a non-zero value.
        ''' </summary>
        Private statusFieldSpecified As Boolean
        
        Private uuidField As String
        
        Private versionTFDField As String
        
        ''' <summary>
        ''' Handlers run synchronously on the thread that called a setter. Deserialization goes
        ''' through the setters, so a handler attached to an instance that is then filled by the
        ''' serializer sees one event per element read.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The Order values fix the element sequence the service expects. XmlSerializer requires
        ''' Order on every element member once any member uses it, so a new property also needs one.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=0)>  _
        Public Property cadenaOriginal() As String
            Get
                ' The getter returns the stored reference directly. With IsNullable on the
                ' element, a nil element and a missing one both leave this as Nothing.
                Return Me.cadenaOriginalField
            End Get
            Set
                Me.cadenaOriginalField = value
                ' The notification comes after the assignment. Handlers that read the property
                ' inside the event therefore see the new value, not the old one.
                Me.RaisePropertyChanged("cadenaOriginal")
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable:=true means that when this object is serialized, a Nothing value is written
        ''' as an element marked nil instead of being left out. The position is still fixed by Order
        ''' 1.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=1)>  _
        Public Property certificadoSAT() As String
            Get
                ' The getter returns the stored string as is, with no trimming or validation.
                Return Me.certificadoSATField
            End Get
            Set
                ' The setter accepts any string, including Nothing and an empty string, and it
                ' raises the event even when the value has not changed.
                Me.certificadoSATField = value
                Me.RaisePropertyChanged("certificadoSAT")
            End Set
        End Property
        
        ''' <summary>
        ''' The XML carries this as base64 text and the serializer decodes it to raw bytes. A nil
        ''' element leaves it as Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true, Order:=2)>  _
        Public Property cfdiTimbrado() As Byte()
            Get
                ' The getter returns the same array instance that is stored, so two callers share
                ' one buffer.
                Return Me.cfdiTimbradoField
            End Get
            Set
                ' The setter stores the caller's array without copying it. The caller and this
                ' object then share it, and later changes made through either reference affect
                ' both.
                Me.cfdiTimbradoField = value
                Me.RaisePropertyChanged("cfdiTimbrado")
            End Set
        End Property
        
        ''' <summary>
        ''' The property combines Nullable(Of Date) with a separate Specified flag. For example,
        ''' after fechaTimbrado = Nothing and fechaTimbradoSpecified = False, the element is left
        ''' out entirely when written.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=3)>  _
        Public Property fechaTimbrado() As System.Nullable(Of Date)
            Get
                ' Returning the Nullable wrapper keeps "no date" apart from any real date, so no
                ' sentinel value is needed.
                Return Me.fechaTimbradoField
            End Get
            Set
                ' Assigning a date here does not set fechaTimbradoSpecified. Code that builds this
                ' object for serialization must set both, or the date will not be written.
                Me.fechaTimbradoField = value
                Me.RaisePropertyChanged("fechaTimbrado")
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML; it only records whether the element was
        ''' present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property fechaTimbradoSpecified() As Boolean
            Get
                ' The getter only reports the stored flag. It is not derived from whether
                ' fechaTimbrado currently has a value.
                Return Me.fechaTimbradoFieldSpecified
            End Get
            Set
                ' The setter changes only the flag and leaves fechaTimbrado as it is, so the two
                ' can disagree. An example is Specified = True while the date is Nothing.
                Me.fechaTimbradoFieldSpecified = value
                Me.RaisePropertyChanged("fechaTimbradoSpecified")
            End Set
        End Property
        
        ''' <summary>
        ''' mensaje sits at Order 4, between fechaTimbrado and qrCode. Moving it breaks the element
        ''' sequence the serializer matches against.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=4)>  _
        Public Property mensaje() As String
            Get
                ' The getter returns Nothing when the element is absent or nil.
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
                ' The string literal must match the property name exactly. Bindings that listen
                ' for "mensaje" rely on it.
                Me.RaisePropertyChanged("mensaje")
            End Set
        End Property
        
        ''' <summary>
        ''' Like cfdiTimbrado, qrCode travels as base64 text and is held here as decoded raw bytes.
        ''' No image format is checked.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true, Order:=5)>  _
        Public Property qrCode() As Byte()
            Get
                ' The getter returns the stored array reference with no copy.
                Return Me.qrCodeField
            End Get
            Set
                ' The setter stores the reference, so changes the caller makes afterwards are
                ' visible through qrCode.
                Me.qrCodeField = value
                Me.RaisePropertyChanged("qrCode")
            End Set
        End Property
        
        ''' <summary>
        ''' selloSAT is a plain string element at Order 6, and no validation is applied to it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=6)>  _
        Public Property selloSAT() As String
            Get
                Return Me.selloSATField
            End Get
            Set
                ' The setter raises "selloSAT" after storing the value, matching the other
                ' setters.
                Me.selloSATField = value
                Me.RaisePropertyChanged("selloSAT")
            End Set
        End Property
        
        ''' <summary>
        ''' status is a plain Integer, so a missing element reads as 0. Check statusSpecified before
        ''' treating 0 as a real code.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property status() As Integer
            Get
                ' The getter returns 0 both for a real status of 0 and for a missing element.
                ' statusSpecified is the only way to tell them apart.
                Return Me.statusField
            End Get
            Set
                ' Setting status alone does not make it serializable. statusSpecified has to be
                ' set to True as well.
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property
        
        ''' <summary>
        ''' Example: with status = 5 and statusSpecified = False, serializing writes no status
        ''' element, and reading that XML back yields status 0 with statusSpecified False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                ' The getter reports the flag exactly as the serializer or the caller last set it.
                Return Me.statusFieldSpecified
            End Get
            Set
                ' The setter does not touch status. The flag and the value are independent fields.
                Me.statusFieldSpecified = value
                Me.RaisePropertyChanged("statusSpecified")
            End Set
        End Property
        
        ''' <summary>
        ''' uuid is stored as text with no format check. Any string the service sends, including an
        ''' empty one, passes through unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=8)>  _
        Public Property uuid() As String
            Get
                ' The getter returns Nothing when the uuid element is absent or nil.
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
                Me.RaisePropertyChanged("uuid")
            End Set
        End Property
        
        ''' <summary>
        ''' versionTFD is the last element, at Order 9. A new element for this type would need Order
        ''' 10 or higher to keep the existing sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=9)>  _
        Public Property versionTFD() As String
            Get
                ' The getter returns the stored text unchanged.
                Return Me.versionTFDField
            End Get
            Set
                Me.versionTFDField = value
                Me.RaisePropertyChanged("versionTFD")
            End Set
        End Property
        
        ''' <summary>
        ''' This runs on every setter call, including during deserialization and when the value is
        ''' unchanged. RaiseEvent does nothing when no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' A new PropertyChangedEventArgs is created on every call, with Me as the sender.
            ' Handlers can therefore tell which instance changed when they are shared across
            ' several results.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' This is the response envelope for a certification request. It holds the overall mensaje and
    ''' status, plus one CFDIResultadoCertificacion per submitted CFDI in resultados.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com/xsd")>  _
    Public Class CFDICertificacion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The envelope's mensaje is separate from the mensaje of each item in resultados. Each can
        ''' be set while the other is Nothing.
        ''' </summary>
        Private mensajeField As String
        
        ''' <summary>
        ''' The array element type is CFDIResultadoCertificacion. Each item raises its own
        ''' PropertyChanged events, and this envelope does not forward them.
        ''' </summary>
        Private resultadosField() As CFDIResultadoCertificacion
        
        Private statusField As Integer
        
        Private statusFieldSpecified As Boolean
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The envelope's mensaje comes first, at Order 0, before the repeated resultados elements
        ''' and status.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=0)>  _
        Public Property mensaje() As String
            Get
                ' The getter returns Nothing when the response carries no mensaje or a nil one.
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
                Me.RaisePropertyChanged("mensaje")
            End Set
        End Property
        
        ''' <summary>
        ''' The array is written as repeated "resultados" elements with no wrapping element, so each
        ''' item is a direct child of this type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("resultados", IsNullable:=true, Order:=1)>  _
        Public Property resultados() As CFDIResultadoCertificacion()
            Get
                ' The getter returns the stored array itself. Replacing an item by index changes
                ' the envelope without raising PropertyChanged, because only assigning the whole
                ' array goes through the setter.
                Return Me.resultadosField
            End Get
            Set
                ' Assigning a new array raises "resultados" once, no matter how many items it
                ' holds.
                Me.resultadosField = value
                Me.RaisePropertyChanged("resultados")
            End Set
        End Property
        
        ''' <summary>
        ''' The same rule as in the per-result type applies here: read status only when
        ''' statusSpecified is true, since absence also yields 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property status() As Integer
            Get
                ' The envelope status is read and written independently of the status inside each
                ' result.
                Return Me.statusField
            End Get
            Set
                ' As in the per-result type, status is written only while statusSpecified is True.
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML. It defaults to False on a new instance.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                Return Me.statusFieldSpecified
            End Get
            Set
                ' Changing the flag raises "statusSpecified" but leaves status as it is.
                Me.statusFieldSpecified = value
                Me.RaisePropertyChanged("statusSpecified")
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' This event belongs to the envelope alone. A handler attached here is not told when a
            ' property of an item inside resultados changes.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' This is the outcome of cancelling one UUID. statusUUID is a string kept apart from the
    ''' integer status, and both arrive from the service as-is.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com/xsd")>  _
    Public Class CFDIResultadoCancelacion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' This field holds the mensaje for one UUID's cancellation, separate from the envelope's
        ''' mensaje in CFDICancelacion.
        ''' </summary>
        Private mensajeField As String
        
        ''' <summary>
        ''' This field defaults to 0, which is indistinguishable from a real code of 0 unless
        ''' statusFieldSpecified is checked.
        ''' </summary>
        Private statusField As Integer
        
        Private statusFieldSpecified As Boolean
        
        ''' <summary>
        ''' statusUUID is text. Code comparing it must use string comparison, and it may be Nothing
        ''' while status holds a value, or the other way around.
        ''' </summary>
        Private statusUUIDField As String
        
        ''' <summary>
        ''' This uuid is the identifier the result refers to, stored as the service sends it.
        ''' </summary>
        Private uuidField As String
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' mensaje is at Order 0 here, ahead of status. The order of this type differs from
        ''' CFDIResultadoCertificacion, so the two types cannot share one element layout.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=0)>  _
        Public Property mensaje() As String
            Get
                ' The getter returns Nothing when the element is missing or nil.
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
                Me.RaisePropertyChanged("mensaje")
            End Set
        End Property
        
        ''' <summary>
        ''' This status has no IsNullable, so a nil value cannot be represented. Absence is only
        ''' visible through statusSpecified.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property status() As Integer
            Get
                ' The getter returns 0 when the element was absent, so statusSpecified must be
                ' checked first.
                Return Me.statusField
            End Get
            Set
                ' A value set here is written only while statusSpecified is True.
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag out of the XML, and it defaults to False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                Return Me.statusFieldSpecified
            End Get
            Set
                Me.statusFieldSpecified = value
                Me.RaisePropertyChanged("statusSpecified")
            End Set
        End Property
        
        ''' <summary>
        ''' statusUUID is at Order 2, between the integer status and uuid. It can be nil, unlike
        ''' status.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=2)>  _
        Public Property statusUUID() As String
            Get
                Return Me.statusUUIDField
            End Get
            Set
                ' The setter stores any string, including Nothing, and notifies under the name
                ' "statusUUID".
                Me.statusUUIDField = value
                Me.RaisePropertyChanged("statusUUID")
            End Set
        End Property
        
        ''' <summary>
        ''' uuid is the last element of this type, at Order 3, unlike the certification result where
        ''' it comes later in a longer sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=3)>  _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set
                ' The setter applies no check that the value matches a uuid sent in the request.
                Me.uuidField = value
                Me.RaisePropertyChanged("uuid")
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The event args carry only the property name, not the old or new value. Handlers must
            ' read the property to learn the new value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' This is the response envelope for a cancellation request. It holds the overall mensaje and
    ''' status, plus one CFDIResultadoCancelacion per UUID in resultados.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com/xsd")>  _
    Public Class CFDICancelacion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The envelope's mensaje is independent of each CFDIResultadoCancelacion mensaje.
        ''' </summary>
        Private mensajeField As String
        
        ''' <summary>
        ''' The array items are separate notifying objects, and changes inside them are not raised
        ''' on this envelope.
        ''' </summary>
        Private resultadosField() As CFDIResultadoCancelacion
        
        Private statusField As Integer
        
        Private statusFieldSpecified As Boolean
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' mensaje comes first, at Order 0, matching the layout of the certification envelope.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true, Order:=0)>  _
        Public Property mensaje() As String
            Get
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
                Me.RaisePropertyChanged("mensaje")
            End Set
        End Property
        
        ''' <summary>
        ''' As in the certification envelope, the items are repeated "resultados" elements without a
        ''' wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("resultados", IsNullable:=true, Order:=1)>  _
        Public Property resultados() As CFDIResultadoCancelacion()
            Get
                ' The getter returns the stored array reference, so changes made in place bypass
                ' notification.
                Return Me.resultadosField
            End Get
            Set
                ' Assigning the array, not editing it, is what raises "resultados".
                Me.resultadosField = value
                Me.RaisePropertyChanged("resultados")
            End Set
        End Property
        
        ''' <summary>
        ''' The envelope status is written only while statusSpecified is True, and it reads as 0
        ''' when absent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property status() As Integer
            Get
                ' The getter returns 0 for both an absent status and a real 0.
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property
        
        ''' <summary>
        ''' The flag is held outside the XML and defaults to False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                Return Me.statusFieldSpecified
            End Get
            Set
                Me.statusFieldSpecified = value
                Me.RaisePropertyChanged("statusSpecified")
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The event fires only for assignments to this envelope's own properties.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarPorNotaCredito", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarPorNotaCreditoRequest
        
        ''' <summary>
        ''' Message body members are public fields, not properties, so assigning them raises no
        ''' notification. MessageBodyMember Order 0 puts usuario first inside the
        ''' cancelarPorNotaCredito wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        ''' <summary>
        ''' password is sent as ordinary element text in the message body. With IsNullable, a
        ''' Nothing value goes as a nil element instead of being left out.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' This operation takes a single uuid string, unlike cancelarRequest, which takes an array
        ''' of uuids.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public uuid As String
        
        ''' <summary>
        ''' The caller supplies raw bytes here, and the serializer base64-encodes them on send.
        ''' Supplying text that is already base64 would encode it a second time.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public derCertCSD() As Byte
        
        ''' <summary>
        ''' Like derCertCSD, derKeyCSD takes raw bytes that the serializer encodes as base64Binary.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=4),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public derKeyCSD() As Byte
        
        ''' <summary>
        ''' contrasenaCSD goes last, at Order 5, after the two byte members. Moving the Order values
        ''' changes the element sequence in the request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=5),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public contrasenaCSD As String
        
        ''' <summary>
        ''' The parameterless constructor leaves every field as Nothing. The serializer needs it to
        ''' create the type, so each field must be assigned before the request is sent.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarPorNotaCreditoResponse", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarPorNotaCreditoResponse
        
        ''' <summary>
        ''' The bracketed name escapes the Visual Basic keyword Return, so the field maps to an
        ''' element called "return". This response carries a CFDIResultadoCertificacion, not a
        ''' CFDICancelacion.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDIResultadoCertificacion
        
        ''' <summary>
        ''' The serializer uses this constructor to create the response before it fills [return].
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarViaCSDAlmacenado", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarViaCSDAlmacenadoRequest
        
        ''' <summary>
        ''' usuario is at Order 0, as in every request wrapper in this namespace.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        ''' <summary>
        ''' password is at Order 1, and a Nothing value is sent as nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' This request identifies the issuer by rfcEmisor and sends no certificate or key bytes,
        ''' unlike cancelarRequest.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public rfcEmisor As String
        
        ''' <summary>
        ''' Each array item becomes its own "uuids" element with no wrapping element. An empty array
        ''' writes no uuids elements at all.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute("uuids", IsNullable:=true)>  _
        Public uuids() As String
        
        ''' <summary>
        ''' The constructor leaves uuids as Nothing, so callers must assign an array.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarViaCSDAlmacenadoResponse", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarViaCSDAlmacenadoResponse
        
        ''' <summary>
        ''' The service returns a CFDICancelacion envelope here, with one result per UUID inside
        ''' resultados.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICancelacion
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelar", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarRequest
        
        ''' <summary>
        ''' usuario opens the cancelar wrapper, at Order 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' Here uuids sits at Order 2, before the certificate bytes. In
        ''' cancelarViaCSDAlmacenadoRequest the same member is at Order 3.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute("uuids", IsNullable:=true)>  _
        Public uuids() As String
        
        ''' <summary>
        ''' Raw certificate bytes, encoded to base64 by the serializer. cancelarBase64Request takes
        ''' the same data as a base64 string instead.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public derCertCSD() As Byte
        
        ''' <summary>
        ''' Raw key bytes, encoded to base64 by the serializer on send.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=4),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public derKeyCSD() As Byte
        
        ''' <summary>
        ''' contrasenaCSD is sent as plain element text at Order 5.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=5),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public contrasenaCSD As String
        
        ''' <summary>
        ''' New instances start with all members set to Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarResponse", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarResponse
        
        ''' <summary>
        ''' The escaped [return] field receives the CFDICancelacion envelope. Its per-UUID outcomes
        ''' are in resultados.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICancelacion
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="enviarSolicitudCancelacion", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class enviarSolicitudCancelacionRequest
        
        ''' <summary>
        ''' usuario is at Order 0 in the enviarSolicitudCancelacion wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        ''' <summary>
        ''' password is at Order 1, and Nothing goes as nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' solicitudCancelacion is the only payload here. The caller passes raw bytes, and the
        ''' serializer base64-encodes them.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public solicitudCancelacion() As Byte
        
        ''' <summary>
        ''' The constructor leaves solicitudCancelacion as Nothing until the caller assigns it.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="enviarSolicitudCancelacionResponse", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class enviarSolicitudCancelacionResponse
        
        ''' <summary>
        ''' The result comes back in the same CFDICancelacion envelope that the other cancellation
        ''' operations use.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICancelacion
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="timbrarBase64", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class timbrarBase64Request
        
        ''' <summary>
        ''' usuario is at Order 0 in the timbrarBase64 wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' cfdiBase64 is a String, so the serializer writes it as given and encodes nothing. The
        ''' caller must put base64 text here itself, unlike timbrarRequest.cfdi, which takes bytes.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public cfdiBase64 As String
        
        ''' <summary>
        ''' zip is a Boolean with no IsNullable and no Specified flag, so it is always written. An
        ''' unset field is sent as False.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3)>  _
        Public zip As Boolean
        
        ''' <summary>
        ''' The constructor leaves zip as False and the strings as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="timbrarBase64Response", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class timbrarBase64Response
        
        ''' <summary>
        ''' The service returns a CFDICertificacion envelope, with per-CFDI results in resultados.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICertificacion
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="timbrar", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class timbrarRequest
        
        ''' <summary>
        ''' usuario is at Order 0 in the timbrar wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' cfdi takes raw bytes, which the serializer base64-encodes. Passing bytes that are
        ''' already base64 text would double-encode them.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public cfdi() As Byte
        
        ''' <summary>
        ''' As in timbrarBase64Request, zip is always sent and defaults to False.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3)>  _
        Public zip As Boolean
        
        ''' <summary>
        ''' All reference members start as Nothing after construction.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="timbrarResponse", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class timbrarResponse
        
        ''' <summary>
        ''' The response [return] is the same CFDICertificacion type that timbrarBase64Response
        ''' uses.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICertificacion
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarBase64", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarBase64Request
        
        ''' <summary>
        ''' usuario is at Order 0 in the cancelarBase64 wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public usuario As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=1),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public password As String
        
        ''' <summary>
        ''' Each entry becomes its own repeated "uuids" element, with no wrapping element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=2),  _
         System.Xml.Serialization.XmlElementAttribute("uuids", IsNullable:=true)>  _
        Public uuids() As String
        
        ''' <summary>
        ''' This takes a String, so the caller must supply base64 text already encoded. The
        ''' serializer writes it unchanged, unlike cancelarRequest.derCertCSD.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=3),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public derCertCSDBase64 As String
        
        ''' <summary>
        ''' Like derCertCSDBase64, the key is passed as base64 text that the caller has already
        ''' encoded.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=4),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public derKeyCSDBase64 As String
        
        ''' <summary>
        ''' contrasenaCSD stays at Order 5, after the two base64 strings.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=5),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public contrasenaCSD As String
        
        ''' <summary>
        ''' The constructor leaves all members as Nothing, and each must be assigned before sending.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="cancelarBase64Response", WrapperNamespace:="http://timbrado.ws.cfdi.solucionfactible.com", IsWrapped:=true)>  _
    Partial Public Class cancelarBase64Response
        
        ''' <summary>
        ''' The cancellation outcome comes back in a CFDICancelacion, the same envelope that
        ''' cancelarResponse uses.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://timbrado.ws.cfdi.solucionfactible.com", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public [return] As CFDICancelacion
        
        ''' <summary>
        ''' The serializer needs this parameterless constructor to build the response before filling
        ''' [return].
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
End Namespace
