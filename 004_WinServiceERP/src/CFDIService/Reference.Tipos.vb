' Holds the XML-serializable data types and the asynchronous-completion types used by a SOAP
' web-service client. AddendaFE and CompositeType are plain holders. Their attributes tell
' XmlSerializer which element names, namespaces and null handling to use when they travel in
' requests and replies. Each CompletedEventArgs class wraps the object array produced by one
' asynchronous operation and exposes its first element, typed, through Result. The matching
' delegate is the handler signature that receives those arguments. Result rethrows a failure or
' cancellation, so handlers should check Error and Cancelled before reading it.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace CFDIService
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class AddendaFE
        
        ''' <summary>
        ''' Backing store for adjunto. Like every String field here, it starts as Nothing, which
        ''' serializes as a nil element rather than being left out.
        ''' </summary>
        Private adjuntoField As String
        
        Private asuntoField As String
        
        Private conceptoCreditoFiscalField As String
        
        ''' <summary>
        ''' The doubled suffix exists because the property itself is named correosField. The XML
        ''' element is therefore correosField, not correos.
        ''' </summary>
        Private correosFieldField As String
        
        ''' <summary>
        ''' Boolean fields default to False. None of them has a Specified companion, so False is
        ''' sent whenever the caller leaves them unset.
        ''' </summary>
        Private crearCBBFieldField As Boolean
        
        Private crearPDFFieldField As Boolean
        
        Private enviarCorreoFieldField As Boolean
        
        ''' <summary>
        ''' Holds an ordinary Boolean value under the element name enviarCorreoFieldSpecified. It is
        ''' not XmlSerializer's presence flag for enviarCorreoField.
        ''' </summary>
        Private enviarCorreoFieldSpecified1Field As Boolean
        
        Private etiquetaDePlantillaField As String
        
        Private fechaDeVencimientoField As String
        
        Private hashFieldField As String
        
        Private huespedesCreditoFiscalField As String
        
        Private idArchivoField As String
        
        Private identificadorField As String
        
        Private importeCreditoFiscalField As String
        
        Private informacionExtraFieldField As String
        
        Private ishField As String
        
        Private ivaExentoField As String
        
        Private mensajeField As String
        
        Private noComprobanteFieldField As String
        
        Private observacion1Field As String
        
        Private observacion2Field As String
        
        Private observacion3Field As String
        
        Private propinasHotelField As String
        
        Private referenciaField As String
        
        Private tipoDeComprobanteFieldField As String
        
        Private totalLetraHotelField As String
        
        Private totalPagarHotelField As String
        
        Private urlCBBFieldField As String
        
        Private urlPDFFieldField As String
        
        Private versionFieldField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property adjunto() As String
            Get
                ' IsNullable:=true makes a Nothing value go out as an empty element marked
                ' xsi:nil="true" instead of being omitted. A nil element read back becomes Nothing
                ' again. The same holds for every String property with this attribute.
                Return Me.adjuntoField
            End Get
            Set
                Me.adjuntoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property asunto() As String
            Get
                Return Me.asuntoField
            End Get
            Set
                Me.asuntoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property conceptoCreditoFiscal() As String
            Get
                Return Me.conceptoCreditoFiscalField
            End Get
            Set
                Me.conceptoCreditoFiscalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property correosField() As String
            Get
                Return Me.correosFieldField
            End Get
            Set
                Me.correosFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property crearCBBField() As Boolean
            Get
                ' A Boolean with neither IsNullable nor a companion Specified member is always
                ' written. Leaving it untouched sends False rather than leaving the element out.
                Return Me.crearCBBFieldField
            End Get
            Set
                Me.crearCBBFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property crearPDFField() As Boolean
            Get
                Return Me.crearPDFFieldField
            End Get
            Set
                Me.crearPDFFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property enviarCorreoField() As Boolean
            Get
                ' XmlSerializer would only skip this element if a member named exactly
                ' enviarCorreoFieldSpecified existed. The companion below carries a 1 suffix, so
                ' this value is always serialized.
                Return Me.enviarCorreoFieldField
            End Get
            Set
                Me.enviarCorreoFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("enviarCorreoFieldSpecified")>  _
        Public Property enviarCorreoFieldSpecified1() As Boolean
            Get
                ' The element name restores the wire name enviarCorreoFieldSpecified. The member
                ' name ends in 1, so XmlSerializer does not treat it as the presence flag of
                ' enviarCorreoField. Both Booleans travel as two independent elements.
                Return Me.enviarCorreoFieldSpecified1Field
            End Get
            Set
                Me.enviarCorreoFieldSpecified1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property etiquetaDePlantilla() As String
            Get
                Return Me.etiquetaDePlantillaField
            End Get
            Set
                Me.etiquetaDePlantillaField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fechaDeVencimiento() As String
            Get
                ' Kept as text, so no date parsing or culture conversion happens during
                ' serialization. The string goes out exactly as assigned.
                Return Me.fechaDeVencimientoField
            End Get
            Set
                Me.fechaDeVencimientoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property hashField() As String
            Get
                Return Me.hashFieldField
            End Get
            Set
                Me.hashFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property huespedesCreditoFiscal() As String
            Get
                Return Me.huespedesCreditoFiscalField
            End Get
            Set
                Me.huespedesCreditoFiscalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property idArchivo() As String
            Get
                Return Me.idArchivoField
            End Get
            Set
                Me.idArchivoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property identificador() As String
            Get
                Return Me.identificadorField
            End Get
            Set
                Me.identificadorField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property importeCreditoFiscal() As String
            Get
                ' Amounts in this class are Strings, so no numeric validation or rounding happens
                ' here. For example, "1500.50" is sent character for character. The same applies
                ' to ish, ivaExento, propinasHotel and totalPagarHotel.
                Return Me.importeCreditoFiscalField
            End Get
            Set
                Me.importeCreditoFiscalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property informacionExtraField() As String
            Get
                Return Me.informacionExtraFieldField
            End Get
            Set
                Me.informacionExtraFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ish() As String
            Get
                Return Me.ishField
            End Get
            Set
                Me.ishField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ivaExento() As String
            Get
                Return Me.ivaExentoField
            End Get
            Set
                Me.ivaExentoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property mensaje() As String
            Get
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noComprobanteField() As String
            Get
                ' The wire element is noComprobanteField, matching the property name with its
                ' suffix. Renaming the property would rename the element the service expects.
                Return Me.noComprobanteFieldField
            End Get
            Set
                Me.noComprobanteFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property observacion1() As String
            Get
                Return Me.observacion1Field
            End Get
            Set
                Me.observacion1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property observacion2() As String
            Get
                Return Me.observacion2Field
            End Get
            Set
                Me.observacion2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property observacion3() As String
            Get
                Return Me.observacion3Field
            End Get
            Set
                Me.observacion3Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property propinasHotel() As String
            Get
                Return Me.propinasHotelField
            End Get
            Set
                Me.propinasHotelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property referencia() As String
            Get
                Return Me.referenciaField
            End Get
            Set
                Me.referenciaField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tipoDeComprobanteField() As String
            Get
                Return Me.tipoDeComprobanteFieldField
            End Get
            Set
                Me.tipoDeComprobanteFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property totalLetraHotel() As String
            Get
                Return Me.totalLetraHotelField
            End Get
            Set
                Me.totalLetraHotelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property totalPagarHotel() As String
            Get
                ' Like the other hotel amounts, this passes through untouched, so its consistency
                ' with totalLetraHotel is not checked here.
                Return Me.totalPagarHotelField
            End Get
            Set
                Me.totalPagarHotelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property urlCBBField() As String
            Get
                ' The Field suffix is part of the element name. CFDIService1.AddendaFE reads the
                ' same urlCBBField, urlPDFField and versionField names, so renaming any of these
                ' breaks binding on both paths.
                Return Me.urlCBBFieldField
            End Get
            Set
                Me.urlCBBFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property urlPDFField() As String
            Get
                Return Me.urlPDFFieldField
            End Get
            Set
                Me.urlPDFFieldField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property versionField() As String
            Get
                ' Part of the same data-contract namespace as the class attribute, which
                ' CFDIService1.AddendaFE declares too. Elements outside that namespace would not
                ' bind to this member.
                Return Me.versionFieldField
            End Get
            Set
                Me.versionFieldField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCFService")>  _
    Public Class CompositeType
        
        ''' <summary>
        ''' Value sent for BoolValue, but only when the flag below is True.
        ''' </summary>
        Private boolValueField As Boolean
        
        ''' <summary>
        ''' XmlSerializer's presence flag for BoolValue, found by the BoolValue plus Specified
        ''' naming convention.
        ''' </summary>
        Private boolValueFieldSpecified As Boolean
        
        Private stringValueField As String
        
        '''<remarks/>
        Public Property BoolValue() As Boolean
            Get
                ' Setting BoolValue alone is not enough to send it. With BoolValue=True and
                ' BoolValueSpecified=False, no BoolValue element is written and the service sees
                ' its own default.
                Return Me.boolValueField
            End Get
            Set
                Me.boolValueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property BoolValueSpecified() As Boolean
            Get
                ' XmlIgnore keeps the flag itself off the wire. When a reply is read,
                ' XmlSerializer sets it to True if a BoolValue element was present, so False
                ' afterwards means the element was absent.
                Return Me.boolValueFieldSpecified
            End Get
            Set
                Me.boolValueFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property StringValue() As String
            Get
                ' A Nothing value is sent as a nil StringValue element, and a nil element reads
                ' back as Nothing.
                Return Me.stringValueField
            End Get
            Set
                Me.stringValueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class guardarDocumentoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Return values of the finished call, in order. Index 0 is the operation's result, and
        ''' this class reads only that slot.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly creates these arguments. The exception and
        ''' cancelled values passed to the base become the Error and Cancelled properties the
        ''' handler sees.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled. The array is read only after a
                ' successful completion.
                Me.RaiseExceptionIfNecessary
                ' With Option Strict Off, CType converts at run time. A Nothing in slot 0 yields
                ' Nothing, while an object of another type raises InvalidCastException.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GenerarComprobanteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same role as in guardarDocumentoCompletedEventArgs. Slot 0 is expected to hold a
        ''' Respuesta.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is stored as given, so it is not copied at this point.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Respuesta
            Get
                ' A failed or cancelled GenerarComprobante call surfaces here as an exception, not
                ' as a Nothing result.
                Me.RaiseExceptionIfNecessary
                ' The cast expects a Respuesta in slot 0. Nothing passes through as Nothing.
                Return CType(Me.results(0),Respuesta)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelarComprobanteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept exactly as passed in, and Result reads from it later.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Respuesta
            Get
                ' Rethrows a failure or cancellation of CancelarComprobante before the array is
                ' touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Respuesta)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GenerarPDFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Respuesta
            Get
                ' Same order of checks as the other Result properties: a stored error or
                ' cancellation is thrown before slot 0 is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Respuesta)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDataUsingDataContractCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Slot 0 is expected to hold a CompositeType, the type whose BoolValueSpecified flag
            ' then tells whether BoolValue came back.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CompositeType
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast yields a CompositeType instance. Its BoolValueSpecified flag then shows
                ' whether the reply carried BoolValue.
                Return CType(Me.results(0),CompositeType)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarEstatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Result later reads this array for ConsultarEstatus.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Respuesta
            Get
                Me.RaiseExceptionIfNecessary
                ' For ConsultarEstatus, reading Result after an error or cancellation throws
                ' rather than returning a stale or empty Respuesta.
                Return CType(Me.results(0),Respuesta)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub guardarDocumentoCompletedEventHandler(ByVal sender As Object, ByVal e As guardarDocumentoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub GenerarComprobanteCompletedEventHandler(ByVal sender As Object, ByVal e As GenerarComprobanteCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub CancelarComprobanteCompletedEventHandler(ByVal sender As Object, ByVal e As CancelarComprobanteCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub GenerarPDFCompletedEventHandler(ByVal sender As Object, ByVal e As GenerarPDFCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub GetDataUsingDataContractCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataUsingDataContractCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub ConsultarEstatusCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarEstatusCompletedEventArgs)
    
End Namespace
