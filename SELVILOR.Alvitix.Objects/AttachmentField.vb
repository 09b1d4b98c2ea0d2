Imports System.Globalization
Imports System.IO
Imports DrataVia.Globalization
Imports SELVILOR.Alvitix.Objects.Constants

''' <summary>
''' Control to attach files
''' </summary>
<Serializable()> _
Public Class AttachmentField
    Inherits FormField

    'Nombre del control en el ui model
    Private Const uiControlName As String = "AlvitixAttachment"

#Region "Excepcion"
    ''' <summary>
    '''  Metodo que inicializa la coleccion de campos
    '''  que requiere el control para almacenar los datos en la db
    ''' </summary>
    Public Sub DefineFields()
        ' Adds the one storage column only when none exist, so a repeated call never adds a
        ' duplicate.
        If DataFields?.Any() <> True Then
            DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldSize = 4000, .Field = Me})
        End If
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Parameterless constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Reset values
        DefineFields()
    End Sub

    ''' <summary>
    ''' Parametrized constructor
    ''' </summary>
    ''' <param name="obj">Object with the formfield info to initialize the new AttachmentField object</param>
    Public Sub New(ByVal obj As FormField)
        MyBase.New(obj)

        'Reset values
        DefineFields()
    End Sub

#End Region

#Region "Delegations"
    ''' <summary>
    ''' The value lives in the first data column, which both constructors set up through
    ''' DefineFields. Assigned values are ignored.
    ''' </summary>
    Public Overrides Property DefaultValue As String
        Get
            Return DataFields(0).DefaultValue
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Size of the field value
    ''' </summary>
    ''' <returns>Integer value</returns>
    Public Overrides Property FieldSize() As Integer
        Get
            Return DataFields(0).FieldSize
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Type of data of the field. Accepts values STRING, LONGTEXT, INTEGER, BOOLEAN, FLOAT, DATETIME
    ''' </summary>
    ''' <returns>FieldTypeEnum value</returns>
    Public Overrides Property FieldType() As FieldTypeValues
        Get
            Return DataFields(0).FieldType
        End Get
        Set(ByVal value As FieldTypeValues)
        End Set
    End Property
#End Region

#Region "Custom Properties"
    ''' <summary>
    ''' Boolean that indicates if the downloaded file kept its original name. If not, it will be deduced.
    ''' </summary>
    Public Overridable Property KeepOriginalName As Boolean
        Get
            Return ReadConfiguration("KeepOriginalName", False)
        End Get
        Set(value As Boolean)
            WriteConfiguration("KeepOriginalName", value)
        End Set
    End Property

    Public Overridable Property NewFileName As String

        Get
            Return ReadConfiguration("NewFileName", String.Empty)
        End Get

        Set(value As String)
            WriteConfiguration("NewFileName", If(value, String.Empty))
        End Set
    End Property

#End Region


    Public Overrides Function GetMobileConfig() As Object
        Return New With {
            .Name = Name,
            .Title = Title,
            .IsRequired = IsRequired,
            .IsReadOnly = IsReadOnly,
            .UpdateSources = False,
            .GroupName = GroupName,
            .Type = "file",
            .ValidationGroup = ValidationGroup,
            .FileName = If(String.IsNullOrWhiteSpace(Me.DefaultValue), Nothing, Path.GetFileName(Me.DefaultValue)),
            .Url = Me.DefaultValue
        }
    End Function

