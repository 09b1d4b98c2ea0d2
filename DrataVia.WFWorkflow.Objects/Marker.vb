' Maps a WMKR_MARKER row holding node, process and component references together with a name, a
' value and a string identifier. Comparisons use the Identifier string, which the constructor
' fills with a new GUID, not the database Id. ScriptIgnore hides every property except Id and
' Identifier from JavaScriptSerializer output.
Imports System.Web.Script.Serialization
Imports DrataVia.DataMapper

<DMPAttributes.DMPTableClass("WFWorkflow","WMKR_MARKER")>
<Serializable()>
Public Class Marker

#Region "objetct Variables"
    Private _tipoInt As Integer
#End Region

#Region "Properties"

    <DMPAttributes.DMPIdProperty("MKR_N_CODIGO", 0, False)>
    Public Property Id As Integer

    <DMPAttributes.DMPProperty("MKR_NOD_N_ID")>
    <ScriptIgnore()>
    Public Property NodeId As Integer

    <DMPAttributes.DMPProperty("MKR_C_NAME")>
    <ScriptIgnore()>
    Public Property Nome As String

    <DMPAttributes.DMPProperty("MKR_C_VALUE")>
    <ScriptIgnore()>
    Public Property Valor As String

    <DMPAttributes.DMPProperty("MKR_PRO_N_CODIGO")>
    <ScriptIgnore()>
    Public Property ProcessId As Integer

    <DMPAttributes.DMPProperty("MKR_N_ITEMTYPE")>
    <ScriptIgnore()>
    Friend Property TipoInt As Integer
        Get
            Return _tipoInt
        End Get
        Set(value As Integer)
            _tipoInt = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the same stored integer as TipoInt, viewed as the ComponenteProcesso enum. CShort
    ''' raises OverflowException if the stored value is outside the Short range.
    ''' </summary>
    <ScriptIgnore()>
    Public Property Componente As Constantes.ComponenteProcesso
        Get
            Return CType(CShort(_tipoInt), Constantes.ComponenteProcesso)
        End Get
        Set(value As Constantes.ComponenteProcesso)
            _tipoInt = CShort(value)
        End Set
    End Property

    <DMPAttributes.DMPProperty("MKR_N_ITEMID")>
    <ScriptIgnore()>
    Public Property IdComponente As Integer

    <DMPAttributes.DMPProperty("MKR_C_IDENTIFIER")>
    Public Property Identifier As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Every new instance starts with a fresh GUID string, so two unsaved markers compare unequal
    ''' until Identifier is reassigned.
    ''' </summary>
    Public Sub New()
        Identifier = Guid.NewGuid().ToString()
    End Sub
#End Region

#Region "Overriden Methods"
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim DefaultEquals As Boolean = Me.Identifier = DirectCast(obj, Marker).Identifier

        Return DefaultEquals
    End Function

    ''' <summary>
    ''' Hashes the same string that Equals compares, so equal markers hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Identifier.GetHashCode
    End Function

#End Region

End Class
