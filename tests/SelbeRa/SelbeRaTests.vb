' Tests old-generation form management and code generation. Forms are added, read, listed, checked
' and deleted through DLFormulario, and listed by area through DataTools.Execute. ParserClass
' generates value-object and facade classes from an XML entity structure. Two UI tests cover
' FormsControl's validators on sibling controls and ControlState's equality. NewForm gives each
' form a unique alias, so every test finds its own rows in a shared database.
Imports System.Data
Imports System.Xml
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports Xunit

Namespace SelbeRa

    ''' <summary>
    ''' Old-generation forms (SelbeRa): forms kept by DrataVia.SelbeRa.Management's management (DLFormulario) through the
    ''' frm_* procedures of db/65_selbera.sql, and the classes DrataVia.SelbeRa.Engine's generator writes for them
    ''' from the templates in web/WFContent/SelbeRa/Template.
    ''' </summary>
    Public Class SelbeRaTests

        ''' <summary>
        ''' A form in portal 1 and area 1, with S plus 12 hex characters of a GUID as its alias; the
        ''' Id that Add returns is stored on the form.
        ''' </summary>
        Private Shared Function NewForm() As confFormulario
            Dim form As New confFormulario With {.PortalID = 1, .AreaID = 1, .Titulo = "Pedido",
                                                 .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DLFormulario().Add(form, 0)
            Return form
        End Function

        ''' <summary>
        ''' An entity with an integer primary key, a sensitive nVarChar of size 50 and a decimal,
        ''' plus a save procedure and a second procedure under the type Aprovar.
        ''' </summary>
        Private Shared Function FormStructure() As XmlDocument
            Dim doc As New XmlDocument()
            doc.LoadXml("<Entity><Class>" &
                        "<Property Name=""Codigo"" DBType=""INT"" IsPK=""True"" IsNull=""False"" />" &
                        "<Property Name=""Nome"" DBType=""nVarChar"" Size=""50"" SensibleData=""True"" />" &
                        "<Property Name=""Valor"" DBType=""Decimal"" Size=""10"" />" &
                        "</Class><Procedure>" &
                        "<CommandText Type=""ProcSave"">fd_Save_Pedido</CommandText>" &
                        "<CommandText Type=""Aprovar"">fd_Aprovar_Pedido</CommandText>" &
                        "</Procedure></Entity>")
            Return doc
        End Function

        <Fact>
        Public Sub FormIsCreatedListedAndReadBack()
            Dim form As confFormulario = NewForm()
            Assert.True(form.Id > 0)

            Dim dl As New DLFormulario()
            Dim read As confFormulario = dl.GetInfo_FormID(form.Id, 0)
            Assert.Equal(form.Apelido, read.Apelido)
            ' NewForm sets no ProcSave, so the name read back is built from the alias.
            Assert.Equal("fd_Save_" & form.Apelido, read.ProcSave)
            Assert.Equal(form.Id, dl.GetInfo_Apelido(form.Apelido, 0).Id)

            ' The new form must be among the listed rows, matched on FOR_N_CODIGO.
            Dim list As DataTable = dl.List(0, -1, False, False, True)
            Assert.Contains(list.Rows.Cast(Of DataRow)(), Function(r) CInt(r("FOR_N_CODIGO")) = form.Id)
        End Sub

        <Fact>
        Public Sub ValueObjectClassIsGeneratedFromTheFormStructure()
            Dim code As String = New ParserClass().ParseValueObject("PedidoValueObject", FormStructure())
            Assert.Contains("Public Class PedidoValueObject", code)
            Assert.Contains("ProcSave(""fd_Save_Pedido""),ProcGeneric(""Aprovar"",""fd_Aprovar_Pedido"")", code)
            Assert.Contains("FieldName(""Codigo""),DBType(DrataVia.DataAccess.Controls.DATypes.Int32),IsPK(),IsNotNull()", code)
            Assert.Contains("Public Property Valor As System.Decimal", code)
            ' The returned string array lists only Nome, the one field marked SensibleData.
            Assert.Contains("Return New String() {""Nome""}", code)
            ' a sensitive field is a String, whatever its type, and half again as long (at least 100)
            Assert.Contains("FieldName(""Nome""),DBType(DrataVia.DataAccess.Controls.DATypes.NVarchar),Size(100)", code)
            ' Nome's size of 50 yields Size(100) above because half again, 75, is below the
            ' minimum of 100.
            Assert.Contains("Public Property Nome As System.String", code)
            ' The facade is generated from the value-object class name alone.
            Assert.Contains("Public Class PedidoFacade", New ParserClass().ParseFacade("PedidoFacade", "PedidoValueObject"))
        End Sub

        <Fact>
        Public Sub AliasAndTitleChecks()
            Dim form As confFormulario = NewForm()
            Dim dl As New DLFormulario()
            ' an alias is taken by a database object of that name (a generated form's table)
            Assert.True(dl.ExisteApelido("FFOR_FORMULARIO", 0))
            Assert.False(dl.ExisteApelido(form.Apelido & "x", 0))
            ' the form's own title does not count against it
            form.Titulo = "T" & form.Apelido
            dl.Update(form, 0)
            ' After the rename, the title check excludes the form's own Id; with -1, which no form
            ' has, the same title counts as taken.
            Assert.False(dl.ExisteTitulo(form.Id, form.Titulo, 0))
            Assert.True(dl.ExisteTitulo(-1, form.Titulo, 0))
        End Sub

        <Fact>
        Public Sub ProcedureGetsAnIntegerParameterAboveOne()
            ' a form in an area of its own (an id above 1), listed by a procedure that takes the area as an INT
            Dim areaId As Integer = 100000 + New Random().Next(1, 800000)
            ' Random.Next(1, 800000) gives 1 to 799999, so the area id falls between 100001 and
            ' 899999.
            Dim form As New confFormulario With {.PortalID = 1, .AreaID = areaId, .Titulo = "Pedido",
                                                 .Apelido = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)}
            form.Id = New DLFormulario().Add(form, 0)
            Dim sep As String = DrataVia.SelbeRa.Management.Constants.Separador
            ' One parameter is one string: name, type, size and value joined by Separador, here
            ' IN_N_AREAID, INT, 4 and the area id.
            Dim parameters As New ArrayList From {"IN_N_AREAID" & sep & "INT" & sep & "4" & sep & areaId}
            Dim forms As DataTable = DataTools.Execute("ConnectionString", "frm_ListFormsByArea", parameters)
            ' Assert.Single requires exactly one form in the new area.
            Assert.Equal(form.Apelido, CStr(Assert.Single(forms.Rows.Cast(Of DataRow)())("Apelido")))
        End Sub

        <Fact>
        Public Sub FieldAfterADateWithOnlyAMinimumStillGetsItsMask()
            ' "Inicio" takes dates from 1 January 2020 on (its Range without a maximum), "Idade" whole numbers
            Dim host As New System.Web.UI.UserControl()
            ' Idade comes after Inicio, a date whose Range has only a minimum; its int type must
            ' still give it the numeric key mask once LoadValidators runs.
            Dim idade As New DrataVia.SelbeRa.Toolbox.Web.UI.TextBox With {.ID = "Idade"}
            Dim form As New DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl()
            host.Controls.Add(New DrataVia.SelbeRa.Toolbox.Web.UI.TextBox With {.ID = "Inicio"})
            host.Controls.Add(idade)
            host.Controls.Add(form)
            ' The Objetos entries name controls by ID, matching the two TextBoxes added to the
            ' same host as the FormsControl.
            form.XmlConfig = "<ControlConfig><Objetos>" &
                             "<Inicio><Apelido>Inicio</Apelido><TipoCampo>datetime</TipoCampo><Range>2020/01/01</Range></Inicio>" &
                             "<Idade><Apelido>Idade</Apelido><TipoCampo>int</TipoCampo></Idade></Objetos></ControlConfig>"

            form.LoadValidators()

            Assert.Equal("return MaskNumber(this, GetKeyCode(event));", idade.Attributes("onKeyPress"))
        End Sub

        <Fact>
        Public Sub ControlStateWithoutANameDiffersFromANamedOne()
            ' Equality ignores the case of the name, so div1p1 equals DIV1p1; an unnamed state
            ' equals neither a named state nor a string.
            Dim named As New ControlState("DIV1p1", True, False)
            Assert.False(New ControlState().Equals(named))
            Assert.False(New ControlState().Equals("DIV1p1"))
            Assert.True(New ControlState("div1p1", True, False).Equals(named))
        End Sub

        <Fact>
        Public Sub DeletedFormIsGone()
            Dim form As confFormulario = NewForm()
            Dim dl As New DLFormulario()
            ' Del reports success; ClearCache drops the entry cached under that Id and alias,
            ' after which reading the Id gives a form with an empty alias.
            Assert.True(dl.Del(form.Id, 0))
            DLFormulario.ClearCache(form.Id, form.Apelido)
            Assert.True(String.IsNullOrEmpty(dl.GetInfo_FormID(form.Id, 0).Apelido))
        End Sub

    End Class

End Namespace
