' On each load, the control calls the web service method named by its properties with
' semicolon-separated arguments and discards the string result, logging any failure as a warning.
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ServerControls
Imports DrataVia.Objects
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.Management
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex

Public Class Preloader
    Inherits System.Web.UI.UserControl

    Public Property WSAddress As String
    Public Property WSMethodName As String
    Public Property WSParams As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            If Not String.IsNullOrWhiteSpace(WSAddress) Then
                Dim params() As Object = Nothing
                ' No call is made unless both address and method name are set, and params stays
                ' Nothing when WSParams is blank.
                Dim wsPortal = New WebServices(WSAddress, "")

                If Not String.IsNullOrWhiteSpace(WSMethodName) Then

                    If Not String.IsNullOrWhiteSpace(WSParams) Then
                        ' For example, "a;;b" becomes three string arguments, the middle one
                        ' empty.
                        params = WSParams.Split(";"c)
                    End If

                    wsPortal.ExecuteMethod(WSMethodName, params, WebServices.ReturnTypeDef.eString)

                End If

            End If


        Catch ex As Exception
            ' The exception is logged with its full text and not rethrown, so the page still
            ' loads.
            Monitoring.Events.Raise(EventTypes.eWarning, "Preloader", ex.ToString, EventCodes.GeneralFailure, Nothing)
        Finally

        End Try
    End Sub
End Class
