' Wraps a SOAP web service in one client class, Service1. Each synchronous method sends its
' arguments through SoapHttpClientProtocol.Invoke and casts the first reply element to its return
' type. Each paired Async method queues the same call through InvokeAsync and, when it finishes,
' raises a matching Completed event. The endpoint comes from application settings at construction.
' Url and UseDefaultCredentials share a flag, so default credentials are switched on automatically
' for a localhost endpoint and off again when Url moves to a remote host, unless a caller set
' them. Respuesta holds the XML-serialized reply of the comprobante, cancel, PDF and status
' operations.
Option Strict On
Option Explicit On


Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace CFDIService
    
    ''' <summary>
    ''' All six operations follow one pattern: a blocking method, an Async overload that forwards
    ''' Nothing as userState, an Async overload that creates its completion callback on first use,
    ''' and a private handler that turns InvokeCompletedEventArgs into the operation's own event
    ''' args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IService1", [Namespace]:="http://tempuri.org/")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each callback field starts as Nothing and is filled on the first Async call of its
        ''' operation. After that, the same delegate instance serves every later call of that
        ''' operation.
        ''' </summary>
        Private guardarDocumentoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GenerarComprobanteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelarComprobanteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GenerarPDFOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDataUsingDataContractOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials count as chosen, either because UseDefaultCredentials was assigned
        ''' or because the constructor's endpoint was not local. While it is False, moving Url from
        ''' a local address to a remote one turns default credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The client's own header, filled by SOAPHeaderHelper.AddHeaders.
        ''' </summary>
        Public WincHeaders As WincHeaders
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowed Url property below, not straight to the
            ' base class, so the local-endpoint credential check runs here as well.
            Me.Url = My.MySettings.Default.WinServiceERP_CFDIService_Service1
            ' A localhost endpoint on port 1024 or higher gets default credentials without
            ' counting as an explicit choice, so a later switch to a remote Url can still revoke
            ' them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other endpoint marks credentials as chosen, so later Url changes never alter
                ' UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can also reset default credentials;
        ''' the getter returns the base value unchanged.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, credentials were
                ' never set by a caller, and the new address is not local. For example, moving
                ' from localhost on port 8080 to a remote host clears default credentials, while
                ' moving between two local ports keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing the base property directly leaves the explicit flag False, so this
                    ' automatic reset is not mistaken for a caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base Url is replaced only after the check, because the check must read the
                ' old address.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that assignments made through this class are recorded as
        ''' deliberate.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, counts as explicit and stops the Url
                ' setter from overriding it later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event guardarDocumentoCompleted As guardarDocumentoCompletedEventHandler
        
        '''<remarks/>
        Public Event GenerarComprobanteCompleted As GenerarComprobanteCompletedEventHandler
        
        '''<remarks/>
        Public Event CancelarComprobanteCompleted As CancelarComprobanteCompletedEventHandler
        
        '''<remarks/>
        Public Event GenerarPDFCompleted As GenerarPDFCompletedEventHandler
        
        '''<remarks/>
        Public Event GetDataUsingDataContractCompleted As GetDataUsingDataContractCompletedEventHandler
        
        '''<remarks/>
        Public Event ConsultarEstatusCompleted As ConsultarEstatusCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/guardarDocumento", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function guardarDocumento(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal in0 As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal in1 As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal in2 As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal in3 As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal in4 As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> String
            ' Invoke sends the five strings as wrapped literal SOAP elements in parameter order
            ' and blocks until the reply arrives. The single return value comes back as element 0.
            ' A SOAP fault or transport failure surfaces as an exception from this call.
            Dim results() As Object = Me.Invoke("guardarDocumento", New Object() {in0, in1, in2, in3, in4})
            ' The return element is nillable, so a nil reply becomes Nothing rather than an empty
            ' string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub guardarDocumentoAsync(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As String, ByVal in4 As String)
            ' Sends Nothing as the user state, so handlers receive Nothing in UserState for calls
            ' started through this overload.
            Me.guardarDocumentoAsync(in0, in1, in2, in3, in4, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub guardarDocumentoAsync(ByVal in0 As String, ByVal in1 As String, ByVal in2 As String, ByVal in3 As String, ByVal in4 As String, ByVal userState As Object)
            ' Creates the callback only once; later calls reuse the stored delegate.
            If (Me.guardarDocumentoOperationCompleted Is Nothing) Then
                Me.guardarDocumentoOperationCompleted = AddressOf Me.OnguardarDocumentoOperationCompleted
            End If
            ' InvokeAsync returns at once. On completion, the callback is posted through the
            ' synchronization context that was current when the call started, with userState
            ' carried through to the event.
            Me.InvokeAsync("guardarDocumento", New Object() {in0, in1, in2, in3, in4}, Me.guardarDocumentoOperationCompleted, userState)
        End Sub
        
        Private Sub OnguardarDocumentoOperationCompleted(ByVal arg As Object)
            ' With no subscriber, the outcome is dropped, including any error or cancellation.
            If (Not (Me.guardarDocumentoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array, error, cancelled flag and user state pass unchanged into
                ' the operation's own args type.
                RaiseEvent guardarDocumentoCompleted(Me, New guardarDocumentoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/GenerarComprobante", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenerarComprobante(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal contenido As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal usuario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal contrasenia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> Respuesta
            ' Sends contenido, usuario and contrasenia in that order, and deserializes the reply
            ' into Respuesta. Respuesta is empty of data only if the service returns nil.
            Dim results() As Object = Me.Invoke("GenerarComprobante", New Object() {contenido, usuario, contrasenia})
            Return CType(results(0),Respuesta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GenerarComprobanteAsync(ByVal contenido As String, ByVal usuario As String, ByVal contrasenia As String)
            ' Delegates with Nothing as user state, the same as the other single-state overloads.
            Me.GenerarComprobanteAsync(contenido, usuario, contrasenia, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GenerarComprobanteAsync(ByVal contenido As String, ByVal usuario As String, ByVal contrasenia As String, ByVal userState As Object)
            If (Me.GenerarComprobanteOperationCompleted Is Nothing) Then
                Me.GenerarComprobanteOperationCompleted = AddressOf Me.OnGenerarComprobanteOperationCompleted
            End If
            ' Uses the same operation name and argument order as the blocking call, so both paths
            ' produce identical requests.
            Me.InvokeAsync("GenerarComprobante", New Object() {contenido, usuario, contrasenia}, Me.GenerarComprobanteOperationCompleted, userState)
        End Sub
        
        Private Sub OnGenerarComprobanteOperationCompleted(ByVal arg As Object)
            If (Not (Me.GenerarComprobanteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Respuesta object is not unpacked here; it stays inside the results array
                ' held by the event args.
                RaiseEvent GenerarComprobanteCompleted(Me, New GenerarComprobanteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/CancelarComprobante", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelarComprobante(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal xml As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal usuario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal contrasenia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> Respuesta
            ' Sends the xml text with the same credential pair as GenerarComprobante, and returns
            ' a Respuesta.
            Dim results() As Object = Me.Invoke("CancelarComprobante", New Object() {xml, usuario, contrasenia})
            Return CType(results(0),Respuesta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CancelarComprobanteAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String)
            Me.CancelarComprobanteAsync(xml, usuario, contrasenia, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CancelarComprobanteAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String, ByVal userState As Object)
            If (Me.CancelarComprobanteOperationCompleted Is Nothing) Then
                Me.CancelarComprobanteOperationCompleted = AddressOf Me.OnCancelarComprobanteOperationCompleted
            End If
            ' Completion arrives through OnCancelarComprobanteOperationCompleted, which raises
            ' CancelarComprobanteCompleted.
            Me.InvokeAsync("CancelarComprobante", New Object() {xml, usuario, contrasenia}, Me.CancelarComprobanteOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelarComprobanteOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelarComprobanteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors from the cancel call reach subscribers only through the Error value of
                ' these args, not as thrown exceptions.
                RaiseEvent CancelarComprobanteCompleted(Me, New CancelarComprobanteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/GenerarPDF", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenerarPDF(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal xml As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal usuario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal contrasenia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> Respuesta
            ' Takes the same three strings as CancelarComprobante and returns a Respuesta. Any PDF
            ' payload must come back inside that Respuesta.
            Dim results() As Object = Me.Invoke("GenerarPDF", New Object() {xml, usuario, contrasenia})
            Return CType(results(0),Respuesta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GenerarPDFAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String)
            Me.GenerarPDFAsync(xml, usuario, contrasenia, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GenerarPDFAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String, ByVal userState As Object)
            If (Me.GenerarPDFOperationCompleted Is Nothing) Then
                Me.GenerarPDFOperationCompleted = AddressOf Me.OnGenerarPDFOperationCompleted
            End If
            ' Follows the same queue-and-callback path as the other Async methods, keyed by
            ' userState.
            Me.InvokeAsync("GenerarPDF", New Object() {xml, usuario, contrasenia}, Me.GenerarPDFOperationCompleted, userState)
        End Sub
        
        Private Sub OnGenerarPDFOperationCompleted(ByVal arg As Object)
            If (Not (Me.GenerarPDFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GenerarPDFCompleted(Me, New GenerarPDFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/GetDataUsingDataContract", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDataUsingDataContract(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal composite As CompositeType) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> CompositeType
            ' Sends the CompositeType as a single nillable element and casts the reply back to
            ' CompositeType. Nothing in and nil out are both allowed by the attributes.
            Dim results() As Object = Me.Invoke("GetDataUsingDataContract", New Object() {composite})
            Return CType(results(0),CompositeType)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDataUsingDataContractAsync(ByVal composite As CompositeType)
            Me.GetDataUsingDataContractAsync(composite, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetDataUsingDataContractAsync(ByVal composite As CompositeType, ByVal userState As Object)
            If (Me.GetDataUsingDataContractOperationCompleted Is Nothing) Then
                Me.GetDataUsingDataContractOperationCompleted = AddressOf Me.OnGetDataUsingDataContractOperationCompleted
            End If
            ' Wraps the single argument in a one-element array, as InvokeAsync expects an object
            ' array.
            Me.InvokeAsync("GetDataUsingDataContract", New Object() {composite}, Me.GetDataUsingDataContractOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDataUsingDataContractOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDataUsingDataContractCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDataUsingDataContractCompleted(Me, New GetDataUsingDataContractCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IService1/ConsultarEstatus", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultarEstatus(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal xml As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal usuario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal contrasenia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> Respuesta
            ' Takes the same xml, usuario and contrasenia trio as the cancel and PDF calls, and
            ' returns a Respuesta.
            Dim results() As Object = Me.Invoke("ConsultarEstatus", New Object() {xml, usuario, contrasenia})
            Return CType(results(0),Respuesta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ConsultarEstatusAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String)
            Me.ConsultarEstatusAsync(xml, usuario, contrasenia, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ConsultarEstatusAsync(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String, ByVal userState As Object)
            If (Me.ConsultarEstatusOperationCompleted Is Nothing) Then
                Me.ConsultarEstatusOperationCompleted = AddressOf Me.OnConsultarEstatusOperationCompleted
            End If
            ' The result reaches ConsultarEstatusCompleted subscribers; without one, it is lost.
            Me.InvokeAsync("ConsultarEstatus", New Object() {xml, usuario, contrasenia}, Me.ConsultarEstatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarEstatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarEstatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Cancelled is True when CancelAsync was called with this call's userState before
                ' the call completed.
                RaiseEvent ConsultarEstatusCompleted(Me, New ConsultarEstatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels a pending call whose userState matches the
            ' argument. Calls started with Nothing as user state are matched by that same value.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URL whose host name equals localhost, ignoring case,
        ''' on port 1024 or higher. A localhost address on port 8080 is local. The same host on
        ''' default port 80 is not. A numeric loopback address is not local either, because only the
        ''' host name is compared.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or an empty string yields False before any parsing happens.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException.
            ' That exception propagates to whoever set the Url or constructed the client.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The port check comes first; a URL with no explicit port uses its scheme default, so
            ' a plain http address counts as port 80.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/FacturadorElectronicoNegocio")>  _
    Public Class Respuesta
        
        ''' <summary>
        ''' Each field backs one property. Every property is read and written as a nillable XML
        ''' element in the data-contract namespace, so a missing or nil element leaves its field
        ''' Nothing.
        ''' </summary>
        Private addendaField As AddendaFE
        
        ''' <summary>
        ''' codigo, like the other text members, is kept exactly as received; this class does no
        ''' parsing or validation.
        ''' </summary>
        Private codigoField As String
        
        ''' <summary>
        ''' fecha and tiempo are plain strings; no date or duration conversion happens here.
        ''' </summary>
        Private fechaField As String
        
        Private mensajeField As String
        
        Private moduloField As String
        
        Private tiempoField As String
        
        ''' <summary>
        ''' xml holds text returned by the service; the serializer fills it without checking its
        ''' content.
        ''' </summary>
        Private xmlField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property addenda() As AddendaFE
            Get
                ' addenda is a nested complex object, deserialized through AddendaFE's own
                ' serialization.
                Return Me.addendaField
            End Get
            Set
                Me.addendaField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property codigo() As String
            Get
                ' Returns whatever the serializer or caller last stored, including Nothing.
                Return Me.codigoField
            End Get
            Set
                Me.codigoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fecha() As String
            Get
                Return Me.fechaField
            End Get
            Set
                Me.fechaField = value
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
        Public Property modulo() As String
            Get
                Return Me.moduloField
            End Get
            Set
                Me.moduloField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tiempo() As String
            Get
                Return Me.tiempoField
            End Get
            Set
                Me.tiempoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                ' No checks apply; a caller may replace the stored text freely after
                ' deserialization.
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
            End Set
        End Property
    End Class
    
End Namespace