#Region "Code generation"
    ''' <summary>
    ''' Revuelve el string que se usara en el html para especificar los controles
    ''' </summary>
    Friend Overrides Function GetUIInitCode() As String
        Return GetUIInitCode(Name, Title, KeepOriginalName, NewFileName, GroupName, DefaultValue)
    End Function

    ''' <summary>
    ''' Returns the code to instantiate the UI control
    ''' </summary>
    Friend Overloads Shared Function GetUIInitCode(name As String, title As String, keepOriginalName As Boolean, newFileName As String, groupName As String, ByVal value As String) As String
        'How is the new file name declared
        If Not keepOriginalName AndAlso String.IsNullOrWhiteSpace(newFileName) Then
            ' When the original name is not kept and no name is configured, the field name
            ' becomes the file name: for a field "Receipt", NewFileName is "Receipt".
            newFileName = name
        End If
        title = EscapeCodeString(title)
        value = EscapeCodeString(value)
        ' Doubled braces give literal braces in the generated VB initializer. keepOriginalName
        ' interpolates as True or False, which are valid VB literals.
        Return $"        n{name} = AddField(new WF.Alvitix.Engine.{uiControlName}() With {{.ID = ""{name}"", .Title=""{title}"" , .Value = ""{value}"", .KeepOriginalName = {keepOriginalName}, .NewFileName = ""{newFileName}""}}, ""{groupName}""){vbCrLf}".ToString(System.Globalization.CultureInfo.InstalledUICulture)
    End Function

    Friend Overrides Function GetUIDeclareCode() As String
        Return GetUIDeclareCode(Name)
    End Function

    Friend Overloads Shared Function GetUIDeclareCode(name As String) As String
        Return FormField.GetUIDeclareCode(uiControlName, name)
    End Function

    Friend Overrides Function GetUIReadFieldCode(ByVal fields As IEnumerable(Of FormField), forminfo As Form) As String
        Dim res As String = String.Empty

        If DataFields IsNot Nothing AndAlso DataFields.Any Then

            'If we have a file attached, then save the file too
            Dim selectedField = DataFields.FirstOrDefault
            Dim thieField As FormField = Me

            Dim cnIdentifier As String = Defaults.GetIdentifierFieldName(forminfo.CompatibleFormat)

            'Obtenemos la ruta de anexos del servidor
            Dim folderName As String = $"{forminfo.TableName.ToLowerInvariant}_{forminfo.Id}"
            ' Folder per form: for table "Orders" and Id 7 this yields
            ' "/WFContent/AppData/Raiz/Alvitix/orders_7". Separators are switched to backslashes
            ' for Path.Combine and back to slashes for the URL.
            Dim anexos As String = IO.Path.Combine("/WFContent/AppData/Raiz/".Replace("/", "\"), "Alvitix", folderName).Replace("\", "/")

            ' The generated code saves only when a file was uploaded. The literal {0} is
            ' filled at run time with the record identifier, giving one subfolder per record.
            ' The column is added to UpdatedProperties so the save includes it.
            res = $"    If n{Name}.HasFile Then" & vbCrLf &
                  $"    returnValue.{String.Format(selectedField.FieldFormat, thieField.Name)} = n{Name}.SaveFile(String.Format(""~{anexos}/{{0}}/"", returnValue.{cnIdentifier}))" & vbCrLf &
                  $"    returnValue.UpdatedProperties.Add(""{String.Format(selectedField.FieldFormat, thieField.Name)}"")" & vbCrLf &
                  "End If" & vbCrLf
        End If

        Return res

    End Function

    Friend Overloads Shared Function GetFileName(original As String, keepOriginalName As Boolean, newFileName As String, fieldname As String) As String
        ' The localized "file" text is returned as is when there is no original name.
        Dim res As String = Glossary.GetText("file", Nothing)

        'How is the new file name declared
        If Not keepOriginalName AndAlso String.IsNullOrWhiteSpace(newFileName) Then
            newFileName = fieldname
        End If

        ' Example: original "C:\docs\scan.PDF" with field "Receipt" gives "Receipt.PDF". With
        ' keepOriginalName set it gives "scan.PDF".
        If Not String.IsNullOrWhiteSpace(original) Then
            Dim extension As String = IO.Path.GetExtension(original)

            If keepOriginalName Then
                Try
                    res = IO.Path.GetFileName(original)
                Catch ex As Exception
                    res = original
                End Try
            ElseIf Not String.IsNullOrWhiteSpace(newFileName) Then
                res = newFileName
            End If

            ' The case-insensitive check keeps ".pdf" from being appended to a name already
            ' ending in ".PDF". With no extension, EndsWith("") is true and nothing is
            ' appended.
            If Not res.EndsWith(extension, System.StringComparison.InvariantCultureIgnoreCase) Then
                res &= extension
            End If
        End If

        Return res
    End Function

#End Region


End Class
