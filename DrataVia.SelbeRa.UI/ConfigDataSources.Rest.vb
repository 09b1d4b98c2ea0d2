Imports DrataVia.Objects
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.WFWorkflow.Objects

Namespace DrataVia.SelbeRa.UI

    ''' <summary>
    ''' The designer's test call of a REST data source runs through the same RestApiClient as the
    ''' form's data sources; its extra arrays come back into anexoArrays.
    ''' </summary>
    Partial Public Class ConfigDataSources

        Private Function Execute(config As RestApi, itemParams As Execucao.ItemParametro) As RestApiClient.RestApiResponse
            strNomeMethod = config.Name
            Dim client As New RestApiClient With {.anexoArrays = anexoArrays}
            Execute = client.Execute(config, itemParams)
            anexoArrays = client.anexoArrays
        End Function

        Private Shared Function SanitizeElementName(name As String) As String
            Return RestApiClient.SanitizeElementName(name)
        End Function

    End Class

End Namespace
