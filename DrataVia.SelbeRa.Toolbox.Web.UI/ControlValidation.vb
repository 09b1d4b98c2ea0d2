' Carries one input's validation rules as a server control that sits in the page and is found by
' its ID. ControValidationBuilder locates it through a Validator property on the input or its
' host. It reads these properties to decide which ASP.NET validators to add: required, range,
' regular expression, compare and custom. Every property is a plain get/set over its backing
' field, with no checks.
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Sets the markup inserted when the control is dropped from the designer toolbox; {0} is replaced
''' by the registered tag prefix.
''' </summary>
<ToolboxData("<{0}:ControlValidation runat=""server""></{0}:ControlValidation>")>
Public Class ControlValidation
    Inherits System.Web.UI.Control




    ''' <summary>
    ''' Values live in plain fields, not ViewState. Values set in markup are applied again on each
    ''' request, but values set in code are lost on postback.
    ''' </summary>
    Private strRequiredMessage As String
    Private blnRequired As Boolean
    Private strRegEx As String
    Private strRegExMessage As String
    Private strCustomValidator As String
    Private strCustomValidatorMessage As String

    Private strRangeMessage As String
    Private strRangeMinimum As String
    Private strRangeMaximum As String

    Private blnCompare As Boolean
    Private strCompareControl As String
    Private strCompareValue As String
    Private strCompareMessage As String

    Private strErrorMessage As String
    Private blnIsValid As Boolean

    Private intType As System.Web.UI.WebControls.ValidationDataType

#Region "Properties"


    ''' <summary>
    ''' When True, a RequiredFieldValidator is added for the input.
    ''' </summary>
    Public Property Required() As Boolean
        Get
            Return blnRequired
        End Get
        Set(ByVal value As Boolean)
            blnRequired = value
        End Set
    End Property
    Public Property RequiredMessage() As String
        Get
            Return strRequiredMessage
        End Get
        Set(ByVal value As String)
            strRequiredMessage = value
        End Set
    End Property

    ''' <summary>
    ''' A blank or Nothing pattern means no regular expression validator is created.
    ''' </summary>
    Public Property RegEx() As String
        Get
            Return strRegEx
        End Get
        Set(ByVal value As String)
            strRegEx = value
        End Set
    End Property
    Public Property RegExMessage() As String
        Get
            Return strRegExMessage
        End Get
        Set(ByVal value As String)
            strRegExMessage = value
        End Set
    End Property
    ''' <summary>
    ''' The names CPF, CNPJ and UPLOAD select a server check and are compared trimmed and
    ''' case-insensitively.
    ''' </summary>
    Public Property CustomValidator() As String
        Get
            Return strCustomValidator
        End Get
        Set(ByVal value As String)
            strCustomValidator = value
        End Set
    End Property
    Public Property CustomValidatorMessage() As String
        Get
            Return strCustomValidatorMessage
        End Get
        Set(ByVal value As String)
            strCustomValidatorMessage = value
        End Set
    End Property

    Public Property RangeMessage() As String
        Get
            Return strRangeMessage
        End Get
        Set(ByVal value As String)
            strRangeMessage = value
        End Set
    End Property
    ''' <summary>
    ''' Bounds are kept as text and interpreted according to Type. A blank or unparseable Integer or
    ''' Date bound falls back to that type's extreme value.
    ''' </summary>
    Public Property RangeMaximum() As String
        Get
            Return strRangeMaximum
        End Get
        Set(ByVal value As String)
            strRangeMaximum = value
        End Set
    End Property
    Public Property RangeMinimum() As String
        Get
            Return strRangeMinimum
        End Get
        Set(ByVal value As String)
            strRangeMinimum = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on the CompareValidator. CompareToControl and CompareToValue are applied only when
    ''' they are non-blank.
    ''' </summary>
    Public Property HasCompare() As Boolean
        Get
            Return blnCompare
        End Get
        Set(ByVal value As Boolean)
            blnCompare = value
        End Set
    End Property
    Public Property CompareToControl() As String
        Get
            Return strCompareControl
        End Get
        Set(ByVal value As String)
            strCompareControl = value
        End Set
    End Property
    Public Property IsValid() As Boolean
        Get
            Return blnIsValid
        End Get
        Set(ByVal value As Boolean)
            blnIsValid = value
        End Set
    End Property
    Public Property ErrorMessage() As String
        Get
            Return strErrorMessage
        End Get
        Set(ByVal value As String)
            strErrorMessage = value
        End Set
    End Property
    Public Property CompareToValue() As String
        Get
            Return strCompareValue
        End Get
        Set(ByVal value As String)
            strCompareValue = value
        End Set
    End Property
    Public Property CompareMessage() As String
        Get
            Return strCompareMessage
        End Get
        Set(ByVal value As String)
            strCompareMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to ValidationDataType.String, the enum's zero value, for which no range validator
    ''' is created; Double creates none either.
    ''' </summary>
    Public Property Type() As System.Web.UI.WebControls.ValidationDataType
        Get
            Return intType
        End Get
        Set(ByVal value As System.Web.UI.WebControls.ValidationDataType)
            intType = value
        End Set
    End Property
#End Region

End Class
