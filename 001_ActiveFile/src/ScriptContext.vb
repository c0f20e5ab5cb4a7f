''' <summary>
''' Shared module-level slots for the current web request's context, response, request, server and
''' application objects.
''' </summary>
Module ScriptContext
    Public gScriptingContext As System.Web.HttpContext
    Public gResponse As System.Web.HttpResponse
    Public gRequest As System.Web.HttpRequest
    Public gServer As System.Web.HttpServerUtility
    Public gApplication As System.Web.HttpApplication
End Module
