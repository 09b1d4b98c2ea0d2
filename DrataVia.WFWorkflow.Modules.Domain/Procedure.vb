' Converts a procedure's parameter list to and from an XML string of PARAMETER elements, and
' passes Procedure records to DBContext to read, insert, update and delete them. GetParameters
' builds the XML through ToXElement. SetParameters parses it back through ToParam and ReadString,
' so a saved list reads back with the same names, values and test values. When the text is not
' XML, SetParameters tries to read it as a binary-serialized string dictionary instead. The module
' keeps no state, so its methods can be called in any order.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Reflection
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Modules.Objects
Imports DrataVia.Globalization
Imports DrataVia.Library.CacheManagement
Public Module Procedure


    ''' <summary>
    ''' Nothing or an empty sequence gives an empty string. One item (a, 1, empty) gives
    ''' &lt;PARAMETERS&gt;&lt;PARAMETER Name="a" Value="1" TestValue="" /&gt;&lt;/PARAMETERS&gt;.
    ''' </summary>
    Public Function GetParameters(parameters As IEnumerable(Of ProcedureConfig)) As String
        If parameters Is Nothing OrElse parameters.Count = 0 Then
            Return String.Empty
        Else
            
            Return CType(New XElement("PARAMETERS", parameters.Select(Function(n) ToXElement(n))), XElement).ToString
        End If
    End Function

    Private Function ToXElement(item As ProcedureConfig) As XElement
        
        ' XAttribute rejects a Nothing value, so all three properties must be set, even if only to
        ' an empty string.
        Return New XElement("PARAMETER",
                            New XAttribute("Name", item.ParamName),
                            New XAttribute("Value", item.ParamValue),
                            New XAttribute("TestValue", item.ParamTestValue))
    End Function

    ''' <summary>
    ''' Blank input returns Nothing, not an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function SetParameters(parametersXML As String) As List(Of ProcedureConfig)
        Try
            If String.IsNullOrWhiteSpace(parametersXML) Then
                Return Nothing
            Else
                Dim parms = XElement.Parse(parametersXML)

                Dim params As List(Of ProcedureConfig) = Nothing
                If parms IsNot Nothing Then
                    ' Descendants finds PARAMETER elements at any depth, not only direct children
                    ' of the root.
                    params = (From item In parms.Descendants("PARAMETER") 
                             Select ToParam(item)).ToList
                End If
                Return params
            End If
        Catch ex As Exception
            ' ERRO AO COLETAR XML
            Try
                ' TENTA VERIFICAR SE É UMA LISTA SERIALIZADA PELO MÉTODO ANTIGO
                Dim dictionary As New Dictionary(Of String, String)
                ' Only reached when the text is not valid XML. Each key becomes a parameter name
                ' with an empty test value.
                dictionary = DrataVia.Library.Objects.GetObjectFromString(dictionary.GetType(), System.Configuration.SettingsSerializeAs.Binary, parametersXML)
                    ' Trace.Write needs a current HttpContext. Without one, the exception goes to
                    ' the inner Catch and the method returns Nothing.
                    System.Web.HttpContext.Current.Trace.Write("PROCEDURE", String.Format("Itens Deserializados : {0}", dictionary.Count))
                    Dim dados As New List(Of ProcedureConfig)
                    For Each k As String In dictionary.Keys
                        dados.Add(New ProcedureConfig With { _
                                  .ParamName = k, _
                                  .ParamValue = dictionary(k), _
                                  .ParamTestValue = String.Empty _
                                  })
                    Next
                    System.Web.HttpContext.Current.Trace.Write("PROCEDURE", String.Format("Itens Retornados : {0}", dados.Count))
                    Return dados
            Catch exi As Exception
                ' If both the XML parse and the dictionary read fail, the caller gets Nothing
                ' rather than an exception.
                Return Nothing
            End Try
        End Try
    End Function

    Private Function ToParam(item As XElement) As ProcedureConfig
        
        Return New ProcedureConfig With {
                                        .ParamName = ReadString(item, "Name"),
                                        .ParamValue = ReadString(item, "Value"),
                                        .ParamTestValue = ReadString(item, "TestValue")
                                        }
    End Function

    Private Function ReadString(item As XElement, name As String) As String
        'Procura um atributo com o nome fornecido, e
        'retorna o valor contido (como string), ou um string vazio
        'caso o atributo nao seja encontrado
        Dim result As String = String.Empty

        Dim attr As XAttribute = item.Attribute(name)
        If attr IsNot Nothing Then
            result = attr.Value
            If result Is Nothing Then
                result = String.Empty
            End If
        End If
        Return result
    End Function

    Public Function GetInfo(itemId As Integer) As Objects.Procedure
        Return DBContext.GetItem(Of Objects.Procedure)(itemId, Nothing, Nothing, CacheType.Nothing)

    End Function

    Public Sub Delete(ItemId As Integer)
        DBContext.DeleteItem(Of Objects.Procedure)(ItemId.ToString, String.Empty, False)
    End Sub

    Public Function Create(ByRef ItemInfo As Objects.Procedure) As Integer
        DBContext.AddItem(Of Objects.Procedure)(ItemInfo, Nothing)
        ' The id is read from ItemInfo after AddItem runs, so it reflects whatever AddItem left on
        ' the object.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ItemInfo As Objects.Procedure)
        DBContext.UpdateItem(Of Objects.Procedure)(ItemInfo, Nothing)
    End Sub

End Module
