' Describes a numeric scale question, shown either as a star rating or as a slider, with one
' decimal column named "fieldvalue". Low and high bounds are kept in configuration with defaults
' of 0 and 10. The mobile config, the generated init code and the generated read code all branch
' on Type. In rating mode, the mobile config uses a fixed range of 0 to 5 and the generated
' control steps by 1.
Imports System.Text

<Serializable()> _
Public Class ScaleField
    Inherits FormField
    Public Enum ScaleType
        Rating = 1
        Slider = 2
    End Enum
    Sub New()
        ' DefaultValue later reads DataFields(0), so this column must stay first in the list.
        Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})

    End Sub

    Sub New(ByVal objFormField As FormField)
        MyBase.New(objFormField)

        If (Me.DataFields Is Nothing OrElse Me.DataFields.Count = 0) Then
            Me.DataFields.Add(New FieldDataConfig() With {.NameKey = "fieldvalue", .FieldType = Constants.FieldTypeValues.Decimal, .Field = Me})
        End If
    End Sub

    ''' <summary>
    ''' The setter stores the choice under "Type"; the getter returns Slider without reading it
    ''' back.
    ''' </summary>
    Overridable Property Type As ScaleType
        Get
            Return ScaleType.Slider
        End Get
        Set(value As ScaleType)
            Me.WriteConfiguration("Type", value)
        End Set
    End Property

    Overridable Property LowValue As Integer
        Get
            Return Me.ReadConfiguration("LowValue", 0)
        End Get
        Set(value As Integer)
            Me.WriteConfiguration("LowValue", value)
        End Set
    End Property

    Overridable Property HighValue As Integer
        Get
            Return Me.ReadConfiguration("HighValue", 10)
        End Get
        Set(value As Integer)
            Me.WriteConfiguration("HighValue", value)
        End Set
    End Property


    Public Overrides Property DefaultValue As String
        Get
            ' Reads by position, not by the "fieldvalue" key, unlike the other field types.
            Return Me.DataFields(0).DefaultValue
        End Get
        Set(value As String)
            Me.DataFields(0).DefaultValue = value
        End Set
    End Property
    Public Overrides Function GetMobileConfig() As Object
        ' The slider type sends LowValue and HighValue; the rating type sends a fixed range of 0
        ' to 5. The value falls back to 0 when the default does not read as a number.
        Return New With {.Name = Me.Name, .Title = Me.Title, .IsRequired = Me.IsRequired, .IsReadOnly = Me.IsReadOnly, .UpdateSources = Me.UpdateSources, .Type = If(Me.Type = ScaleType.Slider, "scale", "rating"), .ValidationGroup = Me.ValidationGroup, .Value = Me.GetValue(Of Decimal)(Me.DefaultValue, 0),
                        .LowValue = If(Me.Type = ScaleType.Slider, Me.LowValue, 0),
                        .HighValue = If(Me.Type = ScaleType.Slider, Me.HighValue, 5)
                        }
    End Function
    Friend Overrides Function GetUIInitCode() As String
        ' The rating type steps by whole numbers, and the slider type steps by 0.5.
        Dim step1 = If(Me.Type = ScaleType.Rating, 1, 0.5)
        ' Invariant formatting keeps decimals such as 0.5 written with a dot in the generated
        ' code. The default value is emitted as a quoted string, and a null ValidationGroup
        ' becomes an empty string.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "        n{1} = AddField(New WF.Alvitix.Engine.AlvitixScale() With {{.ID = ""{1}"", .Title = ""{3}"", .Value = ""{4}"", .UpdateSources = {5}, .IsRequired = {6}, .IsReadOnly = {7}, .MinValue = {8}, .MaxValue = {9}, .ValueStep = {10}, .ValidationGroup=""{11}""}}, ""{2}""){0}", vbCrLf, Me.Name, Me.GroupName, EscapeCodeString(Me.Title), Me.GetValue(Of Double)(Me.DefaultValue, 0), Me.UpdateSources, Me.IsRequired, Me.IsReadOnly, Me.LowValue, Me.HighValue, step1, If(Me.ValidationGroup, String.Empty))

    End Function

    Friend Overrides Function GetUIDeclareCode() As String
        Return FormField.GetUIDeclareCode("AlvitixScale", Me.Name)
    End Function
    Friend Overrides Function GetUIReadFieldCode(fields As IEnumerable(Of FormField)) As String
        Dim readCode = New StringBuilder
        If Me.DataFields IsNot Nothing AndAlso Me.DataFields.Any Then
            Dim fieldColumn = Me.DataFields.FirstOrDefault()
            Dim thisField As FormField = Me
            Dim start = String.Empty
            Dim finish = String.Empty
            ' Integer-typed scales wrap the control value in CInt(...). For name "Q3" and
            ' FieldFormat "{0}", this emits returnValue.Q3 = CInt(nQ3.Value).
            If Me.FieldType = Constants.FieldTypeValues.Integer Then
                start = "CInt("
                finish = ")"
            End If
            readCode.AppendFormat("    returnValue.{2} = {3}n{1}.Value{4}{0}    returnValue.UpdatedProperties.Add(""{2}""){0}{0}", vbCrLf, Me.Name, String.Format(fieldColumn.FieldFormat, thisField.Name), start, finish)
        End If

        Return readCode.ToString


    End Function

End Class
