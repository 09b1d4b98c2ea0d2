' The mapped Friend properties (Prazo.TipoInt, Marker.TipoInt, Modulo.CategoryKey, ItemRestricao.AcaoTipoInt,
' Configuracao.FiltrarEtapas, ...) are read and filtered on by the workflow domain.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.WFWorkflow.Domain")>
