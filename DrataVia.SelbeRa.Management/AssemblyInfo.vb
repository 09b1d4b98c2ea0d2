' FormGrid and FormGridFormula are Friend modules; the toolbox web controls (054) and the forms UI (014, assembly App) use them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DrataVia.SelbeRa.Toolbox.Web.UI")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("App")>
