' AlvitixAppLoader registers its Web API routes in PreStart ("Add to PreApplicationStartMethod"); the site runs it at start.
<Assembly: System.Web.PreApplicationStartMethod(GetType(SELVILOR.Alvitix.Lorvavex.AlvitixAppLoader), "PreStart")>
