' Resolves named context values and expands text templates that contain value tokens and function
' calls. Values saved here go into the current HTTP request's Items when a request is active, and
' otherwise into a per-thread dictionary shared by all threads under a lock. Lookups check stored
' values first, following dotted property paths, then ask each registered provider in turn, and
' the first non-Nothing answer wins. ReplaceContextValues expands %#…#% function tokens, recursing
' into nested calls, and then expands %%name%% tokens. Provider failures are logged as events and
' skipped, so unresolved tokens become empty strings.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.Monitoring

Namespace ContextManagement
Public Module ContextManager
  ''' <summary>
  ''' Holds values for threads that run outside an HTTP request, keyed by managed thread id. Every
  ''' read and write of this dictionary and its inner dictionaries happens inside SyncLock on it.
  ''' </summary>
  Private ThreadDictionaries As New Dictionary(Of Integer, Dictionary(Of String, Object))
  ''' <summary>
  ''' Saving a name that already exists overwrites its value. Inside a request the value lives in
  ''' HttpContext.Items for that request only; otherwise it goes to the calling thread's dictionary.
  ''' </summary>
  Public Sub SaveToContext(ByVal name As String, ByVal value As Object)
    name = ClearName(name)
    ' TrySaveToContext returns False only when there is no current HttpContext, so the thread
    ' dictionary is the fallback store.
    If Not TrySaveToContext(name, value) Then
      SyncLock ThreadDictionaries
      Dim threadDictionary As New Dictionary(Of String, Object)
      If ThreadDictionaries.ContainsKey(Environment.CurrentManagedThreadId) Then
        threadDictionary = ThreadDictionaries.Item(Environment.CurrentManagedThreadId)
      End If
      If Not threadDictionary.ContainsKey(name) Then
        threadDictionary.Add(name, value)
      Else
        threadDictionary(name) = value
      End If
      If ThreadDictionaries.ContainsKey(Environment.CurrentManagedThreadId) Then
        ThreadDictionaries(Environment.CurrentManagedThreadId) = threadDictionary
      Else
        ThreadDictionaries.Add(Environment.CurrentManagedThreadId, threadDictionary)
      End If
      End SyncLock
    End If
  End Sub
  ''' <summary>
  ''' Lookup order is request Items, then application state, then the calling thread's dictionary,
  ''' and Nothing is returned when none has the name. A Nothing stored in Items counts as not found,
  ''' so the search falls through.
  ''' </summary>
  Public Function GetFromContext(ByVal name As String) As Object
    name = ClearName(name)
    Dim coi As Object = TryGetFromContext(name)
    If coi IsNot Nothing Then
      Return coi
    Else
      SyncLock ThreadDictionaries
      Dim threadDictionary As Dictionary(Of String, Object) = Nothing
      If ThreadDictionaries.ContainsKey(Environment.CurrentManagedThreadId) Then
        threadDictionary = ThreadDictionaries.Item(Environment.CurrentManagedThreadId)
        If threadDictionary.ContainsKey(name) Then
          Return threadDictionary(name)
        End If
      End If
      Return Nothing
      End SyncLock
    End If
  End Function
  ''' <summary>
  ''' Removes one token marker from each end, checked separately. For example, "%%Order.Total%%"
  ''' becomes "Order.Total", "%#Fn(x)#%" becomes "Fn(x)", and "%%abc#%" becomes "abc". A Nothing
  ''' name throws here.
  ''' </summary>
  Private Function ClearName(ByVal name As String) As String
    If name.StartsWith("%%") OrElse name.StartsWith("%#") Then
      name = name.Substring(2)
    End If
    If name.EndsWith("%%") OrElse name.EndsWith("#%") Then
      name = name.Substring(0, name.Length - 2)
    End If
    Return name
  End Function
  Private Function TrySaveToContext(ByVal name As String, ByVal value As Object) As Boolean
    name = ClearName(name)
    If HttpContext.Current IsNot Nothing Then
      If HttpContext.Current.Items.Contains(name) Then
        HttpContext.Current.Items(name) = value
      Else
        HttpContext.Current.Items.Add(name, value)
      End If
      Return True
    End If
    Return False
  End Function
  ''' <summary>
  ''' Does not normalize the name, so callers must pass names without markers. Application state is
  ''' consulted only when the request Items lack the name.
  ''' </summary>
  Private Function TryGetFromContext(ByVal name As String) As Object
    If HttpContext.Current IsNot Nothing Then
      If HttpContext.Current.Items.Contains(name) Then
        Return HttpContext.Current.Items.Item(name)
      ElseIf HttpContext.Current.Application IsNot Nothing AndAlso HttpContext.Current.Application.Item(name) IsNot Nothing Then
        Return HttpContext.Current.Application.Item(name)
      End If
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Gathers the union of categories across providers, compared case-insensitively, keeping the
  ''' spelling seen first. A provider that throws is logged and the others are still listed.
  ''' </summary>
  Public Function ListContextCategories() As IEnumerable(Of String)
    Dim categories As New List(Of String)
    For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders()
      Try
        Dim vars As IEnumerable(Of ContextVariable) = provider.ListContextVariables()
        If vars IsNot Nothing Then
          For Each cat As String In (From v In vars Select v.Category).Distinct(StringComparer.InvariantCultureIgnoreCase)
            If Not categories.Contains(cat, StringComparer.InvariantCultureIgnoreCase) Then
              categories.Add(cat)
            End If
          Next
        End If
      Catch ex As Exception
        Events.Raise(EventTypes.Error, $"ContextManager.ListContextCategories [{provider.Identifier}]", ex.ToString(), EventCodes.Context, Nothing)
      End Try
    Next
    Return categories
  End Function
  Public Function ListContextVariables(Optional categories As IEnumerable(Of String) = Nothing) As IEnumerable(Of ContextVariable)
    ' Cache key per category filter. For example, {"User","Site"} gives suffix "User.Site" and
    ' Nothing gives "ALL". An empty collection applies no filter but gets its own key.
    Dim key As String = $"Lorvavex.Context.ListContextVariables.{If(categories Is Nothing, "ALL", String.Join(".", categories))}"
    ' The cache only exists inside an HTTP request, so outside one the providers are queried on
    ' every call.
    Dim variables As IEnumerable(Of ContextVariable) = CType(TryGetFromContext(key), IEnumerable(Of ContextVariable))
    If variables IsNot Nothing Then
      Return variables
    End If
    Dim list As New List(Of ContextVariable)
    For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders()
      Try
        Dim providerValues As IEnumerable(Of ContextVariable) = provider.ListContextVariables()
        If providerValues IsNot Nothing AndAlso providerValues.Any() Then
          ' categories?.Any is Nothing when categories is Nothing, and the If treats that as
          ' False, so both Nothing and an empty list mean no filter.
          If categories?.Any Then
            providerValues = providerValues.Where(Function(v) categories.Contains(v.Category, StringComparer.InvariantCultureIgnoreCase)).Select(Function(v) v)
          End If
          If providerValues IsNot Nothing AndAlso providerValues.Any() Then
            For Each value As ContextVariable In providerValues
              ' Duplicates, as judged by ContextVariable's equality, keep the instance from the
              ' earliest provider.
              If Not list.Contains(value) Then
                list.Add(value)
              End If
            Next
          End If
        End If
      Catch ex As Exception
        Events.Raise(EventTypes.Error, $"ContextManager.ListContextVariables [{provider.Identifier}]", ex.ToString(), EventCodes.Context, Nothing)
      End Try
    Next
    ' The result is sorted by Category, then Name. This query is deferred over list, while the
    ' cache receives an array snapshot.
    variables = (From r As ContextVariable In list Select r Order By r.Category, r.Name)
    ' Empty results are not cached, so a later call queries the providers again.
    If variables IsNot Nothing AndAlso variables.Any() Then
      TrySaveToContext(key, variables.ToArray())
    End If
    Return variables
  End Function
  ''' <summary>
  ''' Same gathering as ListContextVariables, but limited to providers whose Identifier matches
  ''' case-insensitively, with Nothing or empty meaning all providers. The result is never cached
  ''' and is returned as a sorted array.
  ''' </summary>
  Public Function ListContextVariablesbyProvider(providerIdentifiers As IEnumerable(Of String), Optional categories As IEnumerable(Of String) = Nothing) As IEnumerable(Of ContextVariable)
    Dim list As New List(Of ContextVariable)
    For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders
      Try
        If providerIdentifiers?.Any() Then
          If Not providerIdentifiers.Contains(provider.Identifier, StringComparer.InvariantCultureIgnoreCase) Then
            Continue For
          End If
        End If
        Dim providerValues As IEnumerable(Of ContextVariable) = provider.ListContextVariables()
        If providerValues IsNot Nothing AndAlso providerValues.Any() Then
          If categories?.Any Then
            providerValues = providerValues.Where(Function(v) categories.Contains(v.Category, StringComparer.InvariantCultureIgnoreCase)).Select(Function(v) v)
          End If
          If providerValues IsNot Nothing AndAlso providerValues.Any() Then
            For Each value As ContextVariable In providerValues
              If Not list.Contains(value) Then
                list.Add(value)
              End If
            Next
          End If
        End If
      Catch ex As Exception
        Events.Raise(EventTypes.Error, $"ContextManager.ListContextVariables [{provider.Identifier}]", ex.ToString(), EventCodes.Context, Nothing)
      End Try
    Next
    Return (From r As ContextVariable In list Select r Order By r.Category, r.Name).ToArray()
  End Function
  ''' <summary>
  ''' Converts with the invariant culture and unwraps Nullable targets. For example, with T =
  ''' Integer? and a stored "42", ChangeType("42", Integer) gives 42. Any lookup or conversion
  ''' failure returns defaultValue.
  ''' </summary>
  Public Function GetContextValue(Of T)(ByVal name As String, ByVal defaultValue As T) As T
    Dim value As T = defaultValue
    Try
      Dim o As Object = GetContextValue(name)
      If o IsNot Nothing Then
        Dim valueType As Type = GetType(T)
        If valueType.IsGenericType AndAlso valueType.GetGenericTypeDefinition() = GetType(Nullable(Of)) Then
          valueType = Nullable.GetUnderlyingType(valueType)
        End If
        value = CType(Convert.ChangeType(o, valueType, CultureInfo.InvariantCulture), T)
      End If
    Catch ex As Exception
      ' swallow the error and leave the default value
      value = defaultValue
    End Try
    Return value
  End Function
  ''' <summary>
  ''' A stored value always takes precedence over providers. Among providers, the order from
  ''' GetProviders decides, and a throwing provider is logged as a warning before the next is tried.
  ''' </summary>
  Public Function GetContextValue(ByVal name As String) As Object
    name = ClearName(name)
    Dim val As Object = ReadStoredValue(name)
    If val IsNot Nothing Then
      Return val
    Else
      For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders()
        Try
          val = provider.GetContextValue(name)
          If val IsNot Nothing Then
            Return val
          End If
        Catch ex As Exception
          Events.Raise(EventTypes.Warning, $"Context.GetContextValue[{provider.Identifier}]", ex.ToString(), EventCodes.Context, Nothing)
        End Try
      Next
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Dotted names walk public properties from a stored root. For example, "Order.Customer.Name"
  ''' reads GetFromContext("Order"), then .Customer, then .Name, and any missing step yields
  ''' Nothing, letting providers answer instead.
  ''' </summary>
  Private Function ReadStoredValue(ByVal name As String) As Object
    If Not name.Contains(".") Then
      Return GetFromContext(name)
    Else
      Dim names As String() = name.Split(CType(".", Char))
      Dim val As Object = GetFromContext(names(0))
      If val Is Nothing Then
        Return Nothing
      Else
        For i As Integer = 1 To UBound(names)
          val = ReadPropertyValue(val, names(i))
          If val Is Nothing Then
            Return Nothing
          End If
        Next
        Return val
      End If
    End If
  End Function
  Private Function ReadPropertyValue(ByVal baseObject As Object, ByVal propertyName As String) As Object
    ' GetProperty(String) matches public properties only, case-sensitively, so fields are not
    ' reachable through a dotted path.
    Dim pi As PropertyInfo = baseObject.GetType().GetProperty(propertyName)
    If pi IsNot Nothing Then
      Return pi.GetValue(baseObject)
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Functions are expanded first, and their output then passes through token replacement, so a
  ''' function may return text that contains %%name%% tokens.
  ''' </summary>
  Public Function ReplaceContextValues(ByVal baseContent As String) As String
    baseContent = ReplaceContextFunctions(baseContent)
    Return ReplaceContextStrs(baseContent)
  End Function
  Private Function ReplaceContextFunctions(ByVal replaceText As String) As String
    ' Skips the regex when either marker is absent.
    If replaceText.IndexOf("%#") = -1 OrElse replaceText.IndexOf("#%") = -1 Then
      Return replaceText
    End If
    ' The greedy non-whitespace run extends each match to the last "#%" before whitespace, which
    ' lets nested calls match as one unit. Whitespace ends the run, so "%#Fn(a, b)#%" is not
    ' matched and stays literal.
    Dim regvar As String = "%# *[A-Za-z0-9]*[^\s]*[A-Za-z0-9]*#%"
    Return Regex.Replace(replaceText, regvar, AddressOf ReplaceFunction)
  End Function
  ''' <summary>
  ''' Any failure replaces the token with an empty string. "NOMATCH" appears in the log only if
  ''' reading the match text itself failed.
  ''' </summary>
  Private Function ReplaceFunction(ByVal objMatch As Match) As String
    Dim funcText As String = "NOMATCH"
    Try
      funcText = objMatch.ToString
      Return ReplaceFunction(funcText, 1)
    Catch ex As Exception
      Events.Raise(EventTypes.Warning, "ContextManagement.ReplaceFunction", funcText, EventCodes.Context, Nothing)
    End Try
    Return String.Empty
  End Function
  ''' <summary>
  ''' level starts at 1, and nesting deeper than 10 throws; the outer Catch logs it and returns an
  ''' empty string. Value tokens inside the call are expanded before providers see it.
  ''' </summary>
  Private Function ReplaceFunction(ByVal functionStr As String, ByVal level As Integer) As String
    Try
      If level > 10 Then
        Throw New Exception("ContextManagement.ReplaceFunction: Maximum recursion level reached.")
      End If
      If functionStr.Contains("%%") Then
        functionStr = ReplaceContextStrs(functionStr)
      End If
      ' Substring(2) skips the opening marker so only a nested call triggers recursion. For
      ' example, "%#Upper(%#Trim(x)#%)#%" evaluates "%#Trim(x)#%" to r and continues with
      ' "%#Upper(r)#%".
      If functionStr.Substring(2).Contains("%#") Then
        functionStr = GetOuterFunction(functionStr).Replace("||RESULT||", ReplaceFunction(GetInnerFunction(functionStr), level + 1))
      End If
      Dim result As Object
      For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders()
        Try
          ' Providers receive the call text with every marker removed, such as "Upper(r)". The
          ' first non-Nothing result wins, and a conversion failure counts as that provider's
          ' failure.
          result = provider.ExecuteFunction(functionStr.Replace("%#", String.Empty).Replace("#%", String.Empty))
          If result IsNot Nothing Then
            Return CType(result, String)
          End If
        Catch ex As Exception
          Events.Raise(EventTypes.Warning, $"ContextManagement.ReplaceFunction [{provider.Identifier}]", functionStr, EventCodes.Context, Nothing)
        End Try
      Next
    Catch ex As Exception
      Events.Raise(EventTypes.Warning, "ContextManagement.ReplaceFunction", functionStr, EventCodes.Context, Nothing)
    End Try
    Return String.Empty
  End Function
  ''' <summary>
  ''' Keeps everything up to the first "(" and from the last ")". For example,
  ''' "%#Upper(%#Trim(x)#%)#%" gives "%#Upper(||RESULT||)#%".
  ''' </summary>
  Private Function GetOuterFunction(ByVal functionStr As String) As String
    Dim start As Integer = functionStr.IndexOf("(")
    Dim [end] As Integer = functionStr.LastIndexOf(")")
    If start = -1 OrElse [end] = -1 OrElse [end] <= start Then
      Throw New Exception("ContextManagement.GetOuterFunction: Invalid function format.")
    End If
    Return $"{functionStr.Substring(0, start + 1)}||RESULT||{functionStr.Substring([end])}"
  End Function
  ''' <summary>
  ''' Takes the text between the first "(" and the last ")", then the span from its first "%#"
  ''' through its last "#%"; the +2 keeps the closing marker. "%#Upper(%#Trim(x)#%)#%" yields
  ''' "%#Trim(x)#%".
  ''' </summary>
  Private Function GetInnerFunction(ByVal functionStr As String) As String
    Dim start As Integer = functionStr.IndexOf("(")
    Dim [end] As Integer = functionStr.LastIndexOf(")")
    If start = -1 OrElse [end] = -1 OrElse [end] <= start Then
      Throw New Exception("ContextManagement.GetInnerFunction: Invalid function format.")
    End If
    Dim innerText As String = functionStr.Substring(start + 1, [end] - start - 1)
    start = innerText.IndexOf("%#")
    [end] = innerText.LastIndexOf("#%")
    If start = -1 OrElse [end] = -1 OrElse [end] <= start Then
      Throw New Exception("ContextManagement.GetInnerFunction: Invalid function format.")
    End If
    Return innerText.Substring(start, [end] - start + 2)
  End Function
  Private Function ReplaceContextStrs(ByVal ReplaceText As String) As String
    If ReplaceText.IndexOf("%%") = -1 Then
      Return ReplaceText
    End If
    ' Unlike the function pattern, this one excludes % inside the name, so "%%a%%%%b%%" yields two
    ' separate matches.
    Dim regvar As String = "%% *[A-Za-z0-9]*[^\s%]*[A-Za-z0-9]*%%"
    Return Regex.Replace(ReplaceText, regvar, AddressOf ReplacePattern)
  End Function
  Private Function ReplacePattern(ByVal objMatch As Match) As String
    Dim item As String = objMatch.ToString
    Try
      For Each provider As ContextReplacementProviderBase In ContextProviders.GetProviders()
        Try
          ' Removing the markers leaves a possibly dotted name, such as "Order.Total", which
          ' GetContextValue resolves through stored objects and then providers. Unresolved tokens
          ' become an empty string.
          Dim result As Object = GetContextValue(item.Replace("%%", String.Empty))
          If result IsNot Nothing Then
            Return result.ToString
          End If
        Catch ex As Exception
          Events.Raise(EventTypes.Warning, $"ContextManagement.ReplacePattern [{provider.Identifier}]", item, EventCodes.Context, Nothing)
        End Try
      Next
    Catch ex As Exception
      Events.Raise(EventTypes.Warning, "ContextManagement.ReplacePattern", item, EventCodes.Context, Nothing)
    End Try
    Return String.Empty
  End Function
End Module
End Namespace
