' Encodes a form-opening configuration into an encrypted query string for the form container page
' and decodes it back from the current request. GetPopupURL joins ten fields with "|" in a fixed
' order and GetPopupConfig reads them back by index, so both must change together. ShowSections is
' never sent itself: it is turned into hidden sections through ListHiddenSections, and
' GetPopupConfig returns ShowSections as Nothing.
Imports System.Web
Imports System.Text

Namespace Configuration
    Public Module FormPopupControl

        <Serializable()>
        Public Class FormOpenConfiguration
            Public Property FormAlias As String
            Public Property FormId As Integer
            Public Property FormVersion As Integer
            Public Property Enabled As Boolean
            Public Property ShowCancel As Boolean
            Public Property ParentGUID As String
            Public Property FormItemId As Integer
            Public Property HideButtons As Boolean
            Public Property SerializedValues As String
            Public Property ShowSections As IEnumerable(Of String)
            Public Property HiddenSections As IEnumerable(Of String)
            Public Property DisableSections As IEnumerable(Of String)
        End Class

        Public Function GetPopupURL(config As FormOpenConfiguration) As String

            Dim hiddenSectionsStr As String = String.Empty

            ' Explicit HiddenSections win over ShowSections. Example: ShowSections {"A"} on a form
            ' whose selectable sections are A, B and C gives "B;C".
            If config.HiddenSections?.Any Then
                hiddenSectionsStr = String.Join(";", config.HiddenSections)
            ElseIf config.ShowSections?.Any Then
                hiddenSectionsStr = String.Join(";", ListHiddenSections(config.FormAlias, config.ShowSections))
            End If

            Dim disabledSectionstr As String = String.Empty

            If config.DisableSections?.Any Then
                disabledSectionstr = String.Join(";", config.DisableSections)
            End If

            Dim sb As New StringBuilder
            ' This order is indices 0 to 9 in GetPopupConfig; values are not escaped, so they must
            ' not contain "|". Booleans render as "True" or "False", which CBool reads back.
            sb.Append($"{config.FormAlias}|")
            sb.Append($"{config.FormId}|")
            sb.Append($"{config.FormVersion}|")
            sb.Append($"{config.Enabled}|")
            sb.Append($"{config.ShowCancel}|")
            sb.Append($"{config.ParentGUID}|")
            sb.Append($"{config.FormItemId}|")
            sb.Append($"{config.HideButtons}|")
            sb.Append($"{hiddenSectionsStr}|")
            sb.Append($"{disabledSectionstr}")

            Dim popupParams As String = DrataVia.Library.Encryption.EncQueryStr(sb.ToString())
            Return $"/WFControls/LorvavexForms/ZFFormContainer.aspx?PARAMS={popupParams}"

        End Function

        Public Function GetPopupConfig() As FormOpenConfiguration

            ' Returns Nothing when there is no current HTTP context or PARAMS is missing or blank.
            If Not String.IsNullOrWhiteSpace(HttpContext.Current?.Request?("PARAMS")) Then

                Dim requestParams() As String = DrataVia.Library.Encryption.DecQueryStr(HttpContext.Current.Request("PARAMS")).Split("|"c)

                Dim config As New FormOpenConfiguration With {
                    .FormAlias = requestParams(0),
                    .FormId = CInt(requestParams(1)),
                    .FormVersion = CInt(requestParams(2)),
                    .Enabled = CBool(requestParams(3)),
                    .ShowCancel = CBool(requestParams(4)),
                    .ParentGUID = requestParams(5),
                    .FormItemId = CInt(requestParams(6)),
                    .HideButtons = CBool(requestParams(7)),
                    .ShowSections = Nothing
                }

                ' Blank fields 8 and 9 leave the section lists as Nothing rather than empty
                ' arrays.
                If Not String.IsNullOrWhiteSpace(requestParams(8)) Then
                    config.HiddenSections = requestParams(8).Split(";"c)
                End If

                If Not String.IsNullOrWhiteSpace(requestParams(9)) Then
                    config.DisableSections = requestParams(9).Split(";"c)
                End If

                Return config

            Else
                Return Nothing
            End If

        End Function

        Public Function ListHiddenSections(formAlias As String, showSections As IEnumerable(Of String)) As String()

            ' The form is looked up by alias alone, so sections come from the latest published
            ' version.
            Dim ZFrmPublicado As Objects.PublishedForm = Forms.Management.PublishedForm.GetLastPublished(formAlias)
            Dim selectableDIVS As IEnumerable(Of Structs.ControlConfig) = ConfigurationManager.GetSelectableDIVS(ZFrmPublicado)

            If showSections?.Any Then

                If selectableDIVS?.Any Then
                    ' Hides every selectable section not named in showSections; a form without
                    ' selectable sections hides nothing.
                    Return selectableDIVS.Where(Function(d) Not showSections.Contains(d.Apelido)).Select(Function(d) d.Apelido).ToArray
                Else
                    Return {}
                End If

            Else
                ' With no sections to show, every selectable section is hidden; selectableDIVS
                ' must not be Nothing here.
                Return selectableDIVS.Select(Function(d) d.Apelido).ToArray
            End If

        End Function

    End Module
End Namespace
