' The portal's IHttpModules register themselves in PreStart ("Add to PreApplicationStartMethod"); AppStart.PreStart
' calls them. One attribute only: Mono's BuildManager runs the first PreApplicationStartMethod of an assembly.
<Assembly: System.Web.PreApplicationStartMethod(GetType(DrataVia.ValdaRex.UI.AppStart), "PreStart")>
