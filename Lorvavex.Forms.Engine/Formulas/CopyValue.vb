' Passes one input through: ExecuteFormula returns the object stored under FORMFIELD with no
' conversion or check, so the caller gets back the same type it supplied.
Imports Lorvavex.Forms.Constantes
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace Formulas
''' <summary>
''' Formula COPYVALUE returns the FORMFIELD value as passed, without conversion.
''' </summary>
Public Class CopyValue
    Inherits FormulaProvider

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "COPYVALUE"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return MngGlossary.GetText("copyvalue")
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Category As String
        Get
            ' Listed under TEXT even though the value passes through unconverted and may be of any
            ' type.
            Return "INTERNAL|TEXT"
        End Get
    End Property

    ''' <summary>
    ''' The single entry sets no tooltip, unlike the parameters of the other formulas, and its type
    ''' is FormField.
    ''' </summary>
    Public Overrides ReadOnly Property Parameters As Generic.IEnumerable(Of Structs.FormulaParameter)

        Get
            Return { _
                New FormulaParameter With {
                    .ParameterName = "FORMFIELD",
                    .ParameterType = ParamType.FormField,
                    .IsRequired = True
                }
             }

        End Get
    End Property

    Public Overrides Function ExecuteFormula(params As Generic.Dictionary(Of String, Object)) As Object
        ' A Nothing params throws NullReferenceException here. A missing key returns Nothing.
        If params.ContainsKey("FORMFIELD") Then
            ' A key that is present but holds Nothing returns Nothing, the same as a missing key.
            Return params("FORMFIELD")
        End If
        Return Nothing
    End Function

End Class
End Namespace
