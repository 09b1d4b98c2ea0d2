Imports DrataVia.Objects.Attributes
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem

''' <summary>
''' Panel summary row per ItemKey with process, step and SLA data. Unlike the other properties,
''' ItemWidth and SLAItems carry no column attribute.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "PainelControle")>
Public Class PainelControle

    ''' <summary>
    ''' Item key 
    ''' </summary>
    <DMPIdProperty("ITEMKEY")>
    Public Property ItemKey As String


    ''' <summary>
    ''' Total Items
    ''' </summary>
    <DMPProperty("ITEMCOUNT")>
    Public Property ItemCount As Integer

    ''' <summary>
    ''' Process id
    ''' </summary>
    <DMPProperty("PRO_N_CODIGO")>
    Public Property ProcessId As Integer

    ''' <summary>
    ''' Process name
    ''' </summary>
    <DMPProperty("PRO_C_NOME")>
    Public Property ProcessName As String

    ''' <summary>
    ''' Process managers
    ''' </summary>
    <DMPProperty("PRO_C_GESTORES")>
    Public Property ProcessManagers As String

    ''' <summary>
    ''' Step id
    ''' </summary>
    <DMPProperty("ETA_N_CODIGO")>
    Public Property StepId As Integer

    ''' <summary>
    ''' Step name
    ''' </summary>
    <DMPProperty("ETA_C_NOME")>
    Public Property StepName As String

    ''' <summary>
    ''' Step managers
    ''' </summary>
    <DMPProperty("ETA_C_GESTORES")>
    Public Property StepManagers As String

    ''' <summary>
    ''' SLA id
    ''' </summary>
    <DMPProperty("ETS_N_CODIGO")>
    Public Property SLAId As Integer

    ''' <summary>
    ''' SLA name
    ''' </summary>
    <DMPProperty("ETS_C_NOME")>
    Public Property SLAName As String

    ''' <summary>
    ''' SLA color
    ''' </summary>
    <DMPProperty("ETS_C_COR")>
    Public Property SLAColor As String

    ''' <summary>
    ''' Item width
    ''' </summary>
    Public Property ItemWidth As String


    ''' <summary>
    ''' SLA items
    ''' </summary>
    Public Property SLAItems As IEnumerable(Of PainelSLASummary)

    ''' <summary>
    ''' Equality looks only at ItemKey, so two rows with the same key are treated as one item even
    ''' when their counts, names or SLA fields differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        With CType(obj, PainelControle)
            Return ItemKey = .ItemKey
        End With
    End Function

    ''' <summary>
    ''' Hashes ItemKey to stay consistent with Equals, so keep both in step if the key changes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function
End Class

''' <summary>
''' Per-user panel row. Unlike the mapped fields, UserName, UserImage and AttachedCount carry no
''' column attribute.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "PainelUsers")>
Public Class PainelUsers

    ''' <summary>
    ''' Item key 
    ''' </summary>
    <DMPIdProperty("ITEMKEY")>
    Public Property ItemKey As String


    ''' <summary>
    ''' Total Items
    ''' </summary>
    <DMPProperty("ITEMCOUNT")>
    Public Property ItemCount As Integer


    ''' <summary>
    ''' User id
    ''' </summary>
    <DMPProperty("USERID")>
    Public Property UserId As Integer


    ''' <summary>
    ''' Process id
    ''' </summary>
    <DMPProperty("PRO_N_CODIGO")>
    Public Property ProcessId As Integer

    ''' <summary>
    ''' Process managers
    ''' </summary>
    <DMPProperty("PRO_C_GESTORES")>
    Public Property ProcessManagers As String

    ''' <summary>
    ''' Step id
    ''' </summary>
    <DMPProperty("ETA_N_CODIGO")>
    Public Property StepId As Integer

    ''' <summary>
    ''' Step managers
    ''' </summary>
    <DMPProperty("ETA_C_GESTORES")>
    Public Property StepManagers As String

    ''' <summary>
    ''' Attached user
    ''' </summary>
    <DMPProperty("ETI_N_USU_VINCULADO")>
    Public Property AttachedUser As Integer


    ''' <summary>
    ''' User name
    ''' </summary>
    Public Property UserName As String


    ''' <summary>
    ''' User image
    ''' </summary>
    Public Property UserImage As String


    ''' <summary>
    ''' Attached count
    ''' </summary>
    Public Property AttachedCount As Integer


    ''' <summary>
    ''' Items attached to the user
    ''' </summary>
    Public ReadOnly Property AttachedUserCount As Integer
        Get
            ' A user counts as attached only when an attached user is set (non-zero) and it is
            ' this row's user. For example, UserId 7, AttachedUser 7 and ItemCount 3 give 3, while
            ' AttachedUser 0 or 5 gives 0.
            If AttachedUser = 0 OrElse Me.UserId <> Me.AttachedUser Then
                Return 0
            Else
                Return Me.ItemCount
            End If

        End Get

    End Property

    ''' <summary>
    ''' Equality looks only at UserId, so rows of one user from different processes or steps compare
    ''' equal and collapse into one in Distinct or hash-based sets.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.UserId = CType(obj, PainelUsers).UserId
    End Function

    ''' <summary>
    ''' The user id itself serves as the hash, which keeps it consistent with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.UserId
    End Function

End Class

''' <summary>
''' Step-level panel row holding both the process SLA and the step SLA, each with its own order
''' value, plus item and pendency counts.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "PainelControleEtapa")>
Public Class PainelControleEtapa

    ''' <summary>
    ''' Item key 
    ''' </summary>
    <DMPIdProperty("ITEMKEY")>
    Public Property ItemKey As String


    ''' <summary>
    ''' Process id
    ''' </summary>
    <DMPProperty("PRO_N_CODIGO")>
    Public Property ProcessId As Integer

    ''' <summary>
    ''' Process name
    ''' </summary>
    <DMPProperty("PRO_C_NOME")>
    Public Property ProcessName As String

    ''' <summary>
    ''' Process managers
    ''' </summary>
    <DMPProperty("PRO_C_GESTORES")>
    Public Property ProcessManagers As String

    ''' <summary>
    ''' Process SLA id
    ''' </summary>
    <DMPProperty("PROCESSSLA")>
    Public Property ProcessSLAId As Integer

    ''' <summary>
    ''' Process SLA name
    ''' </summary>
    <DMPProperty("PROCESSSLANAME")>
    Public Property ProcessSLAName As String

    ''' <summary>
    ''' Process SLA color
    ''' </summary>
    <DMPProperty("PROCESSSLACOLOR")>
    Public Property ProcessSLAColor As String

    ''' <summary>
    ''' Process SLA order
    ''' </summary>
    <DMPProperty("PROCESSSLAORDER")>
    Public Property ProcessSLAOrder As Integer

    ''' <summary>
    ''' Last created
    ''' </summary>
    <DMPProperty("LASTCREATED")>
    Public Property LastCreated As Date

    ''' <summary>
    ''' Step id
    ''' </summary>
    <DMPProperty("ETA_N_CODIGO")>
    Public Property StepId As Integer

    ''' <summary>
    ''' Step name
    ''' </summary>
    <DMPProperty("ETA_C_NOME")>
    Public Property StepName As String

    ''' <summary>
    ''' Step managers
    ''' </summary>
    <DMPProperty("ETA_C_GESTORES")>
    Public Property StepManagers As String

    ''' <summary>
    ''' Step SLA id
    ''' </summary>
    <DMPProperty("STEPSLA")>
    Public Property StepSLAId As Integer

    ''' <summary>
    ''' Step SLA name
    ''' </summary>
    <DMPProperty("STEPSLANAME")>
    Public Property StepSLAName As String

    ''' <summary>
    ''' Step SLA color
    ''' </summary>
    <DMPProperty("STEPSLACOLOR")>
    Public Property StepSLAColor As String

    ''' <summary>
    ''' Step SLA order
    ''' </summary>
    <DMPProperty("STEPSLAORDER")>
    Public Property StepSLAOrder As Integer

    ''' <summary>
    ''' Last step start
    ''' </summary>
    <DMPProperty("LASTSTEPSTART")>
    Public Property LastStepStart As Date

    ''' <summary>
    ''' Total Items
    ''' </summary>
    <DMPProperty("ITEMCOUNT")>
    Public Property ItemsCount As Integer


    ''' <summary>
    ''' Total pendencies
    ''' </summary>
    <DMPProperty("PENDENCYCOUNT")>
    Public Property PendenciesCount As Integer

    ''' <summary>
    ''' Equality looks only at ItemKey, as in PainelControle, and the per-step counts and SLA fields
    ''' play no part.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = CType(obj, PainelControleEtapa).ItemKey
    End Function

    ''' <summary>
    ''' Hashes ItemKey so that rows which compare equal share a hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function

End Class

End Namespace
