' Declares a WCF client for the IService1 contract, independent of the CFDIService SOAP types. The
' interface fixes each operation's SOAP action, and data-contract classes decode the reply.
' Service1Client sends calls over a binding and address the caller supplies. A call to
' GenerarComprobante goes through the ClientBase channel and returns a Respuesta built by
' DataContractSerializer. The reply classes depend on matching the service's wire names and
' namespaces exactly.
Option Strict Off
Option Explicit On

Namespace CFDIService1
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="CFDIService1.IService1")>  _
    Public Interface IService1
        
        ''' <summary>
        ''' Action must equal the service's action for this operation, because the service routes
        ''' each incoming message by it. A mismatch returns a fault instead of a result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GenerarComprobante", ReplyAction:="http://tempuri.org/IService1/GenerarComprobanteResponse")>  _
        Function GenerarComprobante(ByVal contenido As String, ByVal usuario As String, ByVal contrasenia As String) As Respuesta
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/CancelarComprobante", ReplyAction:="http://tempuri.org/IService1/CancelarComprobanteResponse")>  _
        Function CancelarComprobante(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String) As Respuesta
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GenerarPDF", ReplyAction:="http://tempuri.org/IService1/GenerarPDFResponse")>  _
        Function GenerarPDF(ByVal xml As String, ByVal usuario As String, ByVal contrasenia As String) As Respuesta
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/IService1/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType
    End Interface

    ''' <summary>
    ''' The service's reply, with the wire names and namespace of CFDIService.Respuesta.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="Respuesta", [Namespace]:="http://schemas.datacontract.org/2004/07/FacturadorElectronicoNegocio")>
    Public Class Respuesta
        ''' <summary>
        ''' With no Order set, DataContractSerializer expects members in alphabetical order:
        ''' addenda, codigo, mensaje, modulo, xml. An element arriving out of sequence is skipped
        ''' and leaves its property Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property addenda As AddendaFE
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property codigo As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property mensaje As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property modulo As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property xml As String
    End Class

    ''' <summary>
    ''' The reply's addenda, with the wire names and namespace of CFDIService.AddendaFE; the
    ''' elements this client does not read are skipped.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="AddendaFE", [Namespace]:="http://schemas.datacontract.org/2004/07/")>
    Public Class AddendaFE
        ''' <summary>
        ''' These names keep the same alphabetical order they hold in the service's fuller
        ''' AddendaFE, so each one is met in sequence. An added member must match its wire element
        ''' name exactly.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property correosField As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property idArchivo As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property noComprobanteField As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property urlCBBField As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property urlPDFField As String
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property versionField As String
    End Class

    ''' <summary>
    ''' Has no members, so any CompositeType element decodes to an empty instance.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="CompositeType", [Namespace]:="http://schemas.datacontract.org/2004/07/WCFService")>
    Public Class CompositeType
    End Class

    ''' <summary>
    ''' WCF client of IService1 over the binding and address the caller gives.
    ''' </summary>
    Public Class Service1Client
        Inherits System.ServiceModel.ClientBase(Of IService1)

        ''' <summary>
        ''' Nothing is read from configuration. The binding and address alone decide transport and
        ''' endpoint.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function GenerarComprobante(ByVal contenido As String, ByVal usuario As String, ByVal contrasenia As String) As Respuesta
            ' Channel is created on first use, and the call blocks until the reply arrives.
            ' Communication failures and service faults are thrown from here as exceptions.
            Return MyBase.Channel.GenerarComprobante(contenido, usuario, contrasenia)
        End Function
    End Class

End Namespace
