' Feeds AjaxControlToolkit CascadingDropDown controls through a script-enabled ASP.NET web
' service, and also encrypts query strings for a logged-in user. Each dropdown method parses the
' parent selections from knownCategoryValues into a lookup, reads one integer key from it, and
' returns an empty array when that key is 0. GetProcessos and GetEtapas also return nothing
' without a current user with a positive Id, and use their own category to choose between
' user-scoped listings and general configuration lists. The remaining methods read the key stored
' under "undefined" and list configuration items for it.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports AjaxControlToolkit
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Library

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<System.Web.Script.Services.ScriptService()>
Public Class WFlowServices
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function EncQueryString(ByVal strInformation As String) As String
        ' Without a current user with a positive Id, an empty string comes back instead of an
        ' encrypted value, so anonymous callers get nothing usable.
        If ValdaRex.Management.Settings.CurrentUser Is Nothing OrElse ValdaRex.Management.Settings.CurrentUser.Id <= 0 Then Return String.Empty
        Return Encryption.EncQueryStr(strInformation)
    End Function
    <WebMethod()> _
    Public Function GetProcessos(knownCategoryValues As String, category As String) As CascadingDropDownNameValue()
        ' The key is the value the parent dropdown posted under its "FullArea" category, converted
        ' implicitly from text to Integer.
        Dim contextKey As Integer = CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)("FullArea")
        Dim values As New List(Of CascadingDropDownNameValue)()
        If Not ValdaRex.Management.Settings.CurrentUser Is Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 AndAlso contextKey <> 0 Then
            Dim oProcessos As IEnumerable(Of Objects.Processo)
            ' This control's own category picks a listing scoped to the current user; any other
            ' category falls back to the general process list for the key.
            Select Case category
                Case "CxEntrada"
                    oProcessos = Listagens.CaixadeEntrada.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case "CxMeusProcessos"
                    oProcessos = Listagens.MeusProcessos.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case "CxObservadores"
                    oProcessos = Listagens.Observadores.ListProcessos(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case Else
                    oProcessos = Services.Processo.List(contextKey, False)
            End Select
            ' Each item becomes one dropdown entry, with Nome as the displayed text and Id as the
            ' value.
            For i As Integer = 0 To oProcessos.Count - 1
                values.Add(New CascadingDropDownNameValue(oProcessos(i).Nome, oProcessos(i).Id))
            Next
        End If
        Return values.ToArray()
    End Function
    <WebMethod()> _
    Public Function GetEtapas(knownCategoryValues As String, category As String) As CascadingDropDownNameValue()
        Dim kcv = CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)
        Dim contextKey As Integer
        Dim contextKeyType As String = Nothing
        ' The raw string is searched in this order and the first category name found wins. For
        ' example, "CxEntrada:5;" selects "CxEntrada" and gives contextKey 5; when no name
        ' matches, the "undefined" entry is used.
        If (knownCategoryValues.IndexOf("CxEntrada") <> -1) Then
            contextKeyType = "CxEntrada"
        ElseIf (knownCategoryValues.IndexOf("CxMeusProcessos") <> -1) Then
            contextKeyType = "CxMeusProcessos"
        ElseIf (knownCategoryValues.IndexOf("CxObservadores") <> -1) Then
            contextKeyType = "CxObservadores"
        End If

        If (Not String.IsNullOrWhiteSpace(contextKeyType)) Then
            contextKey = kcv(contextKeyType)
        Else
            contextKey = kcv("undefined")
        End If

        Dim values As New List(Of CascadingDropDownNameValue)()
        If Not ValdaRex.Management.Settings.CurrentUser Is Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 AndAlso contextKey <> 0 Then
            Dim oEtapas As IEnumerable(Of EtapaProcesso)
            ' The key comes from whichever parent category was found above, but the listing is
            ' chosen by this control's own category, so the two can differ.
            Select Case category
                Case "CxEntrada"
                    oEtapas = Listagens.CaixadeEntrada.ListEtapas(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case "CxMeusProcessos"
                    oEtapas = Listagens.MeusProcessos.ListEtapas(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case "CxObservadores"
                    oEtapas = Listagens.Observadores.ListEtapas(ValdaRex.Management.Settings.CurrentUser.Id, contextKey)
                Case Else
                    oEtapas = Services.Processo.Configuration.Etapa.List(contextKey)
            End Select
            For i As Integer = 0 To oEtapas.Count - 1
                values.Add(New CascadingDropDownNameValue(oEtapas(i).Nome, oEtapas(i).Id))
            Next
        End If
        Return values.ToArray()
    End Function

    <WebMethod()> _
    Public Function GetPrazos(knownCategoryValues As String, category As String) As CascadingDropDownNameValue()
        Dim contextKey As Integer = CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)("undefined")
        Dim values As New List(Of CascadingDropDownNameValue)()
        ' Unlike GetProcessos and GetEtapas, this only requires a nonzero key.
        If contextKey <> 0 Then
            Dim oPrazos As IEnumerable(Of Prazo) = Services.Processo.Configuration.Prazo.List(contextKey)
            For i As Integer = 0 To oPrazos.Count - 1
                values.Add(New CascadingDropDownNameValue(oPrazos(i).Nome, oPrazos(i).Id))
            Next
        End If
        Return values.ToArray()
    End Function
    <WebMethod()> _
    Public Function GetDados(knownCategoryValues As String, category As String) As CascadingDropDownNameValue()
        Dim contextKey As Integer = CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)("undefined")
        Dim values As New List(Of CascadingDropDownNameValue)()
        ' The result maps each attachment alias, or an activity Id, to a display label; the first
        ' label stored for a key is kept.
        If contextKey <> 0 Then
            Dim oAtividades = Services.Processo.Configuration.Atividade.List(contextKey, "", "", Nothing)
            Dim oDadosDict As New Dictionary(Of String, String)
            Dim oNomes As New List(Of String)
            Dim elementName As String
            Dim elementValue As String
            ' Only activities that have at least one attachment contribute entries.
            For Each oAtividade As Atividade In oAtividades.Where(Function(a) Not a.Anexos Is Nothing AndAlso a.Anexos.Count > 0).Select(Function(a) a)
                For k As Integer = 0 To oAtividade.Anexos.Count - 1
                    elementName = Nothing
                    elementValue = Nothing
                    If Not String.IsNullOrWhiteSpace(oAtividade.Anexos(k).AliasAnexo) Then
                        elementName = oAtividade.Anexos(k).AliasAnexo
                        elementValue = oAtividade.Nome
                        ' Labels must be unique. A repeated activity name gets the alias part
                        ' after the first underscore appended, or the whole alias if there is
                        ' none. For example, aliases "doc_A" then "doc_B" on activity "Review"
                        ' give "Review" and "Review [B]".
                        If (oNomes.Contains(elementValue)) Then
                            If (oAtividade.Anexos(k).AliasAnexo.Contains("_")) Then
                                elementValue = $"{elementValue} [{oAtividade.Anexos(k).AliasAnexo.Substring(oAtividade.Anexos(k).AliasAnexo.IndexOf("_") + 1)}]"
                            Else
                                elementValue = $"{elementValue} [{oAtividade.Anexos(k).AliasAnexo}]"
                            End If
                            ' If the disambiguated label is still taken, this attachment is
                            ' skipped entirely.
                            If (oNomes.Contains(elementValue)) Then Continue For
                        End If


                        oNomes.Add(elementValue)
                    Else
                        ' An attachment without an alias is keyed by the activity Id as text and
                        ' labelled "Nome [Id]". This label is not added to oNomes, so aliased
                        ' labels are never checked against it.
                        elementName = oAtividade.Id
                        elementValue = $"{oAtividade.Nome} [{oAtividade.Id}]"
                    End If
                    If oDadosDict.ContainsKey(elementName) = False Then
                        oDadosDict.Add(elementName, elementValue)
                    End If
                Next
            Next

            For Each key As String In oDadosDict.Keys
                ' The label is shown as the dropdown text, and the alias or Id is sent back as the
                ' value.
                values.Add(New CascadingDropDownNameValue(oDadosDict.Item(key), key))
            Next
        End If
        Return values.ToArray()
    End Function
    <WebMethod()> _
    Public Function GetEntradas(knownCategoryValues As String, category As String) As CascadingDropDownNameValue()
        Dim contextKey As Integer = CascadingDropDown.ParseKnownCategoryValuesString(knownCategoryValues)("undefined")
        Dim values As New List(Of CascadingDropDownNameValue)()
        If contextKey <> 0 Then
            ' Entry points are listed for the key, with 0 passed as the second argument, and each
            ' one is mapped to its Nome and Id.
            Dim oPontosEntrada As IEnumerable(Of PontoEntrada) = Services.Processo.Configuration.PontoEntrada.List(contextKey, 0)
            For i As Integer = 0 To oPontosEntrada.Count - 1
                values.Add(New CascadingDropDownNameValue(oPontosEntrada(i).Nome, oPontosEntrada(i).Id))
            Next
        End If
        Return values.ToArray()
    End Function
End Class
