' FormGrid and FormGridFormula are Friend modules; the toolbox web controls (DrataVia.SelbeRa.Toolbox.Web.UI) and the forms UI (DrataVia.SelbeRa.UI, assembly App) use them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.SelbeRa.Toolbox.Web.UI")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("App")>
