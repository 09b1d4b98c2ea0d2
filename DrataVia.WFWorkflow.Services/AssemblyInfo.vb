' LorvavexAppLoader registers its routes, its resource provider and the periodic tasks in PreStart; the site runs it at start.
<Assembly: System.Web.PreApplicationStartMethod(GetType(DrataVia.WFWorkflow.Services.LorvavexAppLoader), "PreStart")>
