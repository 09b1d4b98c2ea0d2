Imports System.Web
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management

Namespace Workflow.Providers
    ''' <summary>
    ''' Decides whether a form field must be kept out of public views and queries.
    ''' </summary>
    Public Class SensibleDataProvider
        Inherits DrataVia.WFWorkflow.Objects.SensibleDataSource

        ''' <summary>
        ''' Este método é responsável por definir se a identificação passada é de um
        ''' dado que contém informações sensíveis, ou seja, dados que não devem ser
        ''' mostrados ou utilizados para visualizações públicas ou consultas.
        ''' </summary>
        ''' <param name="identifier">
        ''' Identificação no formato [ModúloID]TIPODADO[ID] 
        ''' no Formato DATA:[237DF893-9128-441C-BB98-D638CE041B83]Form/%%IDItemUsuário%%
        ''' </param>
        Public Overrides Function IsSensibleData(identifier As String) As Boolean
            Try
                ' Identifiers of any other kind are never treated as sensitive.
                If (Not identifier.StartsWith("DATA:")) Then
                    Return False
                End If

                ' The form name is the text between "]" and "/", so "DATA:[...]Form/%%Email%%"
                ' gives "Form".
                Dim formName As String = DrataVia.Library.Text.GetEnclosedContent(identifier, "]", "/", 0, False)
                ' The field name is the text after the last "/" without "@" and "%%", so the same
                ' example gives "Email".
                Dim fieldName As String = identifier.Substring(identifier.LastIndexOf("/") + 1).Replace("@", String.Empty).Replace("%%", String.Empty)

                ' Dados Inválidos
                '-------------------------------------------------------------------------------
                If (String.IsNullOrWhiteSpace(formName) OrElse String.IsNullOrWhiteSpace(fieldName)) Then
                    Return False
                End If

                ' Recupera resultado do cache, para eviar processamento caso o campo já tenha sido verificado
                ' anteriormente.
                '-------------------------------------------------------------------------------
                Dim cacheKey As String = $"Lorvavex.Forms.SensibleData.{formName}.{fieldName}"
                ' The cache is read only inside a request, but the result is saved to it either
                ' way.
                If HttpContext.Current IsNot Nothing Then
                    Dim cacheValue As Object = CacheManagement.GetFromCache(cacheKey)
                    If (cacheValue IsNot Nothing) Then
                        Return CBool(cacheValue)
                    End If
                End If

                ' Por padrão, dados não são considerados sensíveis
                '-------------------------------------------------------------------------------
                Dim value As Boolean = False

                ' Busca formulário com as informações solicitadas
                '-------------------------------------------------------------------------------
                Dim finfo As Lorvavex.Forms.Objects.PublishedForm = PublishedForm.GetLastPublished(formName)
                ' Without a published form the field is not sensitive.
                If (finfo IsNot Nothing) Then
                    ' Obtém informações da configuração, quer informar se o campo é sensível ou não
                    '-------------------------------------------------------------------------------
                    Dim campos As IEnumerable(Of Structs.ControlConfig) = ConfigurationManager.GetFieldsConfiguration(finfo, False)
                    ' The first field whose alias matches, ignoring case, decides the answer.
                    Dim campo As Structs.ControlConfig = (From f In campos
                                                          Where f.Apelido.Equals(fieldName, StringComparison.OrdinalIgnoreCase)
                                                          Select f).FirstOrDefault
                    ' Caso a informação exista, retorna se é sensível ou não
                    If (campo IsNot Nothing) Then
                        ' This returns before the cache write, so only "not sensitive" results for
                        ' missing forms or fields are ever cached.
                        Return campo.Sensivel
                    End If
                End If

                ' Registra valor no cache, para que não seja necessário realizar todo o processo
                '-------------------------------------------------------------------------------
                CacheManagement.SaveToCache(cacheKey, value)

                Return value

            Catch ex As Exception
                ' Logged as critical because any error here counts the field as not sensitive.
                Events.Raise(EventTypes.Critical, "Forms.IsSensibleData", ex.ToString, EventCodes.ErroInterno, Nothing)
                Return False
            End Try
        End Function

    End Class
End Namespace
