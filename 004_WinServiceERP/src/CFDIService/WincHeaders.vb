' Declares a SOAP header carrying three client environment version strings, serialized as public
' fields under the tempuri.org XML namespace.
Option Strict On
Option Explicit On


Namespace CFDIService
    
    <System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class WincHeaders
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Public WinconectorClientVersion As String
        
        Public WinconectorOSVersion As String
        
        Public WinconectorNetRuntimeVersion As String
    End Class
End Namespace
