Imports System.Reflection
Imports DrataVia.Data
Imports DrataVia.Library
Imports DrataVia.SelbeRa.Management
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring
Imports System.Linq
Imports System.Web
Imports DrataVia.Providers
Imports DrataVia.WFWorkflow.Services
Imports System.Xml.Linq

Public Class Adapter
  Implements IAdapter
  Private objType As System.Type
  Private _ConnectionAlias As String
  <ThreadStatic> Private Shared _AtividadeHTMLReferencia As String
  <ThreadStatic> Private Shared _AtividadeIdReferencia As Integer
  ''' <summary>
  ''' Leitura do conjunto SQL utilizado por métodos automáticos
  ''' </summary>
  ''' <param name="Key">Chave cadastra em Glossary</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetCommandText(ByVal Key As String) As String Implements IAdapter.GetCommandText
    Dim CommandText As String
    CommandText = ""
    Dim objAttribute As Attribute.ICommandText
    Select Case Key
      Case "ProcGetInfo"
        ' This calls the private overload taking a Type, which throws when the attribute is
        ' missing or blank.
        CommandText = GetCommandText(GetType(Attribute.ProcGetInfo))
      Case "ProcList"
        CommandText = GetCommandText(GetType(Attribute.ProcList))
      Case "ProcSave"
        CommandText = GetCommandText(GetType(Attribute.ProcSave))
      Case "ProcDelete"
        CommandText = GetCommandText(GetType(Attribute.ProcDelete))
      Case "ProcGetByParent"
        CommandText = GetCommandText(GetType(Attribute.ProcGetByParent))
      ' Any other key is looked up among the class's ProcGeneric attributes. If several share the
      ' key, the last one wins.
      Case Else
        Dim Attributes As Object()
        Attributes = Me.VOType.GetCustomAttributes(GetType(Attribute.ProcGeneric), True)
        Dim attr As Object
        For Each attr In Attributes
          objAttribute = attr
          If objAttribute.Key = Key Then CommandText = objAttribute.CommandText
        Next
    End Select
    ' An unknown key or an empty command text throws instead of running an empty command.
    If CommandText = "" Then
      Throw New AdapterException(SelbeRa.Management.MngGlossary.GetText("T105") & " " & Key & " " & SelbeRa.Management.MngGlossary.GetText("T106") & objType.FullName)
    End If
    Return CommandText
  End Function
  ''' <summary>
  ''' Construtor da classe
  ''' </summary>
  ''' <param name="ValueObject">Nome do tipo de Value Object</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal ValueObject As System.Type)
    Me.SetValueObjectType(ValueObject)
  End Sub
  ''' <summary>
  ''' Construtor da classe
  ''' </summary>
  ''' <param name="ValueObject">Nome do tipo de Value Object</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal strConnectionAlias As String, ByVal ValueObject As System.Type)
    Me.New(ValueObject)
    Me.ConnectionAlias = strConnectionAlias
  End Sub
  ''' <summary>
  ''' Nome do alias da base de dados utilizada para salvar/recuperar objetos
  ''' </summary>
  ''' <value>Alias</value>
  ''' <returns>Alias</returns>
  ''' <remarks></remarks>
  Public Property ConnectionAlias() As String Implements IAdapter.ConnectionAlias
    Get
      Return _ConnectionAlias
    End Get
    Set(ByVal Value As String)
      _ConnectionAlias = Value
    End Set
  End Property
  ''' <summary>
  ''' Método para uso com um tipo específico de Value Object
  ''' </summary>
  ''' <param name="ValueObjectType">Tipo</param>
  ''' <remarks></remarks>
  Public Sub SetValueObjectType(ByVal ValueObjectType As System.Type) Implements IAdapter.SetValueObjectType
    objType = ValueObjectType
  End Sub
  ''' <summary>
  ''' Executa um comando SQL sem retorno de resultados
  ''' </summary>
  ''' <param name="Command">DACommand com CommandText e Parameters preenchidos</param>
  ''' <remarks></remarks>
  Public Sub Execute(ByVal Command As DACommand) Implements IAdapter.Execute
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Try
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objDA.ExecuteNonQuery(Command, Alias_Renamed)
    Catch exp As Exception
      Events.Raise(EventTypes.[Error], Command.CommandText, exp.ToString, EventCodes.ErroOperacao, Nothing)
      Throw exp
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
  End Sub
  ''' <summary>
  ''' Exclui um determinado item da base de dados
  ''' </summary>
  ''' <param name="Item">Objeto contendo a chave primária de exclusão, demais dados podem ser inseridos mas serão ignorados</param>
  ''' <returns>Retorrna um booleano para indicar se o item foi excluido</returns>
  ''' <remarks></remarks>
  Public Function DeleteByPK(ByVal Item As IValueObject) As Boolean Implements IAdapter.DeleteByPK
    Dim objCommand As DACommand
    Dim RetCode As Boolean = True
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Try
      objCommand = GetCommand(Item, True)
      objCommand.CommandText = GetCommandText(GetType(Attribute.ProcDelete))
      objCommand.CommandType = CommandType.StoredProcedure
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objDA.ExecuteNonQuery(objCommand, Alias_Renamed)
    Catch Exp As Exception
      'grava log
      Events.Raise(EventTypes.[Error], If(objCommand Is Nothing, "DeleteByPK", objCommand.CommandText), Exp.ToString, EventCodes.ErroOperacao, Nothing)
      ' A delete failure is logged and reported only through the False return value.
      RetCode = False
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return RetCode
  End Function
  ''' <summary>
  ''' Recupera um determinado objeto da base de dados
  ''' </summary>
  ''' <param name="Item">Objeto contendo a chave primária da recuperação, demais dados podem ser inseridos mas serão ignorados</param>
  ''' <returns>Retorna um objeto preenchido ou nothing se não for encontrado</returns>
  ''' <remarks></remarks>
  Public Function GetByPK(ByVal Item As IValueObject) As IValueObject Implements IAdapter.GetByPK
    Dim objCommand As DACommand = Nothing
    Dim objRet As System.Data.DataTable
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Try
      objCommand = GetCommand(Item, True)
      objCommand.CommandText = GetCommandText(GetType(Attribute.ProcGetInfo))
      objCommand.CommandType = CommandType.StoredProcedure
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objRet = objDA.ExecuteDataTable(objCommand, Alias_Renamed)
      ' This runs before Item.Clear and GetItemByRow. When the request points at a workflow
      ' attachment, it replaces the stored procedure's row with the snapshot values, so the
      ' snapshot is what gets loaded.
      TryGetFormXml(objRet)

      ' Item is cleared even when no row comes back. In that case the cleared Item is returned,
      ' not Nothing.
      Item.Clear()

      If Not IsNothing(objRet) Then
        If objRet.Rows.Count > 0 Then
          Item = GetItemByRow(objRet.Rows(0), Item)
        End If
      End If
    Catch Exp As Exception
      'grava log
      Events.Raise(EventTypes.[Error], If(objCommand Is Nothing, "GetByPK", objCommand.CommandText), Exp.ToString, EventCodes.ErroOperacao, Nothing)
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return Item
  End Function

  Private Sub TryGetFormXml(dt As System.Data.DataTable)
    Dim context = System.Web.HttpContext.Current
    ' Outside a web request there is no attachment context, so the table stays as the procedure
    ' returned it.
    If (context Is Nothing) Then Return

    Dim anexoHtmlId As Integer = 0
    Dim itemWorkflowId As Integer = 0

    ' The query string wins. HttpContext.Items is the fallback when the page sets the id in code
    ' instead of the URL.
    Dim enAnexoId As String = context.Request("ANEXOID")
    If (String.IsNullOrWhiteSpace(enAnexoId)) Then enAnexoId = CStr(context.Items.Item("Lorvavex.Forms.LoadAttachmentId"))
    If (Not String.IsNullOrWhiteSpace(enAnexoId)) Then anexoHtmlId = Library.Encryption.DecNumber(enAnexoId)

    Dim enItemId As String = context.Request("ITEMID")
    If (String.IsNullOrWhiteSpace(enItemId)) Then enItemId = CStr(context.Items.Item("Lorvavex.Forms.LoadItemId"))
    If (Not String.IsNullOrWhiteSpace(enItemId)) Then itemWorkflowId = Library.Encryption.DecNumber(enItemId)

    ' Both ids must decode to a positive number, otherwise no snapshot is looked up.
    If (anexoHtmlId <= 0 OrElse itemWorkflowId <= 0) Then Return

    Dim dtAnexoHtml As Date? = GetDateAnexoHtml(anexoHtmlId, itemWorkflowId)
    If Not dtAnexoHtml.HasValue Then Return

    Dim formxml = GetFormXml(dtAnexoHtml.Value, anexoHtmlId, itemWorkflowId)
    If Not String.IsNullOrEmpty(formxml) Then PopulateTableFromXml(dt, formxml)
  End Sub

  Private Shared Function GetFormXml(startdate As Date, idAnexoHtml As Integer, idItemWorkflow As Integer) As String
    Dim finalDate = startdate.AddSeconds(2)
    ' The window runs from the snapshot's inclusion time to two seconds later. A snapshot stamped
    ' T only matches attachments listed between T and T+2s.
    Dim anexos = ItemWorkflow.Anexo.List(idItemWorkflow, idAnexoHtml - 5, startdate, finalDate)

    If (anexos IsNot Nothing) Then
      anexos = anexos.Where(
        Function(x) x.TipoAnexo = WFWorkflow.Objects.Constantes.TipoAnexo.FormularioHTML
      )

      ' With no activity alias on the reference attachment, match on its activity id, and accept
      ' only attachments that also have no alias. Otherwise match on the alias alone.
      If (String.IsNullOrWhiteSpace(_AtividadeHTMLReferencia)) Then
        anexos = anexos.Where(Function(x) x.AtividadeId = _AtividadeIdReferencia AndAlso String.IsNullOrWhiteSpace(x.AliasAtiv)).OrderByDescending(Function(x) x.Id)
      ElseIf (Not String.IsNullOrWhiteSpace(_AtividadeHTMLReferencia)) Then
        anexos = anexos.Where(Function(x) x.AliasAtiv = _AtividadeHTMLReferencia).OrderByDescending(Function(x) x.Id)
      End If

      If (anexos.Any()) Then
        ' Ordered by descending Id, so the newest matching form snapshot wins.
        Return anexos.FirstOrDefault.Content
      End If
    End If

    Return String.Empty
  End Function

  Private Shared Function GetDateAnexoHtml(anexoHtmlId As Integer, itemWorkflowId As Integer) As Date?
    Dim itemWf = ItemWorkflow.GetInfo(itemWorkflowId, Nothing)
    If itemWf Is Nothing Then Return Nothing

    ' This is true only when the workflow item has an end date, and it is passed on to the
    ' attachment lookup.
    Dim hasAtividade = itemWf.DataFim.HasValue AndAlso itemWf.DataFim.HasValue
    Dim anexoHtml = ItemWorkflow.Anexo.GetInfo(anexoHtmlId, hasAtividade)
    If anexoHtml IsNot Nothing Then
      ' These are per-thread Shared fields, so each thread sees its own values. GetFormXml
      ' reads them, so this call must run first on the same thread.
      _AtividadeIdReferencia = anexoHtml.AtividadeId
      _AtividadeHTMLReferencia = anexoHtml.AliasAtiv
      Return anexoHtml.Inclusao
    End If

    Return Nothing
  End Function

  Private Shared Sub PopulateTableFromXml(dt As System.Data.DataTable, formxml As String)
    If Not dt Is Nothing AndAlso Not String.IsNullOrEmpty(formxml) Then
      ' Only the first Item element in the document is used. Child element names must match the
      ' DataTable column names.
      Dim xmlItem = XDocument.Parse(formxml).Descendants("Item").FirstOrDefault
      ' Rows are cleared before the XML is checked for content. A snapshot with no Item children
      ' leaves the table empty, and no record is filled.
      dt.Rows.Clear()

      Dim values = New List(Of Object)

      If (xmlItem IsNot Nothing AndAlso xmlItem.HasElements()) Then
        ' Every branch, including the Catch, adds exactly one value per column. The array passed
        ' to Rows.Add must line up with dt.Columns by position.
        For Each col As DataColumn In dt.Columns
          Dim xe = xmlItem.Element(col.ColumnName)
          Try
            If (xe IsNot Nothing) Then
              If (col.DataType.Equals(GetType(DateTime))) Then
                ' Empty or unparseable dates become Nothing so they are not handed to a DateTime
                ' column. Other values are passed as strings and converted by Rows.Add.
                If (String.IsNullOrEmpty(xe.Value) OrElse Not IsDate(xe.Value)) Then
                  values.Add(Nothing)
                Else
                  values.Add(xe.Value)
                End If
              Else
                values.Add(If(String.IsNullOrEmpty(xe.Value) AndAlso Not col.DataType.Equals(GetType(String)), Nothing, xe.Value))
              End If
            Else
              values.Add(Nothing)
            End If
          Catch ex As Exception
            values.Add(Nothing)
          End Try
        Next

        dt.Rows.Add(values.ToArray())
      End If
    End If
  End Sub
  ''' <summary>
  ''' Lista os itens de um determinado item pai
  ''' </summary>
  ''' <param name="ParentGUID">GUID do item pai</param>
  ''' <returns>Lista de objetos filhos do item pai</returns>
  ''' <remarks></remarks>
  Public Function ListByFormParentID(ByVal ParentGUID As String) As ValueObjectList Implements IAdapter.ListByFormParentID
    Dim i As Integer
    Dim objCommand As New DACommand
    Dim objRet As System.Data.DataTable
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Dim objLista As New ValueObjectList
    Try
      Dim columnNameParentGUID = Settings.GetSetting("SelbeRa.CampoParentGUID", "ParentGUID")

      ' SQL Server providers name the parent column with a "CF_" prefix. This name is used
      ' directly as the parameter name, without the QRYPref prefix that GetParameter adds.
      Select Case (New ConnectionString.Connection(Me.ConnectionAlias)).ProviderType
        Case ConnectionStringProvider.ProviderTypes.MSSQL, ConnectionStringProvider.ProviderTypes.MSSQL2012
          columnNameParentGUID = "CF_" & columnNameParentGUID
      End Select

      objCommand.CommandText = GetCommandText(GetType(Attribute.ProcGetByParent))
      objCommand.CommandType = CommandType.StoredProcedure
      objCommand.Parameters.Add(New DAParameter(columnNameParentGUID, DATypes.Varchar))
      objCommand.Parameters.Item(columnNameParentGUID).Value = ParentGUID
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objRet = objDA.ExecuteDataTable(objCommand, Alias_Renamed)
      For i = 0 To objRet.Rows.Count - 1
        objLista.Add(GetItemByRow(objRet.Rows(i)))
      Next
    Catch Exp As Exception
      Events.Raise(EventTypes.[Error], objCommand.CommandText, Exp.ToString, EventCodes.ErroOperacao, Nothing)
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return objLista
  End Function
  ''' <summary>
  ''' Retorna um objeto de base de dados utilizando os dados de um DACommand
  ''' </summary>
  ''' <param name="command">DACommand contendo CommandText e Parameters preenchidos</param>
  ''' <returns>Objeto preenchido ou Nothing se não for encontrado</returns>
  ''' <remarks></remarks>
  Public Function GetItemByCommand(ByVal command As DACommand) As IValueObject Implements IAdapter.GetItemByCommand
    Dim objRet As System.Data.DataTable
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    ' With no row returned, this empty new instance is the result, never Nothing.
    Dim objReturn As IValueObject = Me.CloneValueObject()
    Try
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objRet = objDA.ExecuteDataTable(command, Alias_Renamed)
      If Not IsNothing(objRet) Then
        If objRet.Rows.Count > 0 Then
          objReturn = GetItemByRow(objRet.Rows(0))
        End If
      End If
    Catch Exp As Exception
      Events.Raise(EventTypes.[Error], command.CommandText, Exp.ToString, EventCodes.ErroOperacao, Nothing)
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return objReturn
  End Function
  ''' <summary>
  ''' Retorna uma lista de objetos de base de dados utilizando os dados de um DACommand
  ''' </summary>
  ''' <param name="command">DACommand contendo CommandText e Parameters preenchidos</param>
  ''' <returns>Lista preenchida ou em branco se não houver resultados</returns>
  ''' <remarks></remarks>
  Public Function GetListByCommand(ByVal command As DACommand) As ValueObjectList Implements IAdapter.GetListByCommand
    Dim i As Integer
    Dim objRet As System.Data.DataTable
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Dim objReturn As New ValueObjectList
    Try
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      objRet = objDA.ExecuteDataTable(command, Alias_Renamed)
      ' An empty result gives an empty list.
      For i = 0 To objRet.Rows.Count - 1
        objReturn.Add(GetItemByRow(objRet.Rows(i)))
      Next
    Catch Exp As Exception
      Events.Raise(EventTypes.[Error], command.CommandText, Exp.ToString, EventCodes.ErroOperacao, Nothing)
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return objReturn
  End Function
  ''' <summary>
  ''' Salva um objeto na base de dados
  ''' </summary>
  ''' <param name="Item">Objeto a ser salvado</param>
  ''' <returns>Retorna o objeto atualizado com as colunas de identity</returns>
  ''' <remarks></remarks>
  Public Function Save(ByVal Item As IValueObject) As IValueObject Implements IAdapter.Save
    Dim objCommand As DACommand
    Dim objRet As System.Data.DataTable
    Dim objDA As New Data.DataAccess
    Dim Alias_Renamed As String = ""
    Try
      objCommand = GetCommand(Item)
      objCommand.CommandText = GetCommandText(GetType(Attribute.ProcSave))
      objCommand.CommandType = CommandType.StoredProcedure
      Alias_Renamed = objDA.StartSession(ConnectionAlias)
      Trace.Write("SaveForms", String.Format("objCommand.CommandText: {0}", objCommand.CommandText))
      objRet = objDA.ExecuteDataTable(objCommand, Alias_Renamed)
      ' RECUPERAR ID DO ITEM
      If IsNothing(objRet) OrElse objRet.Rows.Count.Equals(0) Then
        Dim guid = Item.GetProperty("GUID")
        Dim formAlias = objCommand.CommandText.Replace("fd_Save_", "")
        objCommand = New DACommand("frm_GetItemIdbyGUID") With {
            .CommandType = CommandType.StoredProcedure
        }
        Call objCommand.Parameters.Add(New DAParameter("@FORMALIAS", formAlias, DATypes.Varchar))
        Call objCommand.Parameters.Add(New DAParameter("@ITEMGUID", guid, DATypes.Varchar))
        ' This reuses the session opened for the save, so both lookups run on the same connection
        ' alias.
        Dim val = objDA.ExecuteScalar(objCommand, Alias_Renamed)
        Dim ypId As Integer = 0
        ' If the id lookup returns something that is not an integer, no re-read happens, and Item
        ' is returned as it was passed in.
        If Integer.TryParse(CStr(val), ypId) Then
          objCommand = New DACommand("fd_Get_" + formAlias) With {
              .CommandType = CommandType.StoredProcedure
          }
          Call objCommand.Parameters.Add(New DAParameter("@CodigoAutomatico", ypId, DATypes.Int_32))
          objRet = objDA.ExecuteDataTable(objCommand, Alias_Renamed)
        End If
      End If

      If Not IsNothing(objRet) Then
        If objRet.Rows.Count > 0 Then
          Item = GetItemByRow(objRet.Rows(0), Item)
        End If
      End If
    Catch Exp As Exception
      'grava log
      Events.Raise(EventTypes.[Error], objCommand.CommandText, Exp.ToString, EventCodes.ErroOperacao, Nothing)
    Finally
      objDA.Close(Alias_Renamed)
      objDA.Dispose()
    End Try
    Return Item
  End Function
  ''' <summary>
  ''' Retorna uma lista de objetos de base de dados utilizando um determinado comando SQL
  ''' </summary>
  ''' <param name="CommandText">Comando SQL</param>
  ''' <returns>Lista preenchida ou em branco se não houver resultados</returns>
  ''' <remarks></remarks>
  Public Function GetListBySQL(ByVal CommandText As String) As ValueObjectList Implements IAdapter.GetListBySQL
    ' The text runs as plain SQL. List passes the ProcList text through here, so that attribute
    ' holds a command executed as Text, not as a stored procedure name.
    Dim objCommand As New DACommand(CommandText) With {.CommandType = CommandType.Text}
    Return Me.GetListByCommand(objCommand)
  End Function
  ''' <summary>
  ''' Preenche um DACommand com CommandText e Parameters utilizando um objeto como fonte
  ''' </summary>
  ''' <param name="Item">Objeto utilizado como fonte dos dados</param>
  ''' <param name="OnlyPK">Boolean utilizado para gerar um command apenas com a chave primária</param>
  ''' <returns>DACommand preenchido</returns>
  ''' <remarks></remarks>
  Private Function GetCommand(ByVal Item As IValueObject, Optional ByVal OnlyPK As Boolean = False) As DACommand
    Trace.Write("SaveForms", "getcommand start")
    Dim i As Integer
    Dim objCommand As New DACommand
    Dim objParameter As New DAParameter
    Dim objProperties As Reflection.PropertyInfo() = Item.GetType.GetProperties
    Trace.Write("SaveForms", String.Format("objProperties.Length: {0}", objProperties.Length))
    For i = 0 To objProperties.Length - 1
      objParameter = GetParameter(objProperties(i).Name, Item)
      If Not IsNothing(objParameter) Then
        ' With OnlyPK, only IsPK properties are sent. Without it, every savable property is sent.
        If (OnlyPK AndAlso Not IsNothing(GetCustomAttribute(GetType(Attribute.IsPK), objProperties(i).Name))) OrElse Not OnlyPK Then
          objCommand.Parameters.Add(objParameter)
        End If
      End If
    Next
    ' A delete or load by key with no IsPK property would match nothing specific, so this stops
    ' before any command runs.
    If OnlyPK AndAlso objCommand.Parameters.Count = 0 Then
      Throw New AdapterException(SelbeRa.Management.MngGlossary.GetText("T107") & " " & VOType.Name)
    End If
    Trace.Write("SaveForms", "getcommand end")
    Return objCommand
  End Function

  Public Function CloneValueObject() As IValueObject Implements IAdapter.CloneValueObject
    Dim objReturn As IValueObject
    ' CreateInstance needs a public parameterless constructor on the value-object type.
    objReturn = VOType.Assembly.CreateInstance(VOType.FullName)
    Return objReturn
  End Function
  ''' <summary>
  ''' Gera um objeto DAParameter com seu valor preenchido para uma determinada prop\riedade de objeto
  ''' </summary>
  ''' <param name="PropertyName">Nome da propriedade</param>
  ''' <param name="Item">Objeto de origem</param>
  ''' <returns>DAParameter</returns>
  ''' <remarks></remarks>
  Private Function GetParameter(ByVal PropertyName As String, ByRef Item As IValueObject) As DAParameter
    ' Properties marked NonSave never become parameters, not even as primary keys.
    If IsNothing(GetCustomAttribute(GetType(Attribute.NonSave), PropertyName)) Then
      Dim strParameterName As String = Constants.QRYPref(ConnectionAlias) & GetFieldName(PropertyName)
      Dim objParameterType As DATypes
      Dim objParameterValue As Object
      Dim ValueObjectPropName As String = Settings.GetSetting("SelbeRa.CampoUsuario ", "CodigoUsuario")
      ' A parameter whose prefixed name matches the configured user field, compared
      ' case-insensitively, always gets the current user id. The property's own value is ignored.
      If strParameterName.ToLower = String.Concat(Constants.QRYPref(ConnectionAlias).ToLower(), ValueObjectPropName.ToLower()) Then
        objParameterValue = SelbeRa.Management.DataTools.CurrentUserId
      Else
        objParameterValue = Item.GetType.GetProperty(PropertyName).GetValue(Item, Nothing)
      End If
      objParameterType = GetParameterType(PropertyName)
      Dim objReturn As New DAParameter(strParameterName, objParameterType)
      ' Char becomes NChar whenever the provider's parameter prefix is not "@". Size, Scale and
      ' Precision attributes are applied only to non-Char types.
      If objParameterType = DATypes.Char AndAlso Not Constants.QRYPref(ConnectionAlias).ToUpper().Equals("@") Then
        objReturn.DbType = DATypes.NChar
      ElseIf objParameterType = DATypes.Char Then
        objReturn.DbType = DATypes.Char
      Else
        Dim objParameterSize As Object
        objParameterSize = GetCustomAttribute(GetType(Attribute.Size), PropertyName)
        If Not IsNothing(objParameterSize) Then
          objReturn.Size = CType(objParameterSize, Attribute.Size).Size
        End If
        objParameterSize = GetCustomAttribute(GetType(Attribute.Scale), PropertyName)
        If Not IsNothing(objParameterSize) Then
          objReturn.Scale = CType(objParameterSize, Attribute.Scale).Scale
        End If
        objParameterSize = GetCustomAttribute(GetType(Attribute.Precision), PropertyName)
        If Not IsNothing(objParameterSize) Then
          objReturn.Precision = CType(objParameterSize, Attribute.Precision).Precision
        End If
      End If
      objReturn.Value = MakeValue(objParameterValue)
      Return objReturn
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Verifica se um determinado valor é nulo ou não e aplica as correções necessárias
  ''' </summary>
  ''' <param name="varValue">Valor orginal</param>
  ''' <returns>Valor corrigido</returns>
  ''' <remarks></remarks>
  Private Function MakeValue(ByVal varValue As Object) As Object
    ' Nothing, the default Date (0001-01-01) and Guid.Empty are all sent as DBNull, so unset
    ' values are stored as NULL.
    If varValue Is Nothing Then
      varValue = DBNull.Value
    Else
      Select Case varValue.GetType.Name.ToUpper
        Case Is = "DATETIME", "DATE"
          If varValue = New Date Then
            varValue = DBNull.Value
          End If
        Case Is = "GUID"
          If varValue Is Nothing OrElse CType(varValue, Guid).Equals(Guid.Empty) Then
            varValue = DBNull.Value
          End If
      End Select
    End If
    Return varValue
  End Function
  ''' <summary>
  ''' Verifica o nome do campo em que está linkada uma propriedade (default é o nome da propriedade)
  ''' </summary>
  ''' <param name="PropertyName">Nome da propriedade</param>
  ''' <returns>Nome do campo</returns>
  ''' <remarks></remarks>
  Private Function GetFieldName(ByVal PropertyName As String) As String
    Dim ObjRet As Object = GetCustomAttribute(GetType(Attribute.FieldName), PropertyName)
    Dim strRet As String
    strRet = PropertyName
    ' With no FieldName attribute, the column name is the property name.
    If Not IsNothing(ObjRet) Then strRet = CType(ObjRet, Attribute.FieldName).FieldName
    Return strRet
  End Function

  ''' <summary>
  ''' Retorna um objeto preenchido com os dados vindos de uma linha de DataTable
  ''' </summary>
  ''' <param name="Row">Linha com os dados</param>
  ''' <returns>Objeto preenchido</returns>
  ''' <remarks></remarks>
  Private Function GetItemByRow(ByVal Row As System.Data.DataRow, Optional Item As IValueObject = Nothing) As IValueObject
    Dim objItem As IValueObject
    Dim objPropertyInfo() As PropertyInfo
    If IsNothing(Item) Then objItem = CloneValueObject() Else objItem = Item
    objPropertyInfo = objItem.GetType.GetProperties
    Dim strColumnName As String
    Dim i As Integer
    Dim objValue As Object
    For i = 0 To objPropertyInfo.Length - 1
      strColumnName = GetFieldName(objPropertyInfo(i).Name)
      ' Only writable properties with a matching column are filled. DBNull leaves the property as
      ' it was.
      If objPropertyInfo(i).CanWrite AndAlso Row.Table.Columns.Contains(strColumnName) AndAlso Not IsNothing(Row.Item(strColumnName)) Then
        If Row.Item(strColumnName) IsNot DBNull.Value Then
          objValue = Row.Item(strColumnName)
          ' A value that cannot be assigned is logged per property. The remaining properties are
          ' still filled.
          Try
            objItem.SetProperty(objPropertyInfo(i).Name, objValue)
          Catch exp As Exception
            Events.Raise(EventTypes.[Error], "GetItemByRow: " & objPropertyInfo(i).Name, exp.ToString, EventCodes.ErroOperacao, Nothing)
          End Try
        End If
      End If
    Next
    Return objItem
  End Function
  ''' <summary>
  ''' Recupera o tipo da propriedade em forma de DATypes
  ''' </summary>
  ''' <param name="PropertyName">Nome da propriedade</param>
  ''' <returns>DATypes</returns>
  ''' <remarks></remarks>
  Private Function GetParameterType(ByVal PropertyName As String) As DATypes
    Dim objDBType As Attribute.DbType
    objDBType = CType(GetCustomAttribute(GetType(Attribute.DbType), PropertyName), Attribute.DbType)
    If IsNothing(objDBType) Then
      Select Case Type.GetTypeCode(VOType.GetProperty(PropertyName).PropertyType)
        Case TypeCode.String : Return DATypes.Varchar
        Case TypeCode.Int32 : Return DATypes.Int_32
        Case TypeCode.DateTime : Return DATypes.DateTime
        Case TypeCode.Char : Return DATypes.Char
        Case TypeCode.Int16 : Return DATypes.Int_16
        Case TypeCode.Boolean : Return DATypes.Bit
        Case TypeCode.Byte : Return DATypes.Byte
        Case TypeCode.Decimal : Return DATypes.Decimal
        Case TypeCode.Double : Return DATypes.Double
        Case TypeCode.Int64 : Return DATypes.SignedInt64
        Case TypeCode.Object : Return DATypes.[Object]
        Case TypeCode.SByte : Return DATypes.SInt_8
        Case TypeCode.Single : Return DATypes.Single
        Case TypeCode.UInt16 : Return DATypes.UInt_16
        Case TypeCode.UInt32 : Return DATypes.UInt_32
        Case TypeCode.UInt64 : Return DATypes.UInt_64
      End Select
    Else
      ' A DbType attribute overrides the mapping inferred from the property's type code.
      Return objDBType.DbType
    End If
  End Function
  ''' <summary>
  ''' Rotina para recuperar um objeto de configuração da tabela
  ''' </summary>
  ''' <param name="AttributeType">Tipo do objeto</param>
  ''' <param name="PropertyName">Nome da propriedade (opcional)</param>
  ''' <returns>Objeto</returns>
  ''' <remarks>Caso a propriedade for branco o método recupera a configuração da tabela, se indicado recupera a configuração de uma determinada propriedade</remarks>
  Private Function GetCustomAttribute(ByVal AttributeType As Type, Optional ByVal PropertyName As String = "") As Object
    Dim Ret As Object = Nothing
    Dim retCol As Object()
    ' A blank name reads attributes declared on the class. Otherwise it reads the named property's
    ' attributes. Inherited attributes are included, and only the first match is used.
    If PropertyName.Trim = "" Then
      retCol = VOType.GetCustomAttributes(AttributeType, True)
    Else
      retCol = VOType.GetProperty(PropertyName).GetCustomAttributes(AttributeType, True)
    End If
    If Not IsNothing(retCol) Then
      If retCol.Length > 0 Then
        Ret = retCol(0)
      End If
    End If
    Return Ret
  End Function
  ''' <summary>
  ''' Retorna o CommandText de um objeto de configuração
  ''' </summary>
  ''' <param name="AttributeType">Tipo de objeto de configuração</param>
  ''' <returns>CommandText ou Nothing</returns>
  ''' <remarks>Caso o tipo não seja encontrado ou retorne branco é lançado um erro</remarks>
  Private Function GetCommandText(ByVal AttributeType As System.Type) As String
    Dim Ret As Attribute.ICommandText
    Ret = GetCustomAttribute(AttributeType)
    If IsNothing(Ret) OrElse IsNothing(Ret.CommandText) OrElse Ret.CommandText.Trim = "" Then
      Throw New AdapterException(SelbeRa.Management.MngGlossary.GetText("T105") & " " & AttributeType.Name & SelbeRa.Management.MngGlossary.GetText("T106") & " " & objType.FullName)
    Else
      Return Ret.CommandText
    End If
  End Function

  ''' <summary>
  ''' Propriedade que guarda o objeto de dados utilizado pelo Adapter
  ''' </summary>
  ''' <value>System.Type</value>
  ''' <returns>System.Type</returns>
  ''' <remarks></remarks>
  Private ReadOnly Property VOType() As System.Type
    Get
      Dim obj As Object
      obj = objType
      ' Every reflective member depends on this. Using the adapter before a type is set throws
      ' here.
      If IsNothing(objType) Then
        Throw New AdapterException(SelbeRa.Management.MngGlossary.GetText("T108"))
      Else
        Dim t As Type
        t = CType(obj, Type)
        Return t
      End If
    End Get
  End Property
  ''' <summary>
  ''' Retorna uma lista com os dados do ValueObject
  ''' </summary>
  ''' <returns>ValueObjectList</returns>
  ''' <remarks></remarks>
  Public Function List() As ValueObjectList Implements IAdapter.List
    Return GetListBySQL(GetCommandText(GetType(Attribute.ProcList)))
  End Function
End Class
