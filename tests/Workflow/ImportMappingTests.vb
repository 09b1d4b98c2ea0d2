Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports TipoMapeamento = DrataVia.WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento
Imports Xunit

Namespace Workflow

    ''' <summary>
    ''' The old-to-new id map that a process import fills and the modules read.
    ''' </summary>
    Public Class ImportMappingTests

        <Fact>
        Public Sub StepMappedByTheImporterIsReadAsEtapaByTheModules()
            Dim mapping As New ImportMapping()
            mapping.AddMappedValue(TipoMapeamento.Step, 12, 57)
            Assert.Equal(57, mapping.GetMappedValue(TipoMapeamento.Etapa, 12))
            Assert.True(mapping.ExistsMappedValue(TipoMapeamento.Etapa, "12"))
            ' An activity recorded under Alias is found as Atividade.
            mapping.AddMappedValue(TipoMapeamento.Alias, 3, 30)
            Assert.Equal(30, mapping.GetMappedValue(TipoMapeamento.Atividade, 3))
        End Sub

        <Fact>
        Public Sub FirstMappingWinsAndUnmappedValuesGiveDefaults()
            Dim mapping As New ImportMapping()
            mapping.AddMappedValue(TipoMapeamento.Node, 1, 10)
            mapping.AddMappedValue(TipoMapeamento.Node, 1, 20)
            Assert.Equal(10, mapping.GetMappedValue(TipoMapeamento.Node, 1))
            Assert.Equal(0, mapping.GetMappedValue(TipoMapeamento.Node, 2))
            Assert.Equal(String.Empty, mapping.GetMappedValue(TipoMapeamento.Usuario, "u7"))
            Assert.Equal("-1", mapping.GetMappedValue(TipoMapeamento.CodDestino, "x"))
        End Sub

        <Fact>
        Public Sub ListAllKeysGivesOnlyThatKindWithoutItsPrefix()
            Dim mapping As New ImportMapping()
            mapping.AddMappedValue(TipoMapeamento.Atividade, 4, 40)
            mapping.AddMappedValue(TipoMapeamento.Etapa, 4, 41)
            Dim keys = mapping.ListAllKeys(TipoMapeamento.Atividade)
            Assert.Single(keys)
            Assert.Equal("40", keys("4"))
        End Sub

    End Class

End Namespace
