' Declares the two plug-in base classes for forms: DataSourceProvider, whose subclasses build a
' DataSet from a data source configuration, and FormPublishProvider, whose subclasses react when a
' form is published. Both use MEF's InheritedExport, so each concrete subclass is exported under
' its base type's contract without its own Export attribute. DataSourceProvider leaves the core
' work abstract: loading, updating and exporting its config, and running the source. It supplies
' overridable defaults for the icon, availability and dependencies, and one fixed JSON serializer
' for configs.
Imports Newtonsoft.Json
Imports System.Xml.Linq
Imports System.ComponentModel.Composition

Namespace Providers
	''' <summary>
	''' Subclasses must implement every MustOverride member. They can rely on the defaults below for
	''' the Overridable ones.
	''' </summary>
	<Serializable()>
	<InheritedExport> _
	Public MustInherit Class DataSourceProvider
        Public MustOverride ReadOnly Property Identifier As String
        'Title used on designer
        Public MustOverride ReadOnly Property Title As String
        'Returns a JQueyBuilder class name which will be used to generate a configuration screen in the Designer (if needed)
        Public MustOverride ReadOnly Property ConfigControlName As String
        'Determines if the provider returns a DataSet or does it run an internal function to populate controls
        Public MustOverride ReadOnly Property IsFormsFormulaProvider As Boolean

        Public Overridable ReadOnly Property Icon As String
            Get
                ' The fallback icon is a fixed inline PNG data URI, so it works as an image source
                ' without a separate file. Subclasses override Icon to show their own.
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEYAAABGCAMAAABG8BK2AAAAK3RFWHRDcmVhdGlvbiBUaW1lAHF1aSAxIGZldiAyMDI0IDA5OjQ3OjU4IC0wMzAwgmZhQwAAAAd0SU1FB+gCAQw3Co13twQAAAAJcEhZcwAAHsEAAB7BAcNpVFMAAAAEZ0FNQQAAsY8L/GEFAAAC+lBMVEXW1tbY19bW2NjR09TQ0tPS1da2v8SNn6uDmKWBlqSQoq3Mz9LW1tiptb1WeYxAaYBFaoBCaoBGbIHP0tS9xMldfpFDan9KcIaerLWJnKhNcYasuL9lgZJtiJjY2dpifo9AaH9yjJvCyczY2Ng9aH99lKHLz9K6w8iUpK7T1tfU1teisLlSdYiuucCZqLJIbYJfgJN9lqXFzM/Y2NZ0i5o8Zn1Jb4Ryj57Eys7N0NLU1dZqhZY+aH5Vd4tdfI5CaX/S19vP19zT2NuBlqPC1OKIwvJ/vPKAvPF/u/GNwvHJ1uHa2djR1NbR2N2cx+xCrPcyqPY2qPY0qPY4qvaBwfXQ2N5AaoCWprCTxO0+qfVAq/ahyOrHzdB6kZ6yvMLG1eJutvMvp/Y6qPZMrvWtzOl1jpy7xMja2Ne/0uNitfVuuPLA0+Jwi5q20OVSsPU+qvbB1ObW2NqlyulRr/Q8qfY4qPZ2vffS2N46Zn2Owu46qvc8qPWhx+zU2dyGm6jH1uF5u/JGrfeqzOvKztFbe47E1OJltfS4wcZnhJWrzu06qPXW2tuZxe08qveDvvCNoKs+qfaSwvDU2tzM19+cx+7W2t1QcobD1OFJr/iyz+exzulSsfZxuPJjgJJlgpRIrvZPdIiFmqeIwPHQ1NXY19XH1uRsuPary+jS1NWYp7HB0+VdsvRYsPSmsrq50edXsva/0+RVsPVwu/V9k6E9rPeKwvKxu8HM1+B9vfRptfRKrvaJnKe80edXeIuxzubU2NqcyO5DrfiGwPK2wMWHmqZHrvajyu2aqrROsfdRsPa80uSszOyfsLmPpLCfsLqfx+1Cq/aAvfLO2N+Ev/KVxPDU2t7c2ti41/FmufhFrfecyPDW2dy71Omkz/Gmz/Gf0PVtu/ZEq/aSyPRDrvhGq/VAqfVtuPTO1+B8vPKEv/Fst/RKrvW0zuba2tpmtfR6vvXQ1txdtvnM09x+vvPQ1dqCvfExqfety+m81OlYtPjL1d+ny+y60uXJ1d4+2ckDAAAAAXRSTlMAQObYZgAABExJREFUeNrtlml0E1UUx+dNDEgb6HTSJaUQQ6ZrGqg6UhtaltYKglZII6lT2qqhNi2IBSWCqdgWrWBTNgURRagKKtaqqFjFBRdcqPu+71sVkNUVPMeXNvclrRzOnfngB4//+TQf5pd3//f+7wvH/a9/VV712vQPCNlx9Iha7fmL70/Ze2Sry69Su7uLpH4V/f5HiVKv8vE5u/8kfQ7T+YtT0aBff+tT1oJt07RQFM+hwxHHMa9r0kRRlAMHwxip62efNopv336G8Tb/NF8bZf7uPXuBIv/Qrc0YRXH9WMAmcM3X32zEa/u334VL+r4o7Ezg08/w+vyLL78CSsuursjpk1Wk6P0PPqwDzEcff4KMKzHzYQXfp79TtjJE8b/7HkFS0l59DfR6Jn0PvPFmfYhS8tbbXiTFuNPiju1RfluHgY7pK00t0Ov1a5EUWb/FIvZKaHtJTzi+5mWgKLu6ZORZbFk5QoiSstNBOLmzEYa9/oUXzUgK9/wGOEz+iFyJ2jvZD5Sy1huQ9krW4QkhyvilcfSjHc88CxU5n5uOpaRVCGDMU5XUXv7pdlZS7VwJSTE+ARUl2DvGEE6azSh1M588G2tv6Wiw171CRzhvw+OwHj3bq7D2Gh4dB4eJGVRO7e18jFFmzgjgKJxhSR6bmIdzDRwpXL0M7H1kWzHSXnN13nho0pB06qa5aivMne+hzdjpdVSMBnvFDonae/8DHkhS+4NYY+7JEMFecUsmtffedqD47puDpehNQ2FisqPu5LlNm+/yMXvvxlL4yjaguG+Ppk1a1MpWteuOQpy9xJx+G7N3QzWlBBZvhBXjaZyCtJcmKQYo11byhJt3y62Msr4Zm4HoCpaBm5IpRV5bC8a03LwOSSH6gaxJQinNo3zjcmiSx796DdIYW1Y2DG9OMEmk+Ep/qKSVrlXIFUP4ZDs0yXJGOaUEWtltsmw5NgPSknGsSUurgxm4fiq72hobkLtXuiZ1YZ8myc3XQaxLZtUg7ZUdVzN77SMNtKSGRrYcmhbzSIpuVE7oLOJCE113XAGzVym7ahHSXoPJDhRLqoNWMO+yy+Ffj++KBdgmxQ2D5WC5xErzJ8+5FCamrnYucvdK1ovZussLNslbUwvGOGfNxiapnC0qIbGSukkuuPAithyqsBnQJbmB4i61UR+Kz2fLoWwGdjnoTPbQBSnEZpxDf7v43KnTnCU9cp2HvCCJbTBQaAaMlEKKzpw4qVdnTZ6CtTedZUAcYQ36QCYUMBViV4w1Lx8oYweYSY9kJnJcMYqcdhprUs7puQ5VGsOMMY5KBGPEbHv8ySoUf8qpBOzNYvaqlZA40gaHSY/XTEnJyGTWJGmEiGJKalq4iScJGimW3tkIaZjGmoThcZHXcJKo6TjC0GRDZBDi4mMFUfWTkGjSRyaNGAYPiRHUKlaMMvbLpX7AwBPValBUdP/UE153gmrpjrE7iIbnv6+/AYfZzn2+4pl3AAAAAElFTkSuQmCC"
            End Get
        End Property

        'Used to actually run the process itself
        Public MustOverride Function RunDataSource(dsConfig As Structs.DataSourceConfig, formValues As Interfaces.IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As DataSet
        'Returns the type of config object used, to be hydrated from the designer config data
        Public MustOverride Function GetConfigObjectType() As Type
        ''' <summary>
        ''' Reads from a System.Xml XmlNode, whereas ExportFileConfig builds a LINQ to XML XElement.
        ''' A subclass implementing both works with two different XML APIs.
        ''' </summary>
        Public MustOverride Function LoadConfigFromFile(configNode As Xml.XmlNode) As Structs.DataSourceConfig
        ''' <summary>
        ''' Returns a DataSourceConfig rather than changing anything in place. Callers should use
        ''' the returned object, not assume baseconfig was modified.
        ''' </summary>
        Public MustOverride Function UpdateConfigParams(baseconfig As Structs.DataSourceConfig, controlConfigs As IEnumerable(Of Structs.ControlConfig), controlMappings As Dictionary(Of String, String)) As Structs.DataSourceConfig
        Public MustOverride Function ExportFileConfig(dsConfig As Structs.DataSourceConfig, formConfig As Objects.FormularioConfig) As XElement

        ''' <summary>
        ''' A plain read/write value with no validation. Nothing in this base class reads it, so it
        ''' holds whatever the caller last assigned, or 0 if never set.
        ''' </summary>
        Public Property FormId As Integer
        'Used to determine if the provider can be used on the particular environment
        Public Overridable ReadOnly Property Enabled As Boolean
            Get
                ' Defaults to True, so a provider stays usable everywhere unless a subclass
                ' overrides this.
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The default is Nothing, not an empty string. Callers must treat Nothing as "no external
        ''' dependency".
        ''' </summary>
        Public Overridable Function GetExternalDependency(dsConfig As Structs.DataSourceConfig) As String
            Return Nothing
        End Function
        ''' <summary>
        ''' Same contract as GetExternalDependency: Nothing means none.
        ''' </summary>
        Public Overridable Function GetInternalDependency(dsConfig As Structs.DataSourceConfig) As String
            Return Nothing
        End Function
        ''' <summary>
        ''' Not overridable, so every provider serializes its config through Json.NET in one shared
        ''' way. Json.NET returns the text "null" when dsConfig is Nothing.
        ''' </summary>
        Public Function SerializeConfig(dsConfig As Structs.DataSourceConfig) As String
            Return JsonConvert.SerializeObject(dsConfig)
        End Function

        ''' <summary>
        ''' The base returns Nothing rather than an empty list. Callers must check for Nothing
        ''' before iterating.
        ''' </summary>
        Public Overridable Function GetOverridableFileNames(dsConfig As Structs.DataSourceConfig) As List(Of String)
            Return Nothing
        End Function

    End Class

	''' <summary>
	''' This is an independent plug-in contract that also uses InheritedExport, so each subclass is
	''' exported under FormPublishProvider.
	''' </summary>
	<Serializable()>
	<InheritedExport> _
	Public MustInherit Class FormPublishProvider
		''' <summary>
		''' This is the only member. It is a Sub, so a publish handler cannot hand a result back
		''' through this signature.
		''' </summary>
		Public MustOverride Sub FormPublished(formConfig As Interfaces.IFormulario)
	End Class

End Namespace
