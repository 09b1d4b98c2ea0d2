#Region "XML Utility"

Public Class XMLTools

    Public Shared Function GetXPath(ByVal XMLDocument As System.Xml.XmlDocument) As System.Collections.Specialized.StringCollection
        Dim objSC As New System.Collections.Specialized.StringCollection
        GetXPathNode(XMLDocument, objSC)
        Return objSC
    End Function

    ''' <summary>
    '''     Recursively loops through XML nodes and their attributes to populate a string collection
    ''' </summary>
    Private Shared Sub GetXPathNode(ByVal XMLNode As System.Xml.XmlNode, ByRef List As System.Collections.Specialized.StringCollection)
        Dim node As System.Xml.XmlNode
        Dim objNode As String
        For Each node In XMLNode.ChildNodes
            objNode = ""
            ' The declaration's name is "xml" and it has no children, so without this skip
            ' "xml" would be listed as a path.
            ' Comments are skipped as well, since they are not part of any element path.
            If node.NodeType <> Xml.XmlNodeType.XmlDeclaration AndAlso node.NodeType <> Xml.XmlNodeType.Comment Then
                ' A node with no children is a leaf; for text and CDATA nodes MakeXPath leaves
                ' out their own name, so "<a><b>x</b></a>" yields "a/b".
                If node.ChildNodes.Count < 1 Then
                    objNode = MakeXPath(node)
                    ' Repeated siblings share one path because no position index is added, so
                    ' each path is kept only once.
                    If Not List.Contains(objNode) Then List.Add(objNode)
                End If

                If Not node Is Nothing AndAlso
                    Not node.Attributes Is Nothing AndAlso
                    node.Attributes.Count > 0 Then
                    ' An element with children has no path yet, so one is built only when its
                    ' attributes need it.
                    If objNode = "" Then objNode = MakeXPath(node)
                    For a As Integer = 0 To node.Attributes.Count - 1
                        ' Attribute paths take the form "a/b/@id".
                        If Not List.Contains(objNode & "/@" & node.Attributes(a).Name) Then
                            List.Add(objNode & "/@" & node.Attributes(a).Name)
                        End If
                    Next
                End If
                ' Text nodes are recursed into too; they have no children, so the recursion
                ' ends there.
                GetXPathNode(node, List) 'recurse through child nodes
            End If
        Next
    End Sub

    ''' <summary>
    '''     MakeXPath
    ''' </summary>
    Private Shared Function MakeXPath(ByVal XMLNode As System.Xml.XmlNode) As String
        Dim parts As String = String.Empty
        Do While XMLNode IsNot Nothing
            ' Document, text and CDATA names are left out so the path names only elements.
            If XMLNode.Name <> "#document" AndAlso XMLNode.Name <> "#text" AndAlso XMLNode.Name <> "#cdata-section" Then
                parts = XMLNode.Name & "/" & parts
            End If
            XMLNode = XMLNode.ParentNode
        Loop
        ' Each step adds "/" after a name, so the trailing one is cut: "a/b/" becomes "a/b".
        ' Paths have no leading slash.
        Return parts.Substring(0, parts.Length - 1)
    End Function

End Class

#End Region

#Region "Namespace Utilities"

''' <SUMMARY>
''' This module contains helper functions for working with XML Namespace Declarations
''' using LINQ to XML.
''' <REMARKS>
''' This module contains the following Functions:
''' RemoveAllXmlNamespaces(String) : String - Remove all Namespaces from Xml string
''' RemoveAllXmlNamespaces(XElement) : XElement - Remove all Namespaces from XElement.
''' </REMARKS>
''' </SUMMARY>
Public Module XmlUtils
    ''' <SUMMARY>
    ''' Remove all Namespaces from Xml string
    ''' <PARAM n="xml">String containing Xml including Namespaces</PARAM>
    ''' <RETURNS>String</RETURNS>
    ''' </SUMMARY>
    Public Function RemoveAllXmlNamespaces(ByVal xml As String) As String
        Dim objXEle As XElement = XElement.Parse(xml)
        ' Parse throws on malformed XML; ToString returns indented XML without an XML
        ' declaration.
        Return RemoveAllXmlNamespaces(objXEle).ToString()
    End Function

    ''' <SUMMARY>
    ''' Remove all Namespaces from XElement.
    ''' <PARAM n="root">XElement object with Namespaces.</PARAM>
    ''' <RETURNS>XElement object without Namespaces.</RETURNS>
    ''' </SUMMARY>
    Public Function RemoveAllXmlNamespaces(ByVal root As XElement) As XElement
        Dim objXmlNoNS As XElement = Nothing
        If Not root Is Nothing Then
            ' A name built from the local name string has no namespace.
            objXmlNoNS = New XElement(root.Name.LocalName)

            If root.HasAttributes Then
                For Each attrib As XAttribute In root.Attributes
                    ' Declarations are dropped; other attributes keep their value but lose
                    ' their namespace.
                    If Not attrib.IsNamespaceDeclaration Then
                        objXmlNoNS.Add(New XAttribute(attrib.Name.LocalName, attrib.Value))
                    End If
                Next
            End If

            If root.HasElements Then
                For Each thisXElement As XElement In root.Elements()
                    objXmlNoNS.Add(RemoveAllXmlNamespaces(thisXElement))
                Next
            Else
                ' An empty element such as "<x/>" gets no value, so it stays self-closing
                ' rather than becoming "<x></x>".
                If Not root.IsEmpty Then
                    objXmlNoNS.Value = root.Value
                End If
            End If
        End If
        ' Nothing in gives Nothing out.
        Return objXmlNoNS
    End Function
End Module

#End Region

Public Interface ICache
    Function CacheContains(ByVal cacheKey As String) As Boolean
    Function GetFromCache(ByVal cacheKey As String) As Object
    Sub SaveToCache(ByVal cacheKey As String, ByRef value As Object, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal dependencyKey As String)
    Sub RemoveFromCache(ByVal cacheKey As String)
    Sub ClearAllCache(ByVal keyPattern As String)
End Interface
