' Shared helpers for the data source providers. They resolve parameter references, rewrite legacy
' "##...##" references into the "$$...$$" form, and package results as ADO.NET tables or streams.
' GetParamValue is used when a data source runs, while UpdateParamDefinition is used when
' migrating configs.
Imports System.IO
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs

Namespace DataSources

  Public Module DSTools

    ''' <summary>
    ''' Dispatches on prefix: "%%" goes to ContextManager, "$$" reads a loaded text or a form
    ''' property, and anything else is returned as a literal. All "$$" are stripped, so "$$Age$$"
    ''' reads property Age of formValues by reflection and "$$Intro|TXT$$" reads
    ''' loadedTexts("Intro"). A missing text or property yields an empty string.
    ''' </summary>
    Friend Function GetParamValue(parPath As String, formValues As Object, loadedTexts As Dictionary(Of String, String)) As String
      If parPath.StartsWith("%%") Then
        Return ContextManager.GetContextValue(parPath)
      ElseIf parPath.StartsWith("$$") Then
        Dim workingValue As String = parPath.Replace("$$", String.Empty)
        If workingValue.EndsWith("|TXT") Then
          workingValue = workingValue.Replace("|TXT", String.Empty)
          If loadedTexts IsNot Nothing AndAlso loadedTexts.ContainsKey(workingValue) Then
            Return loadedTexts(workingValue)
          End If
        Else
          Dim workingProperty = formValues.GetType.GetProperty(workingValue)
          If workingProperty IsNot Nothing Then
            Return workingProperty.GetValue(formValues)
          End If
        End If
        Return String.Empty
      Else
        Return parPath
      End If
    End Function

    ''' <summary>
    ''' Blank values pass through and the two GUID keys get fixed names. A "##ID##" reference is
    ''' matched case-insensitively against control Identifiers, so "##7_[text]##" with a control
    ''' whose Identifier is "7" becomes "$$&lt;that control's Apelido&gt;|TXT$$". With no match, the
    ''' original input is returned and any mapping already applied is dropped.
    ''' </summary>
    Friend Function UpdateParamDefinition(baseParamValue As Object, controlConfigs As IEnumerable(Of Structs.ControlConfig), controlMappings As Dictionary(Of String, String)) As Object
      'Atualiza os parâmetros dos datasources para que se enquadrem aos padrões da nova versão

      Dim newParam As String = baseParamValue

      'Valores nulos devem passar sem alterações
      If String.IsNullOrWhiteSpace(newParam) Then Return baseParamValue

      'Chaves são convertidas para o novo padrão
      If newParam.Equals("##GUID##") Then Return "$$GUID$$"
      If newParam.Equals("##PARENTGUID##") Then Return "$$ParentGUID$$"

      'Procura pelo mapeamento de controles e atualiza os valores mapeados
      Dim oldValue As String = newParam.Replace("##", String.Empty)
      If controlMappings.ContainsKey(oldValue) Then
        ' Replace swaps every occurrence, so "##12##" with mapping 12 -> 34 becomes "##34##".
        newParam = newParam.Replace(oldValue, controlMappings(oldValue))
      End If

      'Se o valor não se enquadra no padrão, ou não lista controles, não efetua alterações
      If Not newParam.StartsWith("##") Then Return newParam
      Dim identifierRule As String = String.Empty
      If newParam.Contains("_[text]") Then
        identifierRule = "|TXT"
        newParam = newParam.Replace("_[text]", String.Empty)
      End If

      'A aplicação antiga referenciava o ID do controle como ##ID##, a nova referencia o apelido
      Dim workingControl = controlConfigs.Where(Function(c) c.Identifier.ToLower.Trim.Equals(newParam.Replace("##", String.Empty).ToLower.Trim)).Select(Function(c) c).FirstOrDefault
      If workingControl IsNot Nothing Then Return String.Format("$${0}{1}$$", workingControl.Apelido, identifierRule)

      'Se não encontrado, retorna o valor original não atualizado
      Return baseParamValue

    End Function

    Public Function GetString(basevalue As Object) As String
      If basevalue Is Nothing Then Return String.Empty
      Return basevalue.ToString
    End Function

    Public Sub AppendTable(baseDS As DataSet, addTable As DataTable)
      ' A DataTable can belong to only one DataSet, so it is detached from its current owner
      ' first; otherwise Tables.Add would throw.
      If addTable.DataSet IsNot Nothing Then
        addTable.DataSet.Tables.Remove(addTable.TableName)
      End If

      baseDS.Tables.Add(addTable)
    End Sub

    ''' <summary>
    ''' Columns come from the first item's public properties, with Nullable(Of X) unwrapped to X
    ''' because DataColumn rejects nullable types. Null property values become DBNull, and null or
    ''' empty input gives an empty, unnamed table.
    ''' </summary>
    Public Function ToDataTable(Of T)(data As IEnumerable(Of T)) As DataTable
      If data IsNot Nothing AndAlso data.Any Then
        Dim converted As New DataTable(data.First.GetType.Name)
        Dim workingFirst As T = data.First
        Dim workingProperties As System.Reflection.PropertyInfo() = workingFirst.GetType.GetProperties
        For Each prop In workingProperties
          converted.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next

        For Each workingItem In data
          Dim row As DataRow = converted.NewRow()

          For Each prop In workingProperties : row(prop.Name) = If(prop.GetValue(workingItem), DBNull.Value) : Next

          converted.Rows.Add(row)
        Next

        Return converted
      Else
        Return New DataTable()
      End If

    End Function

    ''' <summary>
    ''' The writer is flushed but not disposed, since disposing it would close the stream. Rewinding
    ''' the position lets the caller read from the start.
    ''' </summary>
    Public Function ToStream(baseText As String) As Stream
      Dim newmStream As Stream = New MemoryStream()
      Dim writer As New StreamWriter(newmStream)
      writer.Write(baseText)
      writer.Flush()

      newmStream.Position = 0

      Return newmStream
    End Function

  End Module

End Namespace
