' Builds the links to rendered GPS views of a process and decides who may see them. ListURLs and
' ListPreviewURLs go through the views stored for a process, keep those that HasGPSAccess allows
' for the user, and attach links made by GetURL. GetURL packs item process, user, view, render
' mode and subprocess into one pipe-separated string passed through Encryption.EncQueryStr.
' GPSInfoConverter turns that string back into a GPSInfo, and GetGPS checks access again before
' GPSViewProvider renders it. A negative id stands for a process rather than an item process, and
' a user id of 0 means the current user.
Imports System.ComponentModel
Imports System.ComponentModel.TypeConverter
Imports System.Globalization
Imports System.IO
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library
Imports DrataVia.Api
Imports DrataVia.WFWorkflow.Objects.ViewModels

Public Module GPS

  ''' <summary>
  ''' A negative id reads the process directly and only its Gestores roles grant access, with viewId
  ''' ignored; for example -12 reads process 12. A positive id finds the process through the item
  ''' process, and then the view's AccessList decides: a missing view denies, and an empty list
  ''' admits everyone.
  ''' </summary>
  Private Function HasGPSAccess(itemProcessoId As Integer, Optional userId As Integer = 0, Optional viewId As Integer = 0) As Boolean
    userId = GetUserId(userId)

    Dim Processo As Objects.Processo = Nothing
    If itemProcessoId < 0 Then
      Processo = Domain.Processo.GetInfo(-itemProcessoId)
    Else
      Processo = Domain.Processo.GetInfo(ItemProcess.GetInfo(itemProcessoId).ProcessoId)
    End If
    If Processo IsNot Nothing Then
      If itemProcessoId < 0 Then
        Return AccessManagement.Security.IsUserInRoles(userId.ToString, Processo.Gestores)
      Else
        Dim view As Objects.ProcessGPSView = Domain.ProcessGPSView.Read(viewId)
        Return view IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(view.AccessList) OrElse AccessManagement.Security.IsUserInRoles(userId.ToString, view.AccessList))
      End If
    End If
    Return False
  End Function

  Public Sub AddProcessGPS(gpsInfo As Objects.ProcessGPSView)
    Domain.ProcessGPSView.Save(gpsInfo)
  End Sub

  Public Function HasProcessGPS(processId As Integer) As Boolean
    Return Domain.ProcessGPSView.List(processId).Any
  End Function

  Public Function ListURLs(itemProcessId As Integer, Optional userid As Integer = 0) As IEnumerable(Of GPSView)
    userid = GetUserId(userid)

    Dim result As New List(Of GPSView)()
    Dim itemProcess As IWItemProcesso = Domain.ItemProcess.GetInfo(itemProcessId)
    ' A missing item process yields Nothing rather than an empty list, so callers must check for
    ' null.
    If itemProcess Is Nothing Then Return Nothing

    Dim views As IEnumerable(Of Objects.ProcessGPSView) = Domain.ProcessGPSView.List(itemProcess.ProcessoId)
    For Each view As Objects.ProcessGPSView In views
      If HasGPSAccess(itemProcessId, userid, view.Id) Then
        ' Each permitted view gets two links to the same view, SVG first and JPEG second, both
        ' with subprocess 0.
        result.Add(New GPSView With {
                   .Id = view.Id,
                   .Name = view.Name,
                   .Links = {
                        New GPSLink With {.Type = "image/svg+xml", .Url = GetURL(itemProcessId, userid, view.Id, ViewRenderMode.SVG, 0)},
                        New GPSLink With {.Type = "image/jpeg", .Url = GetURL(itemProcessId, userid, view.Id, ViewRenderMode.Image, 0)}}})
      End If
    Next

    Return result.AsReadOnly()
  End Function
  Public Function ListPreviewURLs(processId As Integer, Optional userid As Integer = 0, Optional base64 As Boolean = True) As IEnumerable(Of GPSView)
    userid = GetUserId(userid)

    Dim result As New List(Of GPSView)()

    Dim views = Domain.ProcessGPSView.List(processId)
    For Each view As Objects.ProcessGPSView In views
      ' The process id is negated so that HasGPSAccess takes the manager-role branch meant for
      ' previews.
      If HasGPSAccess(-processId, userid, view.Id) Then
        result.Add(New GPSView With {
                   .Id = view.Id,
                   .Name = view.Name,
                   .Links = {New GPSLink With {.Type = "image/jpeg", .Url = GetPreviewUrl(processId, userid, view, base64, ViewRenderMode.Image)}}})
      End If
    Next

    Return result.AsReadOnly()
  End Function

  ''' <summary>
  ''' With base64 the preview is rendered now and embedded as a data URI, and only then is mode
  ''' used. Otherwise the link carries the negated process id, so serving it goes through the
  ''' process branch again.
  ''' </summary>
  Private Function GetPreviewUrl(processId As Integer, userid As Integer, view As Objects.ProcessGPSView, base64 As Boolean, mode As ViewRenderMode) As String
    If base64 Then
      Return PreviewGPS(processId, view.ProviderIdentifier, view.Configuration, mode).Base64GPS
    Else
      Return GetURL(-processId, userid, view.Id, ViewRenderMode.Image)
    End If
  End Function

  Public Function GetURL(itemProcessId As Integer, Optional userId As Integer = 0, Optional viewId As Integer = 0, Optional mode As ViewRenderMode = ViewRenderMode.Image, Optional subprocessId As Integer = 0) As String
    userId = GetUserId(userId)

    ' The field order must match the parsing in GPSInfoConverter.ConvertFrom. For example, item 5,
    ' user 7, view 3, SVG (1) and subprocess 0 give "5|7|3|1|0" before encoding.
    Dim param As String = Encryption.EncQueryStr($"{itemProcessId}|{userId}|{viewId}|{CInt(mode)}|{subprocessId}")
    Return ZallavanAppLoader.ApiUrl($"lorvavex/gps/{param}/")
  End Function

  ''' <summary>
  ''' Null info and denied access both give Nothing, so callers cannot tell the two apart.
  ''' </summary>
  Friend Function GetGPS(info As GPSInfo) As Stream
    If info IsNot Nothing AndAlso HasGPSAccess(info.ItemProcessId, info.UserId, info.ViewId) Then
      Return GPSViewProvider.GenerateGPS(info)
    End If
    Return Nothing
  End Function
  Public Function PreviewGPS(processid As Integer, provider As String, config As String, Optional mode As ViewRenderMode = ViewRenderMode.SVG) As GPSPreview
    Return GPSViewProvider.PreviewGPS(processid, provider, config, mode)
  End Function

  ''' <summary>
  ''' Base64GPS reads the whole stream once and disposes the memory stream it used, then caches the
  ''' text in _base64 for this copy of the structure. info must be set whenever GPS is, because it
  ''' supplies the content type.
  ''' </summary>
  Public Structure GPSPreview
    Public Property info As GPSInfo
    Public Property GPS As Stream
    Private _base64 As String
    Public ReadOnly Property Base64GPS As String
      Get
        If _base64 Is Nothing AndAlso GPS IsNot Nothing Then
          Dim mem As MemoryStream = TryCast(GPS, MemoryStream)
          If mem Is Nothing Then
            mem = New MemoryStream
            Me.GPS.CopyTo(mem)
          End If

          Using mem
            Dim bytesImg As Byte() = mem.ToArray()
            _base64 = $"data:{info.ContentType};base64,{Convert.ToBase64String(bytesImg)}"
          End Using

        End If

        Return If(_base64, String.Empty)
      End Get
    End Property
  End Structure
  Public Enum ViewRenderMode
    Image
    SVG
    ' Names the callers use for the image (PNG) output.
    PNG = Image
    Jpg = Image
    ' Names the GPS settings preview uses: the picture drawn on the server, or the SVG the page draws.
    Sync = Image
    Async = SVG
  End Enum


  ''' <summary>
  ''' The converter lets the encoded segment produced by GetURL be turned back into a GPSInfo
  ''' through TypeDescriptor.
  ''' </summary>
  <TypeConverter(GetType(GPSInfo.GPSInfoConverter))>
  Public Class GPSInfo
    Public Property UserId As Integer
    Public Property ItemProcessId As Integer
    Public Property SubProcessId As Integer
    Public Property ViewId As Integer
    Public Property RenderMode As ViewRenderMode
    Public Property Name As String
    ''' <summary>
    ''' A UserId of 0 is replaced by the current user when the link is rebuilt.
    ''' </summary>
    Public ReadOnly Property Url As String
      Get
        Return GetURL(ItemProcessId, UserId, ViewId, RenderMode, SubProcessId)
      End Get
    End Property
    Public ReadOnly Property ContentType As String
      Get
        ' Because PNG, Jpg and Sync are aliases of Image, they all report image/jpeg; only SVG
        ' (Async) reports svg.
        Return If(RenderMode <> ViewRenderMode.Image, "image/svg+xml", "image/jpeg")
      End Get
    End Property

    Friend Class GPSInfoConverter
      Inherits TypeConverter

      Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then Return True
        Return MyBase.CanConvertFrom(context, sourceType)
      End Function

      Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Try
          Dim strValue As String = TryCast(value, String)
          If Not String.IsNullOrWhiteSpace(strValue) Then
            Dim query As String = Encryption.DecQueryStr(strValue)
            If Not String.IsNullOrWhiteSpace(query) Then
              ' With a limit of 5, any further pipes stay in the last part, so CInt fails there.
              ' At least two parts are needed, and missing trailing fields keep their defaults:
              ' "5|7" gives view 0, Image mode and subprocess 0.
              Dim parts() As String = query.Split({"|"c}, 5)
              If parts IsNot Nothing AndAlso parts.Length >= 2 Then
                Dim info As New GPSInfo
                info.ItemProcessId = CInt(parts(0))
                info.UserId = CInt(parts(1))
                If parts.Length > 2 Then info.ViewId = CInt(parts(2))
                If parts.Length > 3 Then info.RenderMode = CType(CInt(parts(3)), ViewRenderMode)
                If parts.Length > 4 Then info.SubProcessId = CInt(parts(4))
                Return info
              End If
            End If
          End If
        Catch ex As Exception

        End Try
        Return Nothing
      End Function
    End Class
  End Class

  ''' <summary>
  ''' 0 is replaced by the signed-in user's id; with no current user it stays 0.
  ''' </summary>
  Public Function GetUserId(userid As Integer) As Integer
    If userid = 0 Then
      Dim info As IUserInfo = UserInfoManager.CurrentUser
      If info IsNot Nothing Then userid = info.Id
    End If
    Return userid
  End Function

End Module
