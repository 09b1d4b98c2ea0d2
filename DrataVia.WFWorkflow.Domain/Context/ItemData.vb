' Resolves context values for workflow item data. It handles the literal keywords TRUE, FALSE and
' EMPTY, and bracketed names that are read from the current item's attachment data through
' AttachmentData.ReadAttachmentValue. Listing delegates to ContextManager.ListProcessContextData
' for the current process, and the provider has no functions. Lookups depend on ContextManager's
' current item, subprocess and activity ids.
Imports DrataVia.Library.ContextManagement

Namespace Context
    Public Class ItemData
        Inherits ContextReplacementProviderBase
        Public Overrides ReadOnly Property Identifier() As String
            Get
                Return "CTXWORKFLOWDATA"
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Priority() As Integer
            Get
                Return 100
            End Get
        End Property

        Public Overrides Function ListContextVariables() As IEnumerable(Of ContextVariable)
            ' Like ActivityExec, process ids below 2 list nothing and return Nothing.
            If ContextManager.CurrentProcessId < 2 Then Return Nothing
            Return ContextManager.ListProcessContextData(ContextManager.CurrentProcessId)
        End Function

        Public Overrides Function ExecuteFunction(functionText As String) As Object
            Return Nothing
        End Function

        Public Overrides Function GetContextValue(contextValueName As String) As Object

            ' The keywords are checked before the item guard, so they resolve even with no current
            ' workflow item; matching ignores case, so "true" returns Boolean True and "Empty"
            ' returns an empty string.
            If contextValueName.Equals("TRUE", StringComparison.InvariantCultureIgnoreCase) Then Return True
            If contextValueName.Equals("FALSE", StringComparison.InvariantCultureIgnoreCase) Then Return False
            If contextValueName.Equals("EMPTY", StringComparison.InvariantCultureIgnoreCase) Then Return String.Empty

            ' Only an id of exactly 0 stops here; every other name needs a current workflow item.
            If ContextManager.CurrentItemWorkflowId = 0 Then Return Nothing

            Try
                ' Verificar se é uma variável de tabela
                If Not contextValueName.Contains("["c) AndAlso Not contextValueName.Contains("]"c) Then
                    Return Nothing
                Else
                    'Busca de campo de uma linha de tabela
                    Dim tableName As String = DrataVia.Library.Text.GetEnclosedContent(contextValueName, "[", "]", 0, False)
                    Dim campoText As String = contextValueName.Substring(contextValueName.IndexOf("[") + 1)
                    Return AttachmentData.ReadAttachmentValue(ContextManager.CurrentItemWorkflowId, _
                                                                        tableName, _
                                                                        ContextManager.CurrentSubProcessId, _
                                                                        campoText, _
                                                                        ContextManager.CurrentActivityId)
                End If
            Catch ex As Exception
                ' Any failure is raised as a SoftException monitoring event with code 111000 and
                ' the full exception text, and the caller gets Nothing instead of the exception.
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.SoftException, "ContextProviders.ItemData.GetContextValue", ex.ToString, CType(111000, DrataVia.Monitoring.EventCodes), Nothing)
                Return Nothing
            End Try

        End Function
    End Class
End Namespace
