#If Not WF_EXCLUDE_DEPRECATE_CONSTS Then
Partial Public Class Settings
    ''' <summary>
    ''' Name of the Web.Config element (appSettings) that contains the Connection String to the database
    ''' </summary>
    <Obsolete("DrataVia.Constants.ConnectionStringTag is deprecated. Use DrataVia.Constants.SQLConfigTag instead.", False)>
    Public Const ConnectionStringTag As String = "WFFramework.DB.ConnectionString"


    ''' <summary>
    ''' Name of the Web.Config key that has the path to the Modules Backoffice settings
    ''' </summary>
    <Obsolete("DrataVia.Constants.ModulePathTag is deprecated. Use DrataVia.Constants.BO.ModulePathTag for Backoffice modules. ", False)>
    Public Const ModulePathTag As String = "WFFramework.Modules.Backoffice.Path"


    ''' <summary>
    ''' Name of the Web.Config key that has the path to the Form Session control settings
    ''' </summary>
    <Obsolete("DrataVia.Constants.FormSessionConfigPath is deprecated. ", False)>
    Public Const FormSessionConfigPath As String = "WFFramework.Modules.Backoffice.FormSessionConfigPath"


    ''' <summary>
    ''' Constant for PROGRAM exceptions storage
    ''' </summary>
    <Obsolete("DrataVia.Constants.ExcepTagName is deprecated. Use DrataVia.Constants.EX.ErrorTagConstant. ", False)>
    Public Const MaxDailyErrorLevel As String = "WFFramework.Exceptions.MaxDailyErrorLevel"


    ''' <summary>
    ''' Name of the Web.Config element (appSettings) that contains the global password encryption algorithm allowed
    ''' </summary>
    <Obsolete("DrataVia.Constants.SecurityAlgTag is deprecated. Use DrataVia.Constants.Encryption.SymmetricAlgorithmTag for symmetric and .AsymmetricAlgorithmTag for asymmetric.", False)>
    Public Const PasswordAlgTag As String = "WFFramework.Security.PasswordAlg"

End Class
#End If
