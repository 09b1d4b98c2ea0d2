' LorvavexAppLoader registers the work area's routes in PreStart; the site runs it at start.
<Assembly: System.Web.PreApplicationStartMethod(GetType(DrataVia.WFWorkflow.UI.LorvavexAppLoader), "PreStart")>
