' A context replacement provider that offers one boolean variable per item returned by
' Atividade.List for the current process, and evaluates the ISACTIVITYEXECUTED function those
' variables stand for. ListContextVariables puts the call into each variable's Path as
' "%#ISACTIVITYEXECUTED(id)#%". ExecuteFunction expects that call text without the %# #%
' delimiters. It reads the id back and asks ItemExecucao.AtividadeExecutada using ContextManager's
' current workflow item, subprocess and step item ids. GetContextValue always returns Nothing, so
' the provider contributes only through its variables and its function. Every value it reads comes
' from the ambient ContextManager, so the current process and item must be set before listing or
' evaluating.
Imports DrataVia.Library.ContextManagement
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects

Namespace Context
    Public Class ActivityExec
        Inherits ContextReplacementProviderBase

        Public Overrides ReadOnly Property Identifier() As String
            Get
                Return "CTXACTIVITY"
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Priority 50 is below ItemInfo's 90 and ItemData's 100; the order among providers follows
        ''' from how the caller uses this number.
        ''' </summary>
        Public Overrides ReadOnly Property Priority() As Integer
            Get
                Return 50
            End Get
        End Property

        Public Overrides Function ListContextVariables() As IEnumerable(Of ContextVariable)
            ' Process ids below 2 yield Nothing rather than an empty list, so callers must handle
            ' a null sequence; CurrentProcessId 0 or 1 lists no variables at all.
            If ContextManager.CurrentProcessId < 2 Then Return Nothing

            Dim retList As New List(Of ContextVariable)

            ' Empty strings and Nothing are passed for the remaining arguments of Atividade.List;
            ' each returned item becomes exactly one variable keyed by its Id and labelled with
            ' its Nome.
            For Each RuleItem In Atividade.List(ContextManager.CurrentProcessId, "", "", Nothing)
                ' Category, Description and Name come from glossary texts, with Nome formatted
                ' into the {0} slot of the latter two. Path embeds the numeric Id, so Id 17 gives
                ' %#ISACTIVITYEXECUTED(17)#%, which ExecuteFunction later parses back. The icon is
                ' an inline base64 PNG data URI, hence IsBase64Icon is True.
                retList.Add(New ContextVariable With {.Category = MngGlossary.GetText("actexec"),
                                                .ContextIdentifier = RuleItem.Id.ToString,
                                                .Description = String.Format(MngGlossary.GetText("ruleactv"), RuleItem.Nome),
                                                .Icon = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAIUAAACFCAMAAABCBMsOAAAALHRFWHRDcmVhdGlvbiBUaW1lAHNleCAxNiBmZXYgMjAyNCAxMToyOTozMiAtMDMwMJ52KQ0AAAAHdElNRQfoAhAOMw2cXgM3AAAACXBIWXMAAAsSAAALEgHS3X78AAAABGdBTUEAALGPC/xhBQAAAv1QTFRF/v7++vz59vr06/To4u3d2OjS0eLMzd7Iyt3DxNbAw9W/xtrB2ObU4Oza6vPo9Pny+Pz2/P368vjwzeHFw9i9rs2klsGFhLdtb6xTXqM6T5wgQpgAOpQANJIALJEAPpYASJoAV6AwbapRgbVqqsydvdW10+XN6fHl8Pbt1uXQutWwoMaOhrhxb6xWWaA1R5gaRpUYSZYjTpgtT5gwUpo0VJo2VZs4UJkxS5glVJ4xsdCl0OLJ3urYpsqZerFjaKZNXJ9BVpw5ZKNKdq5dmcOH5vDhvtizkLqBcaldXqBEVZw2aqVThLNztNGp9vz18fju0eTJsM6mk7uFVJ4uS5goTZkmjbl+qsmgxt296vTm1OXNhbV0YaNFSpkcTZgpS5cp7vXs5/DkfrJqUJotUZsrW6A9bqlZdKphc6xecKlZbalVXqFCWJ403urcjLp6VJszbaVaeK5kgLJtibZ5rc2huNWtwty4vNaxttSqr9GipMeUlLuGirh5e69oZ6NQWZ48RJYOwNm23uzZnMWLlMCC6PHj+Pr22ujUgbRtyuDBSpoNebFf1OPP+fn53OrWwNe3kL19RpYcW55ApMmVZ6hHnMKN5u/krsulUp0pSpghlr6JmsKMg7Vy5O/f7fTpttGsT5wnhLVxU5ww1ujQkr2EaahQpcaZwdm5xNy61ujOkb2BXaE9UZwtjrx8mMGJksCAudKxuNOtW6A6msSIosWWyN6+R5UgzuDIRZYUncWN5PDeQJQAPJMAibl1rMmh8/Pz4uLi29vb09PTk5OTaGhoc3Nzi4uLw8PDss2qRZgNy8vLe3t7ZWVls7OzTJohSZgUu7u7o6OjstCom5ub6+vrgrJxaalLg4ODq6urfa9sXFxc4+/gcadfUlJSjLt37PPpmL2MX6Q/4evd5e7gxdq9drBddK5ZksB/iLpyjr16wde5SJYbncKQgLJqiLd1lb6Ft9SucKtWzOHCVJ0roMKUcqxZQpUJl7yMlL6Dj7iDfq5xUZ4nUZ4bhbN1oMSSB3dDjAAAAAF0Uk5TAEDm2GYAAA7vSURBVHja7Vt5VFNXGs8LSHGKYKBate10ikHAhUryXgIoYnAF3FBURJYIrmCLWFqpRalaglSDe2vctRVra63OSKutNntikxcNBk2aqeNo7W7Xqe3sZ96avJdcsgF1/vA7Hk8O9777fvfbv3u/x+Hcp/t0n+5Tz9KCuE/vNQSMen3/36Lp9xoEp+XqIxtXJd5rFE3/+UWw6Itw6B5C4HHDmj/eJkIk49pi7xWGeaPqhtVP3g6LECR38bkZfe8BhMZjc/dMqaxKF8AijODSqn2nAezoUWTT+zz084DdirRSMYyICEKEafGvRnE9J874OiKR1yMQ+kZHDX37X+cFMI2AwlH66IUmTyUd9u8B/Ihb3a8zPGnEsAGzU2GRJyFITnmkJzMmLSxT3Hx73YLuNqEhX2VLRCCCi8/t92L+P0fi/KraNLE7HRsvPHNxA+KWBCwWpOcSv4SXxiR4M75xyTacSUhu1sw4WXeBaBw6KVshpjEgZS8eGrGVv6QM+6nYeSY5xht03Io0fDYCFzR8WxvVLWKRJZ+JTyulMMDCs4/cvXMqsiX8H48jgsv1WyYATEH2fE4ZNV+cdnPS7W4QS2zk/BcF5JoIXHGk+GrrQ+9Pwyzm18cqsu4UTQM9AtUtPlFB8Q4RfxM/9EZXrTYs49o22jcgDWtX7jhO/n3arx/V8DszxcT8+sU5CG1PpYP+PrprUlnfv1jsMofiL+v60Lvi3vluho+lb7T1z5LQmgQ3HP6pC9yAZszPoSwDEaR9VtjoVngo3LczgJI2j19eQOGoblhSF7IL6xuxr5oSr7Dkbv6nLN/kd3NQ9O2Vl0mNwhSq8ocDoYHgxtWXkLJFvrk587Y06AWmbW69S6+Q9uMP0aGAmNZ2+Cy5BHyiht8Ukn4lrnrmCMXNtPipwe+Dw2teo4BJdjbUFIZq8lDTM5RmIaXZ/GnBPs5bv7Ga4kTuxhldMDTpXsrKEHHlUG6QD+9/eiz5sDDl5PouWXtibVYquR3JuJ+CiyoT9jaQ8hSnZIZ30fNJJ457l+RG7pqWoB68shsm49HuzHDfU+UYQXK5rynTt8STW4J/ueNnNSZBbXcFpGIu2rvfN1yNiSBNh08YdXmkksEvzw3cbTS9riCx57w5wfdMjcGJYuQ0G31Om85fS3JDMGJVoEoW83MJCUJSv9/PVKMZRXU6Haq3+J7HHVZFKDuimLM+QBQZR0vJJ8p/8jfVqsNBYP+1+5kYdudvhEzE23cFxoyW8hPEA6mVz/q1bwsBAkNh8zdzSP2ThL6X5q0LBEZsZjYhQzi9nz9NkqptKAXDrunwbdDcYz8SHIZF5QHYCa9lWS6hFaXfA2bzlErqF6RUaSxavY4kVG+wmFRS2mBlrmkMyBmHEDLM/+A/yifVEmUPIjpaBNicymIk9gwp1Raz0+nU0YTZyXWzQ9NB4FCaLBpvD5K4UUTIRDR4tF8UUQPJuYsyAfJQ2XR6m1rOURpteh2A9AYr5jhUDj2q1Xjtoe+oowjBjVlb/DGjcQeZxOfG3/JmhdqGm4TBqLGZdaRxsAhzHDqz1qjR6rEfBpM3mzfkEOYqONzkB0XkNWJiafZFbicgUJ3drkNRHZBQchSfZfASCm/IUiL3gi8l+NbkA3NfxrkGn5jvfVqksulJPXA6O8FA4KBGUZ3WC0bMrreE+B7Pz/Qd1WZ8V4CXfmWVp72G5FY96uPtALZYvILLkJUjCdd1M8MXCN7BLDyMISUvNHqNQRp7UCB0eqO3uc69hDtE5NKeeT5QJN2Zjc8S7swH+De5xRwEDFTf7g2CE/dtGo5i9spmHyiOX/0GV5+C4aNAox3tQfBCp1UBkg7ph5fxFwiyan0cOj2/tpQQSCuYYWqtk71f53WKO+h1J1tpnHYTyA54t3fiNggvn5TUuVrUH8IFAj/xNXgcyybYVmmw2oi/oAYr7iRQJgpwxtHrAqF4s9fc6tRYJ+CnHxi/yqOAw0oH8z2oXuvQcEwEN5wOjtqiNTOGMUMFpl/z+BX4KwryCjuLrFBdNuFVRuaDg6nJznwNFjUwwbtQYPKy2FkgraCEe9qDKXiEEI892VnWwN26Hca9xQfJYFa0MxwG9hLCBEgU1x3E8yazzi8zntpJBMvqyphOUCSNw6I/hjQefOmgZrJCpyH3wuAFZstqMxOnBpSZJ35FREux5BUwCN7oozhMWDT+BmhYbnGzAnV5JBYKjtzkFgqWBUoBy8SexrcqEiPN4HqR25ZdjaNAJgKZpbQzPRLNbaZE8EkYVLfzVIH22oIQtirKBGHEUNblECgWbQaqr9oVy1HUrqaZzeYFFvK0bpk4TSCRJOWIiSzqS/DtipTfgOSKEOQoMBVSWt0o9O2u5Y3XdSwUHEbMczpA+smtkfjSvrBz+DAsGQMcVmndHsmdwahIr+XUalwsc/tX1KABLMTtj9fhiGggOO9bsBXXG7jBi1VYGtluM7hTvOsuVmApB1kV6bRq2hdar7sm6u22dixRZa8m4xcLcStJ2QxEceth3Ibg7V94+iyVQa9nuUW6EHObDSYkKa0pOuZUDImGrWbQKiJYiZa3AY8RWsYQXi1ng2duqtaxQhXqKko7DK7YgZrV9Gxm/MdrWA8dxc+ncYmkbwGaYtMmHIWweLXnqFrPDpe0WvA0bieF6kxKWjHY0RX1RNHrE6wWx1CsAobVqM9JFJkyPyhoVWTmgJiYlLSu+EbBWT85NRdHcVoKQpE8gkTBDxiFkYnCKg0QRfiSVDxaHZkKctG85Hg8/RZme6Lgqdlpr9NAVTweEpEFJhHO/iUKXDuPZAAjd/IAMArca6KsmO7STq3772YVQDtRnbd2YrwgjrmOXAGiiPocAeuFSmtmJlJYis+hFcNMFR+ozkHnuiYmYKxYM6g9ULR8QvICfArb9BlhqcWrPfMPpcZotdjcuYPTRr+xw2FGMSt2Yu6CznXlFpfXQvU2h9XoeeTFe20FcfKYfhpoI7S/GAasZbFC2YXC7vbgVoxPerPBQnsLjobpwdWAhej7rPQE4Hv6DCZzsZeAnFIa3dFMZ3MxWd6BMUrT4S49LG7X6bSAohn0HOU7bwNzvk//QqCQDAeHXJV7edRucntlnlzOcNFqAyOya0B5tqyWzG5TRgGz8Ojx+OVcyYBMcKmgNDBCu62T802lg2HVLrNhER1TU8DHB9IdaY/enHMxMhxcNrE8pd6iBM8xM00JKFpuOZlfXLsFfE3ssyv/erBXZ6kxHlrdKFAdoBTGjEnPSDv1auC5dEwWeWI1GJz+ykbH+TxZlDG5jcWNDs/EsMPIKhW0QFZwEiVk3nnuBickMhlYVY9NwwINqdv17PgPZIUsTkSiGBrifZ7MwQwPOr253eQSC6Rpt7ODns2LFRDek5FUi5CVwOhQLzzYNTt+hoUldBqMjFYcA7ta9j5di5naGtE3kfAHCJwlDf79JLFrdvLkwGzQag1m/KzL4+TA6KVkMedmTUkYWknklQ0Xgr29okll8z5exIKIE0fgfcrjFcXwvPd8Vfwi4lggOyPElgi5I5jjNYBnk2Wspftp0j45HppaQCZzcGd8Xi4Fqsujuxcq9oXY9xb0SaPOM5hBEyuFJAp4+Zyw0FBgyQQFw9+pKwXCpvZgOlS4rILihaTyTFGI96MqB26dKGrQslNAFgYdMcqq1mjixS0VuLohBh0+Jg0RBn6ao7eZ1A6DHoQDdert7RpNO65ANu8alTekhtYLYUXVUv6fQxSKyqE3O7DcTmbCcLCP5HFQGAajksfpsNj1XuLAUTStISSCiJHsj3c0h8gKjDqslOLLVFaDJyvsFjU5KNdYQbkeZ305qRfCSn4f/zf/0Hu1xzuJ8O5bZLlSxbir0WsxCDJ6EJIDvUHj1YUILDhy7fQCKABv0Tdh55TWtnl+5yk7XLd3BpVS7ne+dL7ibMrwK1GBRVPZqZKR6WtaIyf4nWmh71P93mTixC1PeTMhOdA7bu7BSzBccHnn6iapH85Z6VMUf7e6BPEuXmkJvPWTe/EjPPqKFcU7ekl9PoZ7dTSAG26KgnJUMfkfUHYtynrnDV9dPRqtTo+RzmAMePGAafqH56l2NRjZXrzHxyWXUqVWY//UKmXgqwdK81rP0/1qpSUXmn3mIxCPJ+f1SHft+7s+oHghmZ/fFHRnUTdRy+tnqQgsOeevA6Pn6Hj9NjoCb3qv25pVg6W4jam0XohHHAs1Te0qtY15t+AQ1XJWvbSff1feI3Ss+I9/OlW5kGwrqsg7E2grTffSxHdO7U86vUxBdeG/dTIq1JZ7XmJkyN9VNOFxXZqxeDYpFLHi7Th/AQVMMb34u08e75J+h02tpBtdU+P5oTTzHThWroBPDG/ukn7HHMvOpTuPcze+EfTzx998i6gGj2Z0CUZsYVYFZSqwpPKFomAWg/bzaxqIh2H4aGtSEE96cyPy8BEBlbqXLp/Cjws0Q4l5re71bIGraXhw1/oiZUP2VtH94GLFwH1zIwPx6AeKDs7JUgiqqY7+Q/sKu8QLjPrwV8x29bkXDNq5a/Mr030pKi8mOurVcbsVrn76hcV7Irr+qUDSqppiV587Ik59eVPG5glSLiDL5kGy2AUtW7Y+sU3o+tYG3j55R2MIb/UiaP2GLOb3MwhSPOYl/rqiRnaxIAtrKszYsDErlzFVBOc83RwT4ns99yiNeHpQqmtxBK6WjM1eUbPymUnDajOenfjcc6vqnl/9Qv2UNcvWVjXAYsT1jYfwxZp10d33PQ20IKG8JM39CQksFldUVCyctSg7b/HkJUuXVWZVLV+I/UXo+uwJm1NWEt/vqe4NyDFF+fOLSxjfFSEIAsNiQWlZWmpaWVmpEIYRxC0LuOzJlDGZkdJuxYDT9Bn5MyfPShWyP7HyplwEs6XZeXPmFvZMRgBNmDhpco4EwbfdKQIEzs3NyZsyNYByOHQgozPHZI2V+GAFprjjxsd1k110Styk5KHDho9IeXJkqoBSBkpF0kaOTI8f3D9jVCL3N/hUE4qNDo+Ke6hf/4cHDBz0yKOP/f6xx/8w6Ans/fyEB4b0SUz6DT+PhLhh4b0iHojs3bv373o/+GDkAxFRfaJj+vbMx4f36T7dp/v0f0b/A7jJfh4JhjkgAAAAAElFTkSuQmCC",
                                                .IsBase64Icon = True,
                                                .Name = String.Format(MngGlossary.GetText("actitemexec"), RuleItem.Nome),
                                                .Path = String.Format("%#ISACTIVITYEXECUTED({0})#%", RuleItem.Id)})
            Next
            Return retList
        End Function

        Public Overrides Function ExecuteFunction(ByVal functionText As String) As Object
            ' The prefix match here uses the default comparison, unlike ItemInfo's functions which
            ' ignore case, so a lowercase isactivityexecuted( falls through to Nothing.
            If functionText.StartsWith("ISACTIVITYEXECUTED(") Then
                ' With no current workflow item (id 0 or negative) no lookup is made and the
                ' answer is False.
                If ContextManager.CurrentItemWorkflowId < 1 Then Return False
                ' The text between the prefix and the closing parenthesis is converted to the
                ' Integer activity id; for ISACTIVITYEXECUTED(17) the id is 17.
                Dim activityId As Integer = DrataVia.Library.Text.GetEnclosedContent(functionText, "ISACTIVITYEXECUTED(", ")", 0, False)
                ' The lookup result is returned unchanged; the arguments are passed in the order
                ' workflow item, activity id, current subprocess, current step item.
                Return ItemExecucao.AtividadeExecutada(ContextManager.CurrentItemWorkflowId, activityId, ContextManager.CurrentSubProcessId, ContextManager.CurrentStepItemId)
            End If
            ' Any other function text returns Nothing, leaving it unanswered by this provider.
            Return Nothing
        End Function

        Public Overrides Function GetContextValue(contextValueName As String) As Object
            ' Plain value names are never resolved here; this provider answers only through
            ' ISACTIVITYEXECUTED.
            Return Nothing
        End Function
    End Class
End Namespace
