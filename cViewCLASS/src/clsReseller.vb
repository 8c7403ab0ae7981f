' Keeps a reseller name and site text, read from and written to an XML document with a ResellerDoc
' root. Each value passes through Chelsea.Decrypt on reading and Chelsea.Encrypt on writing, keyed
' by the Encryption field.
Imports System.Xml

Public Class clsReseller
    Inherits clsCViewDoc
    Public ResellerName As String = "Northwind Reseller Co"
    Public ResellerSite As String = "www.reseller.example"
    Public Encryption As String = ""
    ''' <summary>
    ''' The defaults stay when there is no ResellerDoc element. Each value is decoded with
    ''' Encryption as it stands when that value is reached; SaveXML writes no Encryption element.
    ''' </summary>
    Public Sub ParseXML()
        Dim xNodes As XMLNode, xThis As XMLNode
        xNodes = xmlDoc.SelectSingleNode("ResellerDoc")
        If xNodes Is Nothing Then Exit Sub
        For Each xThis In xNodes.ChildNodes
            Select Case xThis.Name
                Case "ResellerName"
                    ResellerName = Chelsea.Decrypt(xThis.InnerText, Encryption)
                Case "ResellerSite"
                    ResellerSite = Chelsea.Decrypt(xThis.InnerText, Encryption)
                Case "Encryption"
                    Encryption = xThis.InnerText
            End Select
        Next
    End Sub

    Public Sub SaveXML(ByVal sFile As String)
        Dim xParent As XMLNode

        Clear(sFile, "ResellerDoc")
        xParent = xmlDoc.SelectSingleNode("ResellerDoc")
        AddXMLElement(xmlDoc, xParent, "ResellerName", Chelsea.Encrypt(ResellerName, Encryption))
        AddXMLElement(xmlDoc, xParent, "ResellerSite", Chelsea.Encrypt(ResellerSite, Encryption))

        SaveFile(sFile)

    End Sub
End Class
