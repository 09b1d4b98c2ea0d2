' Lists the distinct element and attribute paths of an XML document, without positions or a
' leading slash, such as root/item and root/item/@id.
Imports System.Collections.Specialized
Imports System.Xml

Public Class XPathBuilder
    Public Shared Function GetXPath(ByVal XMLDocument As XmlDocument) As StringCollection
        Dim xpathCollection As New StringCollection
        GetXPathNode(XMLDocument, xpathCollection)
        Return xpathCollection
    End Function

    Private Shared Sub GetXPathNode(ByVal XMLNode As XmlNode, ByRef List As StringCollection)
        Dim subnode As XmlNode
        Dim CurrentPath As String

        For Each subnode In XMLNode.ChildNodes
            ' Comments are not part of any element path.
            If subnode.NodeType = XmlNodeType.Comment Then Continue For
            CurrentPath = ""

            ' Only childless nodes add an element path; a text node yields its parent's path
            ' because MakeXPath skips #text, so <root><item>x</item></root> gives root/item.
            If subnode.ChildNodes.Count < 1 Then
                CurrentPath = MakeXPath(subnode)
                If Not List.Contains(CurrentPath) Then
                    List.Add(CurrentPath)
                End If
            End If

            If Not subnode Is Nothing Then
                If Not subnode.Attributes Is Nothing AndAlso subnode.Attributes.Count > 0 Then
                    ' Attributes add path/@name; repeated siblings share one path, so the Contains
                    ' checks keep each entry once.
                    If CurrentPath = "" Then CurrentPath = MakeXPath(subnode)
                    For i As Integer = 0 To subnode.Attributes.Count - 1
                        If Not List.Contains(CurrentPath & "/@" & subnode.Attributes(i).Name) Then List.Add(CurrentPath & "/@" & subnode.Attributes(i).Name)
                    Next i
                End If
            End If

            GetXPathNode(subnode, List)
        Next subnode
    End Sub

    Private Shared Function MakeXPath(ByVal XMLNode As XmlNode) As String
        Dim xpath As String

        Do Until XMLNode Is Nothing
            ' Walking up to the document prepends each name, so item under root builds
            ' "root/item/" and the trailing slash is then cut.
            If XMLNode.Name <> "#document" AndAlso XMLNode.Name <> "#text" AndAlso XMLNode.Name <> "#cdata-section" Then
                xpath = XMLNode.Name & "/" & xpath
            End If
            XMLNode = XMLNode.ParentNode
        Loop

        Return xpath.Substring(0, xpath.Length - 1)
    End Function

End Class
