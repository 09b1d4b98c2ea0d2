' Collects the distinct slash-separated element paths of an XML document, plus one path per
' attribute made of the element path followed by /@name. GetXPath starts a recursive walk over
' child nodes, skipping comments. Each node without children, such as a text node or an empty
' element, and each node with attributes is turned into a path by MakeXPath, which climbs the
' parent nodes. A path is added only when it is not already in the list, so repeated elements
' collapse into one entry.
Imports System.Xml

Public Class XPathBuilder
    Public Shared Function GetXPath(ByVal XMLDocument As XmlDocument) As System.Collections.Specialized.StringCollection
        Dim pathList As New Collections.Specialized.StringCollection
        GetXPathNode(XMLDocument, pathList)

        Return pathList
    End Function

    Private Shared Sub GetXPathNode(ByVal XMLNode As XmlNode, ByRef List As Collections.Specialized.StringCollection)
        Dim XmlNeed As XmlNode
        Dim xPath As String

        For Each XmlNeed In XMLNode.ChildNodes
            ' Comments are not part of any element path.
            If XmlNeed.NodeType = XmlNodeType.Comment Then Continue For
            xPath = ""
            ' For <a><b>x</b><b/></a>, the text x yields a/b, the empty second b yields a/b again
            ' and is skipped, and a itself, having children and no attributes, yields nothing.
            If XmlNeed.ChildNodes.Count < 1 Then
                xPath = XPathBuilder.MakeXPath(XmlNeed)

                If Not List.Contains(xPath) Then
                    List.Add(xPath)
                End If
            End If

            If Not XmlNeed Is Nothing Then
                If Not XmlNeed.Attributes Is Nothing Then
                    If XmlNeed.Attributes.Count > 0 Then
                        If xPath = "" Then
                            xPath = XPathBuilder.MakeXPath(XmlNeed)

                        End If
                        Dim x As Integer
                        For x = 0 To XmlNeed.Attributes.Count - 1
                            If Not List.Contains(xPath & "/@" & XmlNeed.Attributes(x).Name) Then
                                List.Add(xPath & "/@" & XmlNeed.Attributes(x).Name)
                            End If
                        Next
                    End If
                End If
            End If

            XPathBuilder.GetXPathNode(XmlNeed, List)
        Next
    End Sub

    Private Shared Function MakeXPath(ByVal XMLNode As XmlNode) As String
        Dim x As XmlNode = XMLNode
        Dim xPath As String
        While Not x Is Nothing
            If x.Name <> "#document" AndAlso x.Name <> "#text" AndAlso x.Name <> "#cdata-section" Then
                xPath = x.Name & "/" & xPath
            End If

            x = x.ParentNode
        End While

        Return xPath.Substring(0, xPath.Length - 1)
    End Function

End Class
