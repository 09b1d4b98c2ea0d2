Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Objects
Imports System.ComponentModel
Imports System.Web.UI

<ToolboxData("<SelbeRa:SubjectAdapter runat=""server""></SelbeRa:SubjectAdapter>")>
Public Class SubjectAdapter
    Inherits Control
    Implements ISubjectAdapter

    Private strSubject As String
    Private strContext As String
    Private strFormsControl As String

    <Category("Data")>
    Public Property Subject As String Implements ISubjectAdapter.Subject
        Get
            Return strSubject
        End Get
        Set(value As String)
            strSubject = value
        End Set
    End Property

    <Category("Data")>
    Public Property FormsControl As String
        Get
            Return strFormsControl
        End Get
        Set(value As String)
            strFormsControl = value
        End Set
    End Property

    <Category("Data")>
    Public Property ContextPK As String
        Get
            Return strContext
        End Get
        Set(value As String)
            strContext = value
        End Set
    End Property

    Public Function GetSubject() As Subject Implements ISubjectAdapter.GetSubject
        Dim objSubject As Subject
        Dim intObjectID As Integer

        ' The Subject is found by ID in the parent's naming container. It is Nothing if
        ' absent, and the cast throws for a control of another type.
        objSubject = CType(Me.Parent.FindControl(strSubject), Subject)

        If Not objSubject Is Nothing Then
            If Not objSubject.Facade Is Nothing Then

                'setting object ID
                intObjectID = Convert.ToInt32(Me.Context.Items(Me.ContextPK & "_" & CType(Me.Parent, IFormsModel).FormID))

                Dim oType As System.Type

                oType = objSubject.ValueObject.GetType


                Dim props() As System.Reflection.PropertyInfo

                props = oType.GetProperties

                ' Order matters here. The context value is written first and is replaced by
                ' the form model's CodigoAutomatico when that is positive.
                objSubject.ValueObject.SetProperty("CodigoAutomatico", intObjectID)

                If Not CType(Me.Parent, IFormsModel).GUID Is Nothing Then
                    objSubject.ValueObject.SetProperty("GUID", CType(Me.Parent, IFormsModel).GUID)
                End If

                If CType(Me.Parent, IFormsModel).CodigoAutomatico > 0 Then
                    objSubject.ValueObject.SetProperty("CodigoAutomatico", CType(Me.Parent, IFormsModel).CodigoAutomatico)
                End If


            End If
        End If

        Return objSubject

    End Function

    Public Function GetFormsControl() As FormsControl
        ' This returns Nothing when no control has that ID.
        Return Me.Parent.FindControl(strFormsControl)
    End Function

    Private Sub SubjectAdapter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.BindForm()
    End Sub

    Private Sub BindForm()

        'Declaration
        Dim objSubject As Subject
        Dim objFormsControl As FormsControl

        objSubject = Me.GetSubject
        objFormsControl = Me.GetFormsControl

        If Not objSubject Is Nothing AndAlso Not objFormsControl Is Nothing Then
            ' Validators and attributes are loaded on every request, before any notify or
            ' initialization.
            objFormsControl.LoadValidators()
            objFormsControl.LoadAttributes()

            'soh entrará no IF QD for postback (recarga de informações a partir do reloadform do Ajax)
            'quando for reload form, seta skipnotify (somente para não ser executado 2 vezes)
            If Context.Items("ReloadFormInfo") IsNot Nothing AndAlso
                (Context.Items("SkipNotify") Is Nothing OrElse Not CType(Context.Items("SkipNotify"), Boolean)) Then

                objSubject.Notify(Nothing, objFormsControl)
                ViewState("IsLoaded") = 1

                'apenas entra no IF em caso de (1)page_load (2) redirecionamento
            Else
                ' Otherwise Initialize runs once per page life. The ViewState flag keeps later
                ' postbacks from reloading the record over the entered values.
                If ViewState("IsLoaded") Is Nothing OrElse ViewState("IsLoaded") = 0 Then
                    Me.Initialize()
                    ViewState("IsLoaded") = 1
                End If

            End If

        End If


    End Sub

    Public Sub Initialize()
        Dim objSubject As Subject
        Dim objFormsControl As FormsControl

        objSubject = Me.GetSubject
        objFormsControl = Me.GetFormsControl

        ' Both the Subject and the FormsControl must be found.
        objSubject.InitializaValueObject()

        ' Se o Value Object estiver vazio - realizar process e ajustar o GUID para json cache
        If objSubject.ValueObject.IsEmpty Then

            ' Atribuir um novo GUID ou Chave estrangeira se for fomulario com chave estrangeira - Form Pai
            objSubject.ValueObject.SetProperty("GUID", GUID.NewGuid.ToString)

        End If

        'Atribuindo proprieade GUID do VO à propriedade GUID do FormsModel
        CType(Me.Parent, IFormsModel).GUID = objSubject.ValueObject.GetProperty("GUID")

        If objSubject.ValueObject.IsEmpty Then
            ' IsEmpty is True only while the default values load.
            objFormsControl.LoadDataSources(False)
            objFormsControl.IsEmpty = True
            ' Se vazio - carrega default 
            objFormsControl.LoadDefaultValues()
            objFormsControl.IsEmpty = False
        Else
            ' Carrega Defaults Complementares para dados diferidos (Default Context)
            objFormsControl.LoadDefaultValues(True)
            ' This runs after the complementary defaults, so values from the record take
            ' precedence; data sources load afterwards.
            objSubject.Notify(Nothing, objFormsControl)
            objFormsControl.LoadDataSources(False)
        End If

    End Sub

End Class
