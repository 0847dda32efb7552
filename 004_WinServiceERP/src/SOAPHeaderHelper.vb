' Reports the application, operating system and .NET runtime versions in two independent forms: a
' typed WincHeaders SOAP header attached to a Service1 proxy, or a standalone CustomHeader XML
' element holding the same three values. Each call reads the versions anew.
Imports System.Runtime.InteropServices
Imports System.Xml

Module SOAPHeaderHelper
    Public Sub AddHeaders(ByRef service As CFDIService.Service1)

        Dim myHeaders As New CFDIService.WincHeaders
        With myHeaders
            .WinconectorClientVersion = My.Application.Info.Version.ToString
            .WinconectorOSVersion = My.Computer.Info.OSVersion
            .WinconectorNetRuntimeVersion = RuntimeEnvironment.GetSystemVersion
        End With
        ' Replaces any header previously assigned to this service instance.
        service.WincHeaders = (myHeaders)

    End Sub

    Public Function AddHeaderGen() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim elemet As XmlElement
        Dim chldNode As XmlElement

        ' The element is never attached to its throwaway document, so inserting it into another
        ' document requires importing it first.
        elemet = doc.CreateElement("CustomHeader")
        chldNode = doc.CreateElement("WinconectorClientVersion")
        chldNode.InnerText = My.Application.Info.Version.ToString
        elemet.AppendChild(chldNode)
        chldNode = doc.CreateElement("WinconectorOSVersion")
        chldNode.InnerText = My.Computer.Info.OSVersion.ToString
        elemet.AppendChild(chldNode)
        chldNode = doc.CreateElement("WinconectorNetRuntimeVersion")
        chldNode.InnerText = RuntimeEnvironment.GetSystemVersion.ToString
        elemet.AppendChild(chldNode)

        Return elemet

    End Function
  
End Module
