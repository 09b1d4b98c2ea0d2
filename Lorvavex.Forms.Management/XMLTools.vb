Imports System
Imports System.Collections.Specialized
Imports System.Xml

Public Module XMLTools

    ''' <summary>
    ''' Gera a lista com os links de todas as strings XPATH possíveis para um determinado documento XML
    ''' </summary>
    ''' <param name="XMLDocument">Documento XML</param>
    ''' <returns>Colection contendo todos os XPaths</returns>    
    Public Function GetXPath(ByVal XMLDocument As XmlDocument) As StringCollection
        ' Paths are distinct and listed in document order of their first appearance.
        Dim List As New StringCollection()
        GetXPathNode(XMLDocument, List)
        Return List
    End Function

    ''' <summary>
    ''' Converte um XMLNode em uma lista de strings XPath
    ''' </summary>
    ''' <param name="XMLNode">Nodo XML para iniciar a coleta das strings XPath</param>
    ''' <param name="List">Nome lista com strings XPath</param>    
    Private Sub GetXPathNode(ByVal XMLNode As XmlNode, _
                             ByRef List As StringCollection)
        For Each currentNode As XmlNode In XMLNode.ChildNodes
            Dim xPath As String = ""
            ' Comments are skipped like the declaration, since they are not part of any element path.
            If currentNode.NodeType <> XmlNodeType.XmlDeclaration AndAlso currentNode.NodeType <> XmlNodeType.Comment Then
                ' Only leaf nodes get a path of their own. A text child maps to its parent's path
                ' because MakeXPath skips "#text", so <a><b>x</b></a> gives "a/b".
                If currentNode.ChildNodes.Count < 1 Then
                    xPath = MakeXPath(currentNode)
                    If Not List.Contains(xPath) Then List.Add(xPath)
                End If

                If currentNode IsNot Nothing AndAlso currentNode.Attributes IsNot Nothing AndAlso currentNode.Attributes.Count > 0 Then
                    If xPath = "" Then xPath = MakeXPath(currentNode)
                    For i As Integer = 0 To currentNode.Attributes.Count - 1
                        ' Attributes add "/@name", for example "a/b/@id".
                        If Not List.Contains(xPath & "/@" & currentNode.Attributes(i).Name) Then List.Add(xPath & "/@" & currentNode.Attributes(i).Name)
                    Next
                End If

                GetXPathNode(currentNode, List)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gera uma string XPath para o Nodo XML
    ''' </summary>
    ''' <param name="XMLNode">Nodo XML</param>
    ''' <returns>String com o caminho XPath para o Nodo XXML</returns>    
    Private Function MakeXPath(ByVal xmlnode As XmlNode) As String
        Dim sRet As String = String.Empty
        ' Names carry no position index, so repeated siblings share one path.
        While Not xmlnode Is Nothing
            If xmlnode.Name <> "#document" AndAlso xmlnode.Name <> "#text" AndAlso xmlnode.Name <> "#cdata-section" Then
                sRet = xmlnode.Name & "/" & sRet
            End If
            xmlnode = xmlnode.ParentNode
        End While
        ' Drops the trailing "/".
        Return sRet.Substring(0, sRet.Length - 1)
    End Function

End Module
