' Turns the string entries of the embedded LocalGlossary resources into one read-only Shared
' property per key, so calling code names a property instead of typing a key string. Every text
' property hands its own key and the shared culture field to the ResourceManager property, which
' builds one manager on first use and keeps it in a shared field for all later reads. No call
' order is required: the first property read creates the manager, and Culture can be set or
' cleared at any time, which changes the result of later reads only. The class keeps no
' per-instance data, and the text properties neither cache, change nor format what GetString
' returns, including Nothing.
Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class LocalGlossary

        ''' <summary>
        ''' Created on the first read of ResourceManager and reused for every later lookup. It is
        ''' Shared, so one instance serves the whole application domain.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing unless Culture is assigned. Nothing does not mean the invariant culture:
        ''' it makes each lookup use the calling thread's CurrentUICulture. Because the field is
        ''' Shared, a value stored here applies to every thread and every request, not only to the
        ''' caller that set it.
        ''' </summary>
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        ''' Every member is Shared and reads only the two shared fields, so an instance holds no
        ''' state of its own. The constructor is Friend, so only code in this assembly can create
        ''' one.
        ''' </summary>
        Friend Sub New()
            ' Only Object's constructor runs here. Neither shared field is touched, so creating an
            ' instance does not build the ResourceManager or change the culture used by the
            ' properties.
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' No lock guards this check. Two threads that arrive before the field is set can
                ' each build a manager, and the one stored last is kept for later calls.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must equal the manifest name of the embedded resources, which
                    ' is the root namespace plus the resx file name without its extension. If they
                    ' differ, lookups throw MissingManifestResourceException instead of returning
                    ' Nothing. Renaming or moving the resx file, or changing the root namespace,
                    ' means this string must change with it.
                    resourceMan = New Global.System.Resources.ResourceManager("Lorvavex.Forms.Management.LocalGlossary", GetType(LocalGlossary).Assembly)
                End If
                ' The same instance is returned on every later call. ResourceManager keeps loaded
                ' resource sets per culture, so repeated lookups do not read the assembly again.
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Returns Nothing unless a culture has been assigned. In that case lookups follow
                ' the current thread's UI culture.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                ' Takes effect on the next property read, because every property passes this field
                ' at call time and nothing caches the returned text. Assigning Nothing restores
                ' the per-thread behaviour. The field is Shared, so setting it while handling one
                ' request changes the language seen by all concurrent requests. Choosing the
                ' language per user through the thread's CurrentUICulture only works while this
                ' stays Nothing.
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' The property has a leading underscore because Partial is a reserved word in Visual
        ''' Basic. The key passed to GetString is still "partial". Renaming this property does not
        ''' touch the resource entry, and renaming the entry requires changing the string below.
        ''' </summary>
        Friend Shared ReadOnly Property _partial() As String
            Get
                ' The lookup falls back from the requested culture to its parent cultures and
                ' finally to the neutral resources in the main assembly. A key that none of them
                ' contains yields Nothing, so callers that concatenate or format the result must
                ' expect that value.
                Return ResourceManager.GetString("partial", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Every property from here on follows the same rule: one key per property, with the key
        ''' text equal to the property name. Keys are matched case-sensitively, so each string must
        ''' keep the exact casing of its resx entry. The class carries the
        ''' StronglyTypedResourceBuilder attribute, so hand edits are lost when the file is rebuilt
        ''' from the resx. Add or rename entries in the resx rather than here.
        ''' </summary>
        Friend Shared ReadOnly Property access() As String
            Get
                ' The list is ordered by property name, and _partial is placed ahead of this one,
                ' before every name that starts with a letter. That makes access the first
                ' lettered key.
                Return ResourceManager.GetString("access", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property actiontype() As String
            Get
                ' The property name and the key string are written separately. Renaming the
                ' property with an editor leaves "actiontype" in place, so the resx entry is still
                ' found, but renaming the entry needs this string changed by hand.
                Return ResourceManager.GetString("actiontype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property add() As String
            Get
                ' GetString matches the whole key. This reads only the entry named add and never
                ' one of the longer keys that begin with add, such as addall or addchart.
                Return ResourceManager.GetString("add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addall() As String
            Get
                ' addall sits directly after add because, when one key is a prefix of another, the
                ' shorter key sorts first.
                Return ResourceManager.GetString("addall", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addchart() As String
            Get
                ' addchart and updchart are separate entries, so editing the text of one leaves
                ' the other unchanged.
                Return ResourceManager.GetString("addchart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addchild() As String
            Get
                ' addchild, childform and formchild are three independent keys even though they
                ' share words, and each property reads only its own entry.
                Return ResourceManager.GetString("addchild", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property adddays() As String
            Get
                ' adddays is add followed by days, so the key has three d's in a row. A resx entry
                ' spelled with two would not be found by this lookup.
                Return ResourceManager.GetString("adddays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addfield() As String
            Get
                ' addfield comes before addfile. The two keys agree up to addfi, and the next
                ' letters are e and l, with e first.
                Return ResourceManager.GetString("addfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addfile() As String
            Get
                ' addfile is a prefix of addfilectt and addfilter, so it sorts ahead of both and
                ' is looked up as an entry of its own.
                Return ResourceManager.GetString("addfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addfilectt() As String
            Get
                ' addfilectt comes before addfilter because, after the shared addfil, the letter e
                ' sorts before t.
                Return ResourceManager.GetString("addfilectt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addfilter() As String
            Get
                ' addfilter, filter and filters are three separate keys, and GetString does not
                ' relate one to another.
                Return ResourceManager.GetString("addfilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addheader() As String
            Get
                ' addheader, customheader, dupheader, headers and noheaders are separate entries,
                ' each looked up by its full name.
                Return ResourceManager.GetString("addheader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addhours() As String
            Get
                ' addhours and addworkhours are independent entries, and so are addworkhours and
                ' addworkhoursbystep further down.
                Return ResourceManager.GetString("addhours", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addmsg() As String
            Get
                ' The key is matched exactly as addmsg. Any change of spelling in the resx entry
                ' has to be copied into this string, or the lookup stops finding it.
                Return ResourceManager.GetString("addmsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnew() As String
            Get
                ' addnew is a prefix of addnewitem, so it sorts first. addnew, addnewitem and
                ' newitem are three separate entries.
                Return ResourceManager.GetString("addnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnewitem() As String
            Get
                ' addnewitem comes after addnew and before addorder, since n sorts before o at the
                ' fourth letter.
                Return ResourceManager.GetString("addnewitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addorder() As String
            Get
                ' addorder, order, orderby and sortorder are distinct keys with their own texts.
                Return ResourceManager.GetString("addorder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addparam() As String
            Get
                ' addparam and restaddparam are separate entries. The longer key is not derived
                ' from the shorter one.
                Return ResourceManager.GetString("addparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addpct() As String
            Get
                ' addpct comes before addprocessrel because c sorts before r at the fifth letter.
                Return ResourceManager.GetString("addpct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addprocessrel() As String
            Get
                ' The whole string addprocessrel is one key, and GetString does not split it into
                ' parts.
                Return ResourceManager.GetString("addprocessrel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addvalue() As String
            Get
                ' addvalue, copyvalue, defvalue, maxvalue, minvalue, msgvalue, testvalue and value
                ' are each a separate entry with its own text.
                Return ResourceManager.GetString("addvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addworkdays() As String
            Get
                ' addworkdays comes before addworkhours because, after the shared addwork, d sorts
                ' before h.
                Return ResourceManager.GetString("addworkdays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addworkhours() As String
            Get
                ' addworkhours is a prefix of addworkhoursbystep, so it is listed first. The two
                ' keys are read independently.
                Return ResourceManager.GetString("addworkhours", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addworkhoursbystep() As String
            Get
                ' addworkhoursbystep is a strict extension of addworkhours, so it sorts
                ' immediately after it.
                Return ResourceManager.GetString("addworkhoursbystep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aliasfmt() As String
            Get
                ' aliasfmt comes before allowdetails because i sorts before l at the third letter.
                Return ResourceManager.GetString("aliasfmt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowdetails() As String
            Get
                ' allowdetails opens the run of allow keys. They are ordered by the letters after
                ' allow, so details precedes expcsv.
                Return ResourceManager.GetString("allowdetails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowexpcsv() As String
            Get
                ' allowexpcsv and expcsv are two keys. The allow prefix does not make GetString
                ' look up expcsv.
                Return ResourceManager.GetString("allowexpcsv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowexptxt() As String
            Get
                ' allowexptxt sits between allowexpcsv and allowexpxls, because after allowexp the
                ' letters c, t and x decide the order.
                Return ResourceManager.GetString("allowexptxt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowexpxls() As String
            Get
                ' allowexpxls and expxls are separate entries with separate texts.
                Return ResourceManager.GetString("allowexpxls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowinsert() As String
            Get
                ' allowinsert, insert, insertdata, insertpage and insertrole each name their own
                ' entry.
                Return ResourceManager.GetString("allowinsert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowpartial() As String
            Get
                ' allowpartial is an ordinary identifier and needs no leading underscore, unlike
                ' _partial, because only the bare word Partial is reserved in Visual Basic.
                Return ResourceManager.GetString("allowpartial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowpsave() As String
            Get
                ' allowpsave and psaveenable are separate keys, and neither is looked up through
                ' the other.
                Return ResourceManager.GetString("allowpsave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property alterarnivelxml() As String
            Get
                ' alterarnivelxml and nivelxml are distinct entries. GetString compares the whole
                ' key, so the shared ending links nothing.
                Return ResourceManager.GetString("alterarnivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property arractconfig() As String
            Get
                ' The key is read as written, arractconfig. No part of it is parsed or expanded
                ' before the lookup.
                Return ResourceManager.GetString("arractconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attalias() As String
            Get
                ' attalias, errattalias and errinvattalias are three separate entries.
                Return ResourceManager.GetString("attalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attform() As String
            Get
                ' attform comes after attalias and before attname, ordered by the letter after
                ' att: a, f, n.
                Return ResourceManager.GetString("attform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property attname() As String
            Get
                ' attname and name are different keys. The shorter key is not a fallback for the
                ' longer one.
                Return ResourceManager.GetString("attname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property atttoitem() As String
            Get
                ' atttoitem has three t's in a row, and the string must keep that spelling to
                ' match its resx entry.
                Return ResourceManager.GetString("atttoitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property autocomplete() As String
            Get
                ' autocomplete follows atttoitem because u sorts after t at the second letter.
                Return ResourceManager.GetString("autocomplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property average() As String
            Get
                ' average is the last key starting with a, so the numbered B keys follow it
                ' directly.
                Return ResourceManager.GetString("average", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Properties are listed in case-insensitive string order, not numeric order. That is why
        ''' B10 to B18 sit between B1 and B2. A new numbered key goes at its string position.
        ''' </summary>
        Friend Shared ReadOnly Property B1() As String
            Get
                ' B1 and B10 differ by a trailing character, so GetString treats them as unrelated
                ' keys. Reading B1 never returns the text of B10 or of any other B key.
                Return ResourceManager.GetString("B1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B10() As String
            Get
                ' B10 comes directly after B1 because B1 is a prefix of it, and before B11 because
                ' 0 sorts before 1 at the third character.
                Return ResourceManager.GetString("B10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B11() As String
            Get
                ' B11 follows B10. Both start with B1, and at the third character 1 comes after 0.
                Return ResourceManager.GetString("B11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B12() As String
            Get
                Return ResourceManager.GetString("B12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B13() As String
            Get
                Return ResourceManager.GetString("B13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B14() As String
            Get
                Return ResourceManager.GetString("B14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B15() As String
            Get
                Return ResourceManager.GetString("B15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B16() As String
            Get
                Return ResourceManager.GetString("B16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B17() As String
            Get
                Return ResourceManager.GetString("B17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B18() As String
            Get
                ' B18 is the last key with the B1 prefix. B2 comes next because 2 sorts after 1 at
                ' the second character.
                Return ResourceManager.GetString("B18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B2() As String
            Get
                ' B2 follows B18 here even though 2 is smaller than 18 as a number, because the
                ' second characters, 2 and 1, are compared first.
                Return ResourceManager.GetString("B2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B3() As String
            Get
                Return ResourceManager.GetString("B3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B4() As String
            Get
                Return ResourceManager.GetString("B4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B5() As String
            Get
                Return ResourceManager.GetString("B5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B6() As String
            Get
                Return ResourceManager.GetString("B6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B7() As String
            Get
                Return ResourceManager.GetString("B7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B8() As String
            Get
                Return ResourceManager.GetString("B8", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' B9 closes the numbered B keys. basicauthentication follows because digits sort before
        ''' letters.
        ''' </summary>
        Friend Shared ReadOnly Property B9() As String
            Get
                Return ResourceManager.GetString("B9", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' basicauthentication, noauthentication, windowsauthentication, wsseauthentication and
        ''' enablewsauthentication are separate entries.
        ''' </summary>
        Friend Shared ReadOnly Property basicauthentication() As String
            Get
                Return ResourceManager.GetString("basicauthentication", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' basicconfig sits after basicauthentication because c sorts after a at the sixth letter.
        ''' </summary>
        Friend Shared ReadOnly Property basicconfig() As String
            Get
                Return ResourceManager.GetString("basicconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property below() As String
            Get
                ' below follows basicconfig because e sorts after a at the second letter.
                Return ResourceManager.GetString("below", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property btnaddtext() As String
            Get
                ' btnaddtext and add are unrelated keys. The text of one is never used for the
                ' other.
                Return ResourceManager.GetString("btnaddtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cancel() As String
            Get
                ' cancel is a prefix of canceledit, so it is listed first. cancel, canceledit and
                ' enablecancel are all independent entries.
                Return ResourceManager.GetString("cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property canceledit() As String
            Get
                ' canceledit comes before certificate because a sorts before e at the second
                ' letter.
                Return ResourceManager.GetString("canceledit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property certificate() As String
            Get
                Return ResourceManager.GetString("certificate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property changealias() As String
            Get
                ' changealias and confirmchgalias are distinct keys. GetString does not treat one
                ' as an abbreviation of the other.
                Return ResourceManager.GetString("changealias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chart() As String
            Get
                ' chart is a prefix of chartlist, chartlistpopup, charts and charttype, which
                ' therefore follow it. Each of them is its own entry.
                Return ResourceManager.GetString("chart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chartlist() As String
            Get
                ' chartlist precedes charts because, after the shared chart, l sorts before s.
                Return ResourceManager.GetString("chartlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chartlistpopup() As String
            Get
                ' chartlistpopup and listpopup are separate entries.
                Return ResourceManager.GetString("chartlistpopup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property charts() As String
            Get
                ' charts and nocharts are separate keys, so a change to one text leaves the other
                ' as it was.
                Return ResourceManager.GetString("charts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property charttype() As String
            Get
                ' charttype follows charts because, after chart, s sorts before t.
                Return ResourceManager.GetString("charttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checkboxlist() As String
            Get
                ' checkboxlist, dropdownlist and radiobuttonlist are separate entries.
                Return ResourceManager.GetString("checkboxlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checklog() As String
            Get
                ' checklog follows checkboxlist because l sorts after b at the sixth letter.
                Return ResourceManager.GetString("checklog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property childform() As String
            Get
                ' childform follows checklog because i sorts after e at the third letter.
                ' childform and formchild are different keys.
                Return ResourceManager.GetString("childform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property choosexsltemplate() As String
            Get
                ' The key choosexsltemplate is matched whole. templatecontainer and
                ' templatedetails are unrelated entries.
                Return ResourceManager.GetString("choosexsltemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtbars() As String
            Get
                ' chtbars opens the cht keys, ordered by the letters after cht: bars, cols, donut,
                ' line, pie, table, value.
                Return ResourceManager.GetString("chtbars", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtcols() As String
            Get
                Return ResourceManager.GetString("chtcols", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtdonut() As String
            Get
                Return ResourceManager.GetString("chtdonut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtline() As String
            Get
                Return ResourceManager.GetString("chtline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtpie() As String
            Get
                Return ResourceManager.GetString("chtpie", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chttable() As String
            Get
                Return ResourceManager.GetString("chttable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chtvalue() As String
            Get
                ' chtvalue is the last cht key. clearwsdl follows because l sorts after h at the
                ' second letter.
                Return ResourceManager.GetString("chtvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clearwsdl() As String
            Get
                ' clearwsdl, loadwsdl and wsdlloaded are three separate entries.
                Return ResourceManager.GetString("clearwsdl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property clicksort() As String
            Get
                ' clicksort and sortorder are distinct keys.
                Return ResourceManager.GetString("clicksort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property close() As String
            Get
                ' close is a prefix of closetext, which is read from its own entry.
                Return ResourceManager.GetString("close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property closetext() As String
            Get
                Return ResourceManager.GetString("closetext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colcreation() As String
            Get
                ' colcreation and tbcreation are separate entries.
                Return ResourceManager.GetString("colcreation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property column() As String
            Get
                ' column follows colcreation because u sorts after c at the fourth letter.
                Return ResourceManager.GetString("column", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property compops() As String
            Get
                ' compops and mathops are separate keys.
                Return ResourceManager.GetString("compops", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property concat() As String
            Get
                ' concat is only a key string here. The property joins nothing and returns the
                ' stored text unchanged.
                Return ResourceManager.GetString("concat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property conditional() As String
            Get
                ' conditional is a prefix of conditionalshow, so it sorts first. The two are
                ' independent entries.
                Return ResourceManager.GetString("conditional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property conditionalshow() As String
            Get
                Return ResourceManager.GetString("conditionalshow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configmissing() As String
            Get
                ' configmissing, errcfgmissing and errconfigmissing are three distinct keys, and
                ' GetString returns the text of only the one named.
                Return ResourceManager.GetString("configmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configs() As String
            Get
                ' configs sits between configmissing and configtitle, because after config the
                ' letters m, s and t decide the order.
                Return ResourceManager.GetString("configs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configtitle() As String
            Get
                Return ResourceManager.GetString("configtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property configuraruseragent() As String
            Get
                ' configuraruseragent and useragent are separate entries. The longer key is not
                ' composed from the shorter one.
                Return ResourceManager.GetString("configuraruseragent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property confirmchgalias() As String
            Get
                ' confirmchgalias follows configuraruseragent because r sorts after g at the sixth
                ' letter.
                Return ResourceManager.GetString("confirmchgalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property confirmcoldrop() As String
            Get
                ' confirmcoldrop comes after confirmchgalias because o sorts after h at the ninth
                ' letter.
                Return ResourceManager.GetString("confirmcoldrop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property connectedlists() As String
            Get
                Return ResourceManager.GetString("connectedlists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property content() As String
            Get
                ' content is a prefix of contentsize, which follows it. nocontent and htmlcontent
                ' are separate entries too.
                Return ResourceManager.GetString("content", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property contentsize() As String
            Get
                Return ResourceManager.GetString("contentsize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property copyvalue() As String
            Get
                Return ResourceManager.GetString("copyvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property count() As String
            Get
                Return ResourceManager.GetString("count", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createempty() As String
            Get
                ' createempty, createform and createnew share the prefix create and are ordered by
                ' the letters that follow it: e, f and n.
                Return ResourceManager.GetString("createempty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createform() As String
            Get
                Return ResourceManager.GetString("createform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property createnew() As String
            Get
                ' createnew and txtnew are distinct entries.
                Return ResourceManager.GetString("createnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property csstag() As String
            Get
                Return ResourceManager.GetString("csstag", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctttype() As String
            Get
                ' ctttype and noctttype are separate keys. The no form is not derived from this
                ' one.
                Return ResourceManager.GetString("ctttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property custom() As String
            Get
                ' custom is a prefix of customdate and customheader, which follow it. All three
                ' are separate entries.
                Return ResourceManager.GetString("custom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property customdate() As String
            Get
                Return ResourceManager.GetString("customdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property customheader() As String
            Get
                Return ResourceManager.GetString("customheader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property data() As String
            Get
                ' data is a prefix of dataformat, datasaved and datasources, so it is listed
                ' first. GetString never reads any of them through this key.
                Return ResourceManager.GetString("data", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dataformat() As String
            Get
                Return ResourceManager.GetString("dataformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property datasaved() As String
            Get
                Return ResourceManager.GetString("datasaved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property datasources() As String
            Get
                ' datasources, seldatasource, usedatasource, selectformdatasource and
                ' errdatasource are each their own entry.
                Return ResourceManager.GetString("datasources", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property decprecise() As String
            Get
                ' decprecise and precision are separate keys.
                Return ResourceManager.GetString("decprecise", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaultcontainer() As String
            Get
                ' defaultcontainer and templatecontainer are separate entries.
                Return ResourceManager.GetString("defaultcontainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaulttemplate() As String
            Get
                ' defaulttemplate comes after defaultcontainer because, after default, t sorts
                ' after c.
                Return ResourceManager.GetString("defaulttemplate", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' defaultValue and defvalue are two separate keys and may hold different texts; neither is
        ''' an alias of the other. The capital V in "defaultValue" must match the resx entry.
        ''' </summary>
        Friend Shared ReadOnly Property defaultValue() As String
            Get
                ' Its place after defaulttemplate comes from comparing letters regardless of case.
                ' defaultt and defaultv differ at the eighth letter, and t precedes v.
                Return ResourceManager.GetString("defaultValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defvalue() As String
            Get
                ' defvalue follows defaultValue because, after def, a sorts before v.
                Return ResourceManager.GetString("defvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disabledivs() As String
            Get
                ' disabledivs and disabledsec both start with disabled, and i sorts before s, so
                ' disabledivs comes first. hidedivs is a separate entry.
                Return ResourceManager.GetString("disabledivs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disabledsec() As String
            Get
                Return ResourceManager.GetString("disabledsec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property div() As String
            Get
                ' div is a prefix of divide, so it comes first. seldiv, seldivs and selectdivs are
                ' further separate entries.
                Return ResourceManager.GetString("div", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property divide() As String
            Get
                ' divide and mathDiv are different keys, differing in both spelling and casing.
                Return ResourceManager.GetString("divide", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property doccmp() As String
            Get
                ' doccmp is a prefix of doccmpok, which is read from its own entry.
                Return ResourceManager.GetString("doccmp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property doccmpok() As String
            Get
                Return ResourceManager.GetString("doccmpok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docform() As String
            Get
                ' docform is a prefix of docformfill, and both are independent entries.
                Return ResourceManager.GetString("docform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docformfill() As String
            Get
                Return ResourceManager.GetString("docformfill", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dochis() As String
            Get
                ' dochis is a prefix of dochiscreate. dochis comes after docformfill because h
                ' sorts after f at the fourth letter.
                Return ResourceManager.GetString("dochis", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dochiscreate() As String
            Get
                Return ResourceManager.GetString("dochiscreate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docsbform() As String
            Get
                ' docsbform is a prefix of docsbformload, which sorts right after it.
                Return ResourceManager.GetString("docsbform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property docsbformload() As String
            Get
                Return ResourceManager.GetString("docsbformload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dropdownlist() As String
            Get
                Return ResourceManager.GetString("dropdownlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsconfigs() As String
            Get
                ' dsconfigs opens the ds keys. They are ordered by the letters after ds, so
                ' configs comes before formulario, name and the rest.
                Return ResourceManager.GetString("dsconfigs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsformulario() As String
            Get
                Return ResourceManager.GetString("dsformulario", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsname() As String
            Get
                ' dsname and errdsname are separate entries.
                Return ResourceManager.GetString("dsname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsprocedure() As String
            Get
                ' dsprocedure and procedure are separate entries.
                Return ResourceManager.GetString("dsprocedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsrest() As String
            Get
                Return ResourceManager.GetString("dsrest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dswebservice() As String
            Get
                ' dswebservice follows dsrest because w sorts after r at the third letter.
                Return ResourceManager.GetString("dswebservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dsxml() As String
            Get
                ' dsxml is the last ds key. dupheader follows it because u sorts after s at the
                ' second letter.
                Return ResourceManager.GetString("dsxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dupheader() As String
            Get
                Return ResourceManager.GetString("dupheader", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The E keys follow the same string order as the B keys, so E10 to E19 come before E2.
        ''' </summary>
        Friend Shared ReadOnly Property E1() As String
            Get
                ' E1 is compared as text, so E1 and E21_1 are unrelated keys even though both
                ' contain the digit 1.
                Return ResourceManager.GetString("E1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E10() As String
            Get
                ' E10 comes right after E1, because E1 is a prefix of it.
                Return ResourceManager.GetString("E10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E11() As String
            Get
                Return ResourceManager.GetString("E11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E12() As String
            Get
                Return ResourceManager.GetString("E12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E13() As String
            Get
                Return ResourceManager.GetString("E13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E14() As String
            Get
                Return ResourceManager.GetString("E14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E15() As String
            Get
                Return ResourceManager.GetString("E15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E16() As String
            Get
                Return ResourceManager.GetString("E16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E17() As String
            Get
                Return ResourceManager.GetString("E17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E18() As String
            Get
                Return ResourceManager.GetString("E18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E19() As String
            Get
                ' E19 is the last key beginning with E1. E2 comes next because 2 sorts after 1 at
                ' the second character.
                Return ResourceManager.GetString("E19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E2() As String
            Get
                ' E2 follows E19 and precedes E20, since E2 is a prefix of E20.
                Return ResourceManager.GetString("E2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E20() As String
            Get
                Return ResourceManager.GetString("E20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E21() As String
            Get
                ' E21 precedes E21_1 because a key that is a prefix of another sorts first.
                Return ResourceManager.GetString("E21", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' E21_1 is an entry of its own, not a variant that GetString derives from E21. It sorts
        ''' after E21 because the underscore follows the end of that key.
        ''' </summary>
        Friend Shared ReadOnly Property E21_1() As String
            Get
                ' The underscore is a legal identifier character in Visual Basic, so the property
                ' can carry the key text unchanged.
                Return ResourceManager.GetString("E21_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E22() As String
            Get
                ' E22 follows E21_1. Both start with E2, and the third characters, 1 and 2, decide
                ' the order.
                Return ResourceManager.GetString("E22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E23() As String
            Get
                Return ResourceManager.GetString("E23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E24() As String
            Get
                Return ResourceManager.GetString("E24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E25() As String
            Get
                Return ResourceManager.GetString("E25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E26() As String
            Get
                Return ResourceManager.GetString("E26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E27() As String
            Get
                Return ResourceManager.GetString("E27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E28() As String
            Get
                Return ResourceManager.GetString("E28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E29() As String
            Get
                ' E29 closes the E2 run. E3 follows because 3 sorts after 2 at the second
                ' character.
                Return ResourceManager.GetString("E29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E3() As String
            Get
                ' E3 is a prefix of E30 to E39, which come next.
                Return ResourceManager.GetString("E3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E30() As String
            Get
                Return ResourceManager.GetString("E30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E31() As String
            Get
                Return ResourceManager.GetString("E31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E32() As String
            Get
                Return ResourceManager.GetString("E32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E33() As String
            Get
                Return ResourceManager.GetString("E33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E34() As String
            Get
                Return ResourceManager.GetString("E34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E35() As String
            Get
                Return ResourceManager.GetString("E35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E36() As String
            Get
                Return ResourceManager.GetString("E36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E37() As String
            Get
                Return ResourceManager.GetString("E37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E38() As String
            Get
                Return ResourceManager.GetString("E38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E39() As String
            Get
                Return ResourceManager.GetString("E39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E4() As String
            Get
                ' E4 follows E39 and is itself followed by E40 to E42.
                Return ResourceManager.GetString("E4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E40() As String
            Get
                Return ResourceManager.GetString("E40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E41() As String
            Get
                Return ResourceManager.GetString("E41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E42() As String
            Get
                ' E42 is the highest-numbered E key. After it the list resumes with E5.
                Return ResourceManager.GetString("E42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E5() As String
            Get
                ' E5 to E9 each have a single digit, and each comes after all the longer keys that
                ' start with the digit before it.
                Return ResourceManager.GetString("E5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E6() As String
            Get
                Return ResourceManager.GetString("E6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E7() As String
            Get
                Return ResourceManager.GetString("E7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E8() As String
            Get
                Return ResourceManager.GetString("E8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E9() As String
            Get
                ' E9 is the last E key. emaildest follows because the digit 9 sorts before the
                ' letter m.
                Return ResourceManager.GetString("E9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emaildest() As String
            Get
                ' emaildest, maildest and errmaildestmissing are separate entries.
                Return ResourceManager.GetString("emaildest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailfield() As String
            Get
                Return ResourceManager.GetString("emailfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emailtitle() As String
            Get
                ' emailtitle, mailtitle and errmailtitlemissing each name their own entry.
                Return ResourceManager.GetString("emailtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emptyname() As String
            Get
                ' emptyname, errname, noname, name and dsname are distinct keys.
                Return ResourceManager.GetString("emptyname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property emptyselect() As String
            Get
                ' emptyselect follows emptyname because s sorts after n at the sixth letter.
                Return ResourceManager.GetString("emptyselect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enablecancel() As String
            Get
                ' enablecancel, enableformmessage and enablewsauthentication are ordered by the
                ' letter after enable: c, f, w.
                Return ResourceManager.GetString("enablecancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enableformmessage() As String
            Get
                ' enableformmessage and frmmessage are separate entries.
                Return ResourceManager.GetString("enableformmessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property enablewsauthentication() As String
            Get
                Return ResourceManager.GetString("enablewsauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property endpoint() As String
            Get
                ' endpoint and noendpoint are separate keys.
                Return ResourceManager.GetString("endpoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erractions() As String
            Get
                ' erractions opens the err keys, which run in letter order through errxmlfile.
                ' Each err key is looked up exactly like any other key.
                Return ResourceManager.GetString("erractions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erralias() As String
            Get
                ' erralias is a prefix of erraliasdup, erraliasinuse, erraliasinvalid,
                ' erraliasmissing, erraliassql and erraliasunique, so it is listed before all of
                ' them.
                Return ResourceManager.GetString("erralias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasdup() As String
            Get
                Return ResourceManager.GetString("erraliasdup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasinuse() As String
            Get
                ' erraliasinuse comes before erraliasinvalid. Both start with erraliasin, and u
                ' sorts before v.
                Return ResourceManager.GetString("erraliasinuse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasinvalid() As String
            Get
                Return ResourceManager.GetString("erraliasinvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasmissing() As String
            Get
                Return ResourceManager.GetString("erraliasmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliassql() As String
            Get
                Return ResourceManager.GetString("erraliassql", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erraliasunique() As String
            Get
                ' erraliasunique and errnotunique are separate entries.
                Return ResourceManager.GetString("erraliasunique", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errarea() As String
            Get
                ' errarea follows erraliasunique because r sorts after l at the fifth letter.
                Return ResourceManager.GetString("errarea", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errattalias() As String
            Get
                Return ResourceManager.GetString("errattalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcfginvalid() As String
            Get
                ' errcfginvalid, errcfgmissing and errcfgnotfound are ordered by the letter after
                ' errcfg: i, m, n.
                Return ResourceManager.GetString("errcfginvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcfgmissing() As String
            Get
                Return ResourceManager.GetString("errcfgmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcfgnotfound() As String
            Get
                ' errcfgnotfound and formconfigfilenotfound are separate entries.
                Return ResourceManager.GetString("errcfgnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcoldef() As String
            Get
                ' errcoldef precedes errcolsize because, after errcol, d sorts before s.
                Return ResourceManager.GetString("errcoldef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcolsize() As String
            Get
                ' errcolsize, updcolsize and warcolsize are three different keys.
                Return ResourceManager.GetString("errcolsize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errconfig() As String
            Get
                ' errconfig is a prefix of errconfigmissing, so it sorts first. The two texts are
                ' independent.
                Return ResourceManager.GetString("errconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errconfigmissing() As String
            Get
                Return ResourceManager.GetString("errconfigmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcreatetb() As String
            Get
                Return ResourceManager.GetString("errcreatetb", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errcrud() As String
            Get
                ' errcrud and msgcrudsuccess are separate entries.
                Return ResourceManager.GetString("errcrud", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errctrlcfg() As String
            Get
                ' errctrlcfg comes before errctrltype because, after errctrl, c sorts before t.
                Return ResourceManager.GetString("errctrlcfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errctrltype() As String
            Get
                Return ResourceManager.GetString("errctrltype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdatasource() As String
            Get
                Return ResourceManager.GetString("errdatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdel() As String
            Get
                ' errdel is a prefix of errdeldenied, which follows it and is read from its own
                ' entry.
                Return ResourceManager.GetString("errdel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdeldenied() As String
            Get
                Return ResourceManager.GetString("errdeldenied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdsdep() As String
            Get
                ' errdsdep, errdsname and errdsvalidation are ordered by the letters after errds:
                ' d, n, v.
                Return ResourceManager.GetString("errdsdep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdsname() As String
            Get
                Return ResourceManager.GetString("errdsname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdsvalidation() As String
            Get
                Return ResourceManager.GetString("errdsvalidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errdupaction() As String
            Get
                Return ResourceManager.GetString("errdupaction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errexport() As String
            Get
                Return ResourceManager.GetString("errexport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errffieldsmissing() As String
            Get
                ' errffieldsmissing has a doubled f after err, which places it before errfield.
                ' errfield and errfieldmissing are other keys, so this spelling must match its
                ' resx entry exactly.
                Return ResourceManager.GetString("errffieldsmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfield() As String
            Get
                ' errfield is a prefix of errfieldmissing and errfieldvalidate, which follow it.
                Return ResourceManager.GetString("errfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfieldmissing() As String
            Get
                Return ResourceManager.GetString("errfieldmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfieldvalidate() As String
            Get
                Return ResourceManager.GetString("errfieldvalidate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfilecont() As String
            Get
                ' errfilecont precedes errfileformat because, after errfile, c sorts before f.
                Return ResourceManager.GetString("errfilecont", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfileformat() As String
            Get
                Return ResourceManager.GetString("errfileformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformat() As String
            Get
                ' errformat comes before errformcompile because, after errform, a sorts before c.
                Return ResourceManager.GetString("errformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformcompile() As String
            Get
                Return ResourceManager.GetString("errformcompile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformconfig() As String
            Get
                Return ResourceManager.GetString("errformconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformula() As String
            Get
                ' errformula and frmgridFormulaInvalid are separate keys, as are formula and
                ' formulanotfound.
                Return ResourceManager.GetString("errformula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errformvalidation() As String
            Get
                ' errformvalidation follows errformula because v sorts after u at the eighth
                ' letter.
                Return ResourceManager.GetString("errformvalidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfound() As String
            Get
                ' errfound follows errformvalidation because u sorts after r at the sixth letter.
                Return ResourceManager.GetString("errfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errfront() As String
            Get
                ' errfront and msgfrontsuccess are separate entries.
                Return ResourceManager.GetString("errfront", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinvalidext() As String
            Get
                ' errinvalidext comes before errinvattalias because l sorts before t at the eighth
                ' letter.
                Return ResourceManager.GetString("errinvalidext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errinvattalias() As String
            Get
                Return ResourceManager.GetString("errinvattalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errlayoutmissing() As String
            Get
                Return ResourceManager.GetString("errlayoutmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errloadlist() As String
            Get
                ' errloadlist follows errlayoutmissing because o sorts after a at the fifth
                ' letter.
                Return ResourceManager.GetString("errloadlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmaildestmissing() As String
            Get
                ' The four errmail keys are ordered by the word after errmail: dest, link, msg,
                ' title.
                Return ResourceManager.GetString("errmaildestmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmaillinkmissing() As String
            Get
                Return ResourceManager.GetString("errmaillinkmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmailmsgmissing() As String
            Get
                Return ResourceManager.GetString("errmailmsgmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmailtitlemissing() As String
            Get
                Return ResourceManager.GetString("errmailtitlemissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmethod() As String
            Get
                ' errmethod, method and nomethod are three separate entries.
                Return ResourceManager.GetString("errmethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errmigration() As String
            Get
                Return ResourceManager.GetString("errmigration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errname() As String
            Get
                Return ResourceManager.GetString("errname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnofield() As String
            Get
                ' errnofield precedes errnoparams because, after errno, f sorts before p.
                Return ResourceManager.GetString("errnofield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnoparams() As String
            Get
                ' errnoparams and noparams are distinct keys. The err prefix does not redirect the
                ' lookup.
                Return ResourceManager.GetString("errnoparams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errnotunique() As String
            Get
                Return ResourceManager.GetString("errnotunique", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errparam() As String
            Get
                ' errparam sits between errnotunique and errpendingchild because, after errp, a
                ' sorts before e.
                Return ResourceManager.GetString("errparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpendingchild() As String
            Get
                Return ResourceManager.GetString("errpendingchild", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpublish() As String
            Get
                ' errpublish precedes errpubnotfound because, after errpub, l sorts before n.
                Return ResourceManager.GetString("errpublish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errpubnotfound() As String
            Get
                Return ResourceManager.GetString("errpubnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errreturn() As String
            Get
                ' errreturn, ignorereturn and svcreturn are separate entries.
                Return ResourceManager.GetString("errreturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errsave() As String
            Get
                ' errsave is a prefix of errsaveformxml, so it comes first.
                Return ResourceManager.GetString("errsave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errsaveformxml() As String
            Get
                Return ResourceManager.GetString("errsaveformxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errsearchformdata() As String
            Get
                Return ResourceManager.GetString("errsearchformdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselcol() As String
            Get
                ' The errsel keys are ordered by what follows errsel: col, control, field, form.
                Return ResourceManager.GetString("errselcol", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselcontrol() As String
            Get
                Return ResourceManager.GetString("errselcontrol", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselfield() As String
            Get
                Return ResourceManager.GetString("errselfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errselform() As String
            Get
                Return ResourceManager.GetString("errselform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errserviceexec() As String
            Get
                Return ResourceManager.GetString("errserviceexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errtbupd() As String
            Get
                ' errtbupd and msgnotbupd are separate entries.
                Return ResourceManager.GetString("errtbupd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errtestversion() As String
            Get
                ' errtestversion and version are separate keys.
                Return ResourceManager.GetString("errtestversion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errtitle() As String
            Get
                ' errtitle follows errtestversion because i sorts after e at the fifth letter.
                Return ResourceManager.GetString("errtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errtxtds() As String
            Get
                Return ResourceManager.GetString("errtxtds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property erruploadformat() As String
            Get
                Return ResourceManager.GetString("erruploadformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvalidation() As String
            Get
                ' errvalidation precedes errvalue because, after errval, i sorts before u.
                Return ResourceManager.GetString("errvalidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvalue() As String
            Get
                ' errvalue is a prefix of errvalueds. errvaluemissing comes after both because d
                ' sorts before m.
                Return ResourceManager.GetString("errvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvalueds() As String
            Get
                Return ResourceManager.GetString("errvalueds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errvaluemissing() As String
            Get
                Return ResourceManager.GetString("errvaluemissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errwfidmissing() As String
            Get
                Return ResourceManager.GetString("errwfidmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errxmlfile() As String
            Get
                ' errxmlfile is the last err key. execaftersave follows because r sorts before x
                ' at the second letter.
                Return ResourceManager.GetString("errxmlfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execaftersave() As String
            Get
                ' execaftersave precedes execresult because, after exec, a sorts before r.
                Return ResourceManager.GetString("execaftersave", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property execresult() As String
            Get
                Return ResourceManager.GetString("execresult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expconfigs() As String
            Get
                ' expconfigs and testconfigs are separate entries.
                Return ResourceManager.GetString("expconfigs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expcsv() As String
            Get
                Return ResourceManager.GetString("expcsv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expectedret() As String
            Get
                ' expectedret follows expcsv because, after exp, c sorts before e.
                Return ResourceManager.GetString("expectedret", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exprand() As String
            Get
                ' exprand comes before the exprDesc keys because, after expr, a sorts before d,
                ' whatever the case of the d.
                Return ResourceManager.GetString("exprand", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' These keys use mixed case. Lookup is case-sensitive, so "exprDesc1" and "exprdesc1"
        ''' would be different entries.
        ''' </summary>
        Friend Shared ReadOnly Property exprDesc1() As String
            Get
                ' exprDesc1 to exprDesc3 come before exprDescFields because digits sort before
                ' letters.
                Return ResourceManager.GetString("exprDesc1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exprDesc2() As String
            Get
                Return ResourceManager.GetString("exprDesc2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exprDesc3() As String
            Get
                Return ResourceManager.GetString("exprDesc3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exprDescFields() As String
            Get
                Return ResourceManager.GetString("exprDescFields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expressions() As String
            Get
                ' expressions follows exprDescFields because, ignoring case, expre sorts after
                ' exprd.
                Return ResourceManager.GetString("expressions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exprlog() As String
            Get
                Return ResourceManager.GetString("exprlog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expror() As String
            Get
                Return ResourceManager.GetString("expror", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property expxls() As String
            Get
                ' expxls and allowexpxls are separate entries.
                Return ResourceManager.GetString("expxls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property extentions() As String
            Get
                ' The key must be spelled exactly extentions, as here. A resx entry spelled any
                ' other way would not be found.
                Return ResourceManager.GetString("extentions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fieldconfigs() As String
            Get
                Return ResourceManager.GetString("fieldconfigs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fieldmissing() As String
            Get
                ' fieldmissing, errfieldmissing and errnofield are separate entries.
                Return ResourceManager.GetString("fieldmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fields() As String
            Get
                ' fields is a prefix of fieldset, so it is listed first.
                Return ResourceManager.GetString("fields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fieldset() As String
            Get
                Return ResourceManager.GetString("fieldset", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property file() As String
            Get
                ' file is a prefix of fileload and fileloaded. They follow in that order because
                ' fileload is itself a prefix of fileloaded.
                Return ResourceManager.GetString("file", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fileload() As String
            Get
                Return ResourceManager.GetString("fileload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fileloaded() As String
            Get
                Return ResourceManager.GetString("fileloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fillform() As String
            Get
                ' fillform and formfiller are separate keys, as are fillonly and docformfill.
                Return ResourceManager.GetString("fillform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fillonly() As String
            Get
                Return ResourceManager.GetString("fillonly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filter() As String
            Get
                ' Inside this class an unqualified filter resolves to this property, because class
                ' members are found before the Filter function of the Visual Basic runtime. Code
                ' here that needs that function must qualify it.
                Return ResourceManager.GetString("filter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property filters() As String
            Get
                ' filters, nofilters and prefilters are separate entries.
                Return ResourceManager.GetString("filters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property firstrecord() As String
            Get
                ' firstrecord precedes firsttab because, after first, r sorts before t.
                Return ResourceManager.GetString("firstrecord", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property firsttab() As String
            Get
                ' firsttab and formtabfirst are separate keys.
                Return ResourceManager.GetString("firsttab", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property forceparent() As String
            Get
                Return ResourceManager.GetString("forceparent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property form() As String
            Get
                ' form is a prefix of many following keys, formactions through formurl. Each of
                ' those is looked up by its full name and never through this one.
                Return ResourceManager.GetString("form", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formactions() As String
            Get
                Return ResourceManager.GetString("formactions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formchild() As String
            Get
                Return ResourceManager.GetString("formchild", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formconfigfilenotfound() As String
            Get
                Return ResourceManager.GetString("formconfigfilenotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formfields() As String
            Get
                Return ResourceManager.GetString("formfields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formfiller() As String
            Get
                Return ResourceManager.GetString("formfiller", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formgrid() As String
            Get
                Return ResourceManager.GetString("formgrid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property forminfo() As String
            Get
                Return ResourceManager.GetString("forminfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formlnk() As String
            Get
                Return ResourceManager.GetString("formlnk", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formnotgenerated() As String
            Get
                Return ResourceManager.GetString("formnotgenerated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formpublish() As String
            Get
                ' formpublish and frmpublish are two separate entries, and the same holds for
                ' formtest and frmtest.
                Return ResourceManager.GetString("formpublish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formready() As String
            Get
                Return ResourceManager.GetString("formready", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formSaveCancelled() As String
            Get
                ' This key's casing must match the resx entry exactly. Its place after formready
                ' comes from comparing the fifth letters, r and s, without regard to case.
                Return ResourceManager.GetString("formSaveCancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formselection() As String
            Get
                Return ResourceManager.GetString("formselection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formtabfirst() As String
            Get
                ' formtabfirst precedes formtabtext because, after formtab, f sorts before t.
                Return ResourceManager.GetString("formtabfirst", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formtabtext() As String
            Get
                Return ResourceManager.GetString("formtabtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formtest() As String
            Get
                Return ResourceManager.GetString("formtest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formula() As String
            Get
                ' formula is a prefix of formulanotfound and formulas. formulanotfound sorts first
                ' because n sorts before s.
                Return ResourceManager.GetString("formula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formulanotfound() As String
            Get
                Return ResourceManager.GetString("formulanotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formulas() As String
            Get
                Return ResourceManager.GetString("formulas", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formurl() As String
            Get
                ' formurl follows formulas because r sorts after l at the sixth letter.
                Return ResourceManager.GetString("formurl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmcontrol() As String
            Get
                ' The frm keys follow the form keys because r sorts after o at the second letter.
                Return ResourceManager.GetString("frmcontrol", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmfilled() As String
            Get
                Return ResourceManager.GetString("frmfilled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormula() As String
            Get
                ' frmgridFormula is a prefix of frmgridFormulaInvalid, so it sorts first. formgrid
                ' is yet another entry.
                Return ResourceManager.GetString("frmgridFormula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmgridFormulaInvalid() As String
            Get
                Return ResourceManager.GetString("frmgridFormulaInvalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmmessage() As String
            Get
                Return ResourceManager.GetString("frmmessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmnotfound() As String
            Get
                Return ResourceManager.GetString("frmnotfound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmpublish() As String
            Get
                Return ResourceManager.GetString("frmpublish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property frmtest() As String
            Get
                Return ResourceManager.GetString("frmtest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property generate() As String
            Get
                ' generate and formnotgenerated are separate entries.
                Return ResourceManager.GetString("generate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property getpercentage() As String
            Get
                ' getpercentage, percentage and pctobs are separate entries.
                Return ResourceManager.GetString("getpercentage", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The underscores are part of the key text. The resx entry must be named with them
        ''' exactly.
        ''' </summary>
        Friend Shared ReadOnly Property grid_field_not_supported() As String
            Get
                ' grid_field_not_supported precedes grid_source_not_supported because, after
                ' grid_, f sorts before s.
                Return ResourceManager.GetString("grid_field_not_supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property grid_source_not_supported() As String
            Get
                ' grid_source_not_supported is a prefix of grid_source_not_supported_dep, so it
                ' comes first. The two texts are independent.
                Return ResourceManager.GetString("grid_source_not_supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property grid_source_not_supported_dep() As String
            Get
                Return ResourceManager.GetString("grid_source_not_supported_dep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property groupby() As String
            Get
                ' groupby follows the grid keys because o sorts after i at the third letter.
                ' mathGrp is a separate entry.
                Return ResourceManager.GetString("groupby", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property guidfield() As String
            Get
                Return ResourceManager.GetString("guidfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headers() As String
            Get
                Return ResourceManager.GetString("headers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hidden() As String
            Get
                ' hidden is a prefix of hiddenfield and hiddensection, which follow it.
                Return ResourceManager.GetString("hidden", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hiddenfield() As String
            Get
                Return ResourceManager.GetString("hiddenfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hiddensection() As String
            Get
                Return ResourceManager.GetString("hiddensection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property hidedivs() As String
            Get
                ' hidedivs follows the hidden keys because, after hid, d sorts before e.
                Return ResourceManager.GetString("hidedivs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property htmlcontent() As String
            Get
                Return ResourceManager.GetString("htmlcontent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property htmlcontrolmode() As String
            Get
                ' htmlcontrolmode follows htmlcontent because r sorts after e at the ninth letter.
                Return ResourceManager.GetString("htmlcontrolmode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property idfield() As String
            Get
                ' idfield, guidfield and itemid are separate entries.
                Return ResourceManager.GetString("idfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ignorereturn() As String
            Get
                Return ResourceManager.GetString("ignorereturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property inlinettp() As String
            Get
                ' inlinettp, maskttp and ttpttp are separate keys.
                Return ResourceManager.GetString("inlinettp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insert() As String
            Get
                ' insert is a prefix of insertdata, insertpage and insertrole, which follow it
                ' ordered by d, p and r.
                Return ResourceManager.GetString("insert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertdata() As String
            Get
                Return ResourceManager.GetString("insertdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertpage() As String
            Get
                Return ResourceManager.GetString("insertpage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property insertrole() As String
            Get
                Return ResourceManager.GetString("insertrole", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemid() As String
            Get
                ' itemid, selitemid and setitemid are separate entries.
                Return ResourceManager.GetString("itemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemmng() As String
            Get
                Return ResourceManager.GetString("itemmng", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property itemsel() As String
            Get
                Return ResourceManager.GetString("itemsel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property keepfilename() As String
            Get
                Return ResourceManager.GetString("keepfilename", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label() As String
            Get
                Return ResourceManager.GetString("label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lasteditor() As String
            Get
                Return ResourceManager.GetString("lasteditor", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' This key starts with capitals while its neighbours are lower-case. It sits between
        ''' lasteditor and lastpublisher only because the list ignores case when sorting; the lookup
        ''' itself still needs the exact casing.
        ''' </summary>
        Friend Shared ReadOnly Property LastPublishDate() As String
            Get
                ' Visual Basic ignores case in names, so calling code may write lastpublishdate
                ' and still reach this property. Only the key string here must keep the capitals.
                Return ResourceManager.GetString("LastPublishDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lastpublisher() As String
            Get
                Return ResourceManager.GetString("lastpublisher", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property legend() As String
            Get
                ' legend and nolegend are separate entries.
                Return ResourceManager.GetString("legend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property listgrid() As String
            Get
                ' The list keys are ordered by the text after list: grid, inline, onload, popup.
                Return ResourceManager.GetString("listgrid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property listinline() As String
            Get
                ' listinline and openinline are separate entries.
                Return ResourceManager.GetString("listinline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property listonload() As String
            Get
                Return ResourceManager.GetString("listonload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property listpopup() As String
            Get
                Return ResourceManager.GetString("listpopup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadform() As String
            Get
                ' loadform, loaditem, loadondemand, loadservice and loadwsdl are ordered by the
                ' letter after load: f, i, o, s, w.
                Return ResourceManager.GetString("loadform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loaditem() As String
            Get
                Return ResourceManager.GetString("loaditem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadondemand() As String
            Get
                Return ResourceManager.GetString("loadondemand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadservice() As String
            Get
                ' loadservice and testservice are separate keys.
                Return ResourceManager.GetString("loadservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property loadwsdl() As String
            Get
                Return ResourceManager.GetString("loadwsdl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maildest() As String
            Get
                Return ResourceManager.GetString("maildest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mailtext() As String
            Get
                ' mailtext precedes mailtitle because, after mailt, e sorts before i.
                Return ResourceManager.GetString("mailtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mailtitle() As String
            Get
                Return ResourceManager.GetString("mailtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mask() As String
            Get
                ' mask is a prefix of maskttp, which follows it.
                Return ResourceManager.GetString("mask", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maskttp() As String
            Get
                Return ResourceManager.GetString("maskttp", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' mathAdd, mathDiv, mathGrp, mathMod, mathMult and mathSub are capitalised, while
        ''' mathdiff, matheq, mathge, mathgt, mathle, mathlt and mathops are not. Each key must keep
        ''' its own casing.
        ''' </summary>
        Friend Shared ReadOnly Property mathAdd() As String
            Get
                ' Visual Basic treats mathAdd and mathadd as the same identifier. Two resx keys
                ' that differ only in case therefore could not each have a property in this class.
                Return ResourceManager.GetString("mathAdd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathdiff() As String
            Get
                ' mathdiff sits between mathAdd and mathDiv because the list compares letters
                ' without regard to case, and mathdif comes before mathdiv.
                Return ResourceManager.GetString("mathdiff", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathDiv() As String
            Get
                Return ResourceManager.GetString("mathDiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property matheq() As String
            Get
                ' matheq, mathge, mathgt, mathle and mathlt are separate lower-case keys, and none
                ' is derived from another.
                Return ResourceManager.GetString("matheq", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathge() As String
            Get
                Return ResourceManager.GetString("mathge", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathGrp() As String
            Get
                ' mathGrp falls between mathge and mathgt. Ignoring case, ge, gr and gt are
                ' compared at the sixth letter.
                Return ResourceManager.GetString("mathGrp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathgt() As String
            Get
                Return ResourceManager.GetString("mathgt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathle() As String
            Get
                Return ResourceManager.GetString("mathle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathlt() As String
            Get
                Return ResourceManager.GetString("mathlt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathMod() As String
            Get
                ' mathMod and mathMult are ordered by their sixth letters, o before u, regardless
                ' of capitals.
                Return ResourceManager.GetString("mathMod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathMult() As String
            Get
                Return ResourceManager.GetString("mathMult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathops() As String
            Get
                ' mathops comes after mathMult because o sorts after m at the fifth letter,
                ' ignoring case.
                Return ResourceManager.GetString("mathops", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mathSub() As String
            Get
                ' mathSub is the last math key. subtract is a separate entry with its own text.
                Return ResourceManager.GetString("mathSub", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maxvalue() As String
            Get
                ' maxvalue and minvalue are separate entries, as are msgmax and msgmin.
                Return ResourceManager.GetString("maxvalue", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' message is a prefix of messagetabtext. frmmessage, enableformmessage and tabtitlemessage
        ''' are further separate keys.
        ''' </summary>
        Friend Shared ReadOnly Property message() As String
            Get
                ' If calling code passes this result to String.Format as the format argument and
                ' no culture has the entry, the Nothing returned makes String.Format throw
                ' ArgumentNullException.
                Return ResourceManager.GetString("message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property messagetabtext() As String
            Get
                Return ResourceManager.GetString("messagetabtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property method() As String
            Get
                Return ResourceManager.GetString("method", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property minvalue() As String
            Get
                Return ResourceManager.GetString("minvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgalias() As String
            Get
                ' The msg keys run in letter order from msgalias to msgvalue. msgasc follows
                ' msgalias because s sorts after l at the fifth letter.
                Return ResourceManager.GetString("msgalias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgasc() As String
            Get
                Return ResourceManager.GetString("msgasc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgavg() As String
            Get
                Return ResourceManager.GetString("msgavg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgboardasc() As String
            Get
                ' msgboardasc and msgasc are different keys, as are msgboarddesc and msgdesc.
                Return ResourceManager.GetString("msgboardasc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgboarddesc() As String
            Get
                Return ResourceManager.GetString("msgboarddesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgbody() As String
            Get
                Return ResourceManager.GetString("msgbody", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgcolkept() As String
            Get
                Return ResourceManager.GetString("msgcolkept", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgcrudsuccess() As String
            Get
                Return ResourceManager.GetString("msgcrudsuccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdecimal() As String
            Get
                ' msgdecimal precedes msgdesc because, after msgde, c sorts before s.
                Return ResourceManager.GetString("msgdecimal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgdesc() As String
            Get
                Return ResourceManager.GetString("msgdesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgfrontsuccess() As String
            Get
                Return ResourceManager.GetString("msgfrontsuccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msglist() As String
            Get
                Return ResourceManager.GetString("msglist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgmax() As String
            Get
                Return ResourceManager.GetString("msgmax", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgmin() As String
            Get
                Return ResourceManager.GetString("msgmin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgnodsuse() As String
            Get
                Return ResourceManager.GetString("msgnodsuse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgnotbupd() As String
            Get
                ' msgnotbupd follows msgnodsuse because t sorts after d at the sixth letter.
                Return ResourceManager.GetString("msgnotbupd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgparams() As String
            Get
                Return ResourceManager.GetString("msgparams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgreleaseok() As String
            Get
                Return ResourceManager.GetString("msgreleaseok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsuccesstb() As String
            Get
                ' msgsuccesstb is a prefix of msgsuccesstbupd, so it comes first. Each reads its
                ' own entry.
                Return ResourceManager.GetString("msgsuccesstb", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsuccesstbupd() As String
            Get
                Return ResourceManager.GetString("msgsuccesstbupd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgupdtable() As String
            Get
                Return ResourceManager.GetString("msgupdtable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvalidationsuccess() As String
            Get
                ' msgvalidationsuccess precedes msgvalue because, after msgval, i sorts before u.
                Return ResourceManager.GetString("msgvalidationsuccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgvalue() As String
            Get
                Return ResourceManager.GetString("msgvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property multiply() As String
            Get
                ' multiply and mathMult are separate keys with independent texts.
                Return ResourceManager.GetString("multiply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property name() As String
            Get
                ' name is read under its own key. Keys that contain it, such as attname or dsname,
                ' are other entries.
                Return ResourceManager.GetString("name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newitem() As String
            Get
                Return ResourceManager.GetString("newitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property newparam() As String
            Get
                ' newparam, addparam and errparam are separate keys.
                Return ResourceManager.GetString("newparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ninkicomparator() As String
            Get
                ' The key is used as written, ninkicomparator. It sorts after newparam because i
                ' sorts after e at the second letter.
                Return ResourceManager.GetString("ninkicomparator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nivelxml() As String
            Get
                Return ResourceManager.GetString("nivelxml", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noactions() As String
            Get
                ' The no keys run in letter order from noactions to notpossiblereadformds. Each is
                ' a separate entry, and GetString relates none of them to the same key without no.
                Return ResourceManager.GetString("noactions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noauthentication() As String
            Get
                Return ResourceManager.GetString("noauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nocharts() As String
            Get
                Return ResourceManager.GetString("nocharts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noconfigchanges() As String
            Get
                Return ResourceManager.GetString("noconfigchanges", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nocontent() As String
            Get
                Return ResourceManager.GetString("nocontent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noctttype() As String
            Get
                Return ResourceManager.GetString("noctttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nodeps() As String
            Get
                Return ResourceManager.GetString("nodeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noendpoint() As String
            Get
                Return ResourceManager.GetString("noendpoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nofilters() As String
            Get
                Return ResourceManager.GetString("nofilters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noformchildren() As String
            Get
                ' noformchildren precedes noforms because, after noform, c sorts before s.
                Return ResourceManager.GetString("noformchildren", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noforms() As String
            Get
                Return ResourceManager.GetString("noforms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noheaderdef() As String
            Get
                ' noheaderdef precedes noheaders because, after noheader, d sorts before s.
                Return ResourceManager.GetString("noheaderdef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noheaders() As String
            Get
                Return ResourceManager.GetString("noheaders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noitems() As String
            Get
                ' noitems is a prefix of noitemsadded, which follows it.
                Return ResourceManager.GetString("noitems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noitemsadded() As String
            Get
                Return ResourceManager.GetString("noitemsadded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nolegend() As String
            Get
                Return ResourceManager.GetString("nolegend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nomethod() As String
            Get
                Return ResourceManager.GetString("nomethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noname() As String
            Get
                Return ResourceManager.GetString("noname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noparamadd() As String
            Get
                ' noparamadd, noparamdef and noparams are ordered by what follows noparam: a, d,
                ' s.
                Return ResourceManager.GetString("noparamadd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noparamdef() As String
            Get
                Return ResourceManager.GetString("noparamdef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property noparams() As String
            Get
                Return ResourceManager.GetString("noparams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property nosearch() As String
            Get
                Return ResourceManager.GetString("nosearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property notpossiblereadformds() As String
            Get
                ' notpossiblereadformds follows nosearch because t sorts after s at the third
                ' letter.
                Return ResourceManager.GetString("notpossiblereadformds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property opencurrent() As String
            Get
                ' The open keys are ordered by the letter after open: c, e, i, l.
                Return ResourceManager.GetString("opencurrent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property openedit() As String
            Get
                Return ResourceManager.GetString("openedit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property openinline() As String
            Get
                Return ResourceManager.GetString("openinline", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property openlastpub() As String
            Get
                Return ResourceManager.GetString("openlastpub", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property order() As String
            Get
                Return ResourceManager.GetString("order", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property orderby() As String
            Get
                Return ResourceManager.GetString("orderby", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P1() As String
            Get
                ' P1 to P3 sit after orderby and before pagecount, because the digit after P sorts
                ' before the letter a.
                Return ResourceManager.GetString("P1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P2() As String
            Get
                Return ResourceManager.GetString("P2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P3() As String
            Get
                Return ResourceManager.GetString("P3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagecount() As String
            Get
                Return ResourceManager.GetString("pagecount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagertext() As String
            Get
                ' pagertext follows pagecount because r sorts after c at the fifth letter.
                Return ResourceManager.GetString("pagertext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property parameters() As String
            Get
                ' parameters and params are separate entries. parameters sorts first because,
                ' after param, e sorts before s.
                Return ResourceManager.GetString("parameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property params() As String
            Get
                Return ResourceManager.GetString("params", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property parentid() As String
            Get
                ' parentid, itemid and rowid are separate keys.
                Return ResourceManager.GetString("parentid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property partialtext() As String
            Get
                ' partialtext is a normal identifier, so its property needs no underscore. It is a
                ' different entry from both partial and allowpartial.
                Return ResourceManager.GetString("partialtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property password() As String
            Get
                Return ResourceManager.GetString("password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pctobs() As String
            Get
                Return ResourceManager.GetString("pctobs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pendingactions() As String
            Get
                ' pendingactions and errpendingchild are separate entries.
                Return ResourceManager.GetString("pendingactions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property percentage() As String
            Get
                Return ResourceManager.GetString("percentage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property placeholder() As String
            Get
                Return ResourceManager.GetString("placeholder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property precision() As String
            Get
                Return ResourceManager.GetString("precision", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prefilters() As String
            Get
                Return ResourceManager.GetString("prefilters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procedure() As String
            Get
                Return ResourceManager.GetString("procedure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property processstart() As String
            Get
                ' processstart, runprocess and selprocess are separate keys.
                Return ResourceManager.GetString("processstart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property psaveenable() As String
            Get
                Return ResourceManager.GetString("psaveenable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publish() As String
            Get
                ' publish is a prefix of publishmsg1, publishmsg2 and publishok. The two msg keys
                ' come before publishok because, after publish, m sorts before o.
                Return ResourceManager.GetString("publish", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishmsg1() As String
            Get
                Return ResourceManager.GetString("publishmsg1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishmsg2() As String
            Get
                Return ResourceManager.GetString("publishmsg2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property publishok() As String
            Get
                Return ResourceManager.GetString("publishok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Q1() As String
            Get
                ' Q1 is the only key starting with Q. It sits between publishok and
                ' radiobuttonlist.
                Return ResourceManager.GetString("Q1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property radiobuttonlist() As String
            Get
                Return ResourceManager.GetString("radiobuttonlist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property range() As String
            Get
                Return ResourceManager.GetString("range", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rating() As String
            Get
                Return ResourceManager.GetString("rating", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property recallexec() As String
            Get
                ' recallexec, receivedvalues and recordselect are ordered by their fourth letters:
                ' a, e, o.
                Return ResourceManager.GetString("recallexec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property receivedvalues() As String
            Get
                Return ResourceManager.GetString("receivedvalues", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property recordselect() As String
            Get
                ' recordselect and selectrecord are separate keys even though they use the same
                ' words.
                Return ResourceManager.GetString("recordselect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property redirect() As String
            Get
                Return ResourceManager.GetString("redirect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rendermode() As String
            Get
                Return ResourceManager.GetString("rendermode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property replacetext() As String
            Get
                Return ResourceManager.GetString("replacetext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property repnotcfg() As String
            Get
                ' repnotcfg precedes report because, after rep, n sorts before o.
                Return ResourceManager.GetString("repnotcfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property report() As String
            Get
                ' report is a prefix of reportconfig. reptype follows both because t sorts after o
                ' at the fourth letter.
                Return ResourceManager.GetString("report", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reportconfig() As String
            Get
                Return ResourceManager.GetString("reportconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reptype() As String
            Get
                Return ResourceManager.GetString("reptype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reqid() As String
            Get
                ' reqid and reqmsg follow reptype because q sorts after p at the third letter.
                ' requestcontenttype comes after them because u sorts after i and m at the fourth
                ' letter.
                Return ResourceManager.GetString("reqid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reqmsg() As String
            Get
                Return ResourceManager.GetString("reqmsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property requestcontenttype() As String
            Get
                ' requestcontenttype and ctttype are separate entries.
                Return ResourceManager.GetString("requestcontenttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restaddparam() As String
            Get
                ' restaddparam precedes restconfiginfo because, after rest, a sorts before c.
                ' dsrest is a separate key.
                Return ResourceManager.GetString("restaddparam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property restconfiginfo() As String
            Get
                Return ResourceManager.GetString("restconfiginfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property result() As String
            Get
                ' result is a prefix of resultoutputs and resulttype, which follow it. execresult,
                ' viewresult and svcresultmissing are further separate entries.
                Return ResourceManager.GetString("result", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property resultoutputs() As String
            Get
                Return ResourceManager.GetString("resultoutputs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property resulttype() As String
            Get
                Return ResourceManager.GetString("resulttype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property retfmt() As String
            Get
                ' retfmt follows resulttype because t sorts after s at the third letter.
                Return ResourceManager.GetString("retfmt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rightside() As String
            Get
                Return ResourceManager.GetString("rightside", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rowid() As String
            Get
                Return ResourceManager.GetString("rowid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property runprocess() As String
            Get
                Return ResourceManager.GetString("runprocess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property save() As String
            Get
                ' save is a prefix of every key from saveHTML to savetext, and each of those is a
                ' separate entry.
                Return ResourceManager.GetString("save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property saveHTML() As String
            Get
                ' saveHTML keeps its capitals in the key. Its position before saveitem comes from
                ' comparing h and i without regard to case.
                Return ResourceManager.GetString("saveHTML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property saveitem() As String
            Get
                Return ResourceManager.GetString("saveitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savejsonatt() As String
            Get
                Return ResourceManager.GetString("savejsonatt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property saveok() As String
            Get
                ' saveok and publishok are separate entries.
                Return ResourceManager.GetString("saveok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savepartial() As String
            Get
                ' savepartial precedes savepdf because, after savep, a sorts before d.
                Return ResourceManager.GetString("savepartial", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savepdf() As String
            Get
                Return ResourceManager.GetString("savepdf", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property savetext() As String
            Get
                ' savetext is the last save key. searchfield follows because e sorts after a at
                ' the second letter.
                Return ResourceManager.GetString("savetext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property searchfield() As String
            Get
                ' searchfield and nosearch are separate entries.
                Return ResourceManager.GetString("searchfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property section() As String
            Get
                ' section sorts before seladd because c sorts before l at the third letter.
                ' hiddensection is another key.
                Return ResourceManager.GetString("section", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seladd() As String
            Get
                ' The sel keys run in letter order from seladd to selwfidds, and seladd comes
                ' first among them.
                Return ResourceManager.GetString("seladd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selcodigoautomatico() As String
            Get
                ' The key is used exactly as written. The lookup does not split it into words.
                Return ResourceManager.GetString("selcodigoautomatico", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldatasource() As String
            Get
                Return ResourceManager.GetString("seldatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldisdiv() As String
            Get
                ' seldisdiv sorts before seldiv because, after seldi, s sorts before v.
                Return ResourceManager.GetString("seldisdiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldiv() As String
            Get
                ' seldiv is a prefix of seldivs, which follows it.
                Return ResourceManager.GetString("seldiv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldivs() As String
            Get
                Return ResourceManager.GetString("seldivs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selds() As String
            Get
                ' selds is a prefix of seldstype, so it comes first. The select keys follow
                ' because e sorts after d at the fourth letter.
                Return ResourceManager.GetString("selds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldstype() As String
            Get
                Return ResourceManager.GetString("seldstype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectdistinct() As String
            Get
                ' The select keys are ordered by what follows select. distinct and divs come
                ' before edfields because d sorts before e.
                Return ResourceManager.GetString("selectdistinct", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectdivs() As String
            Get
                ' selectdivs follows selectdistinct because, after selectdi, s sorts before v.
                Return ResourceManager.GetString("selectdivs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectedfields() As String
            Get
                Return ResourceManager.GetString("selectedfields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectform() As String
            Get
                ' selectform is a prefix of selectformdatasource and selectformula. d sorts before
                ' u, so the data source key comes first.
                Return ResourceManager.GetString("selectform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectformdatasource() As String
            Get
                Return ResourceManager.GetString("selectformdatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectformula() As String
            Get
                Return ResourceManager.GetString("selectformula", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selection() As String
            Get
                ' selection follows selectformula because i sorts after f at the seventh letter.
                Return ResourceManager.GetString("selection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectone() As String
            Get
                Return ResourceManager.GetString("selectone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selectrecord() As String
            Get
                Return ResourceManager.GetString("selectrecord", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selecttextvalue() As String
            Get
                Return ResourceManager.GetString("selecttextvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selfield() As String
            Get
                ' selfield follows selecttextvalue because f sorts after e at the fourth letter.
                Return ResourceManager.GetString("selfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selformidds() As String
            Get
                ' selformidds precedes selformulatype because, after selform, i sorts before u.
                Return ResourceManager.GetString("selformidds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selformulatype() As String
            Get
                Return ResourceManager.GetString("selformulatype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selitem() As String
            Get
                ' selitem is a prefix of selitemid. itemsel is a different key made of the same
                ' parts.
                Return ResourceManager.GetString("selitem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selitemid() As String
            Get
                Return ResourceManager.GetString("selitemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selprocess() As String
            Get
                Return ResourceManager.GetString("selprocess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selserviceuser() As String
            Get
                ' selserviceuser and svcuser are separate entries, as are user and useauthuser.
                Return ResourceManager.GetString("selserviceuser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selstartpoint() As String
            Get
                ' selstartpoint and startscreen are separate keys.
                Return ResourceManager.GetString("selstartpoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selwfidds() As String
            Get
                ' selwfidds and errwfidmissing are separate entries.
                Return ResourceManager.GetString("selwfidds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendemail() As String
            Get
                ' sendemail follows the sel keys because n sorts after l at the third letter.
                Return ResourceManager.GetString("sendemail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sensibledata() As String
            Get
                Return ResourceManager.GetString("sensibledata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property setitemid() As String
            Get
                Return ResourceManager.GetString("setitemid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property show() As String
            Get
                ' show and conditionalshow are separate entries.
                Return ResourceManager.GetString("show", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property simple() As String
            Get
                Return ResourceManager.GetString("simple", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sortorder() As String
            Get
                Return ResourceManager.GetString("sortorder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property spid() As String
            Get
                Return ResourceManager.GetString("spid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startscreen() As String
            Get
                ' startscreen precedes startwithform because, after start, s sorts before w.
                Return ResourceManager.GetString("startscreen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startwithform() As String
            Get
                Return ResourceManager.GetString("startwithform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property subtract() As String
            Get
                Return ResourceManager.GetString("subtract", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sum() As String
            Get
                ' sum, average, count and total are independent entries. The property computes
                ' nothing and only returns stored text.
                Return ResourceManager.GetString("sum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcresultmissing() As String
            Get
                ' The svc keys are ordered by what follows svc: resultmissing, rettitle, return,
                ' skiptest, user.
                Return ResourceManager.GetString("svcresultmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcrettitle() As String
            Get
                ' svcrettitle precedes svcreturn because, after svcret, t sorts before u.
                Return ResourceManager.GetString("svcrettitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcreturn() As String
            Get
                Return ResourceManager.GetString("svcreturn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcskiptest() As String
            Get
                Return ResourceManager.GetString("svcskiptest", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property svcuser() As String
            Get
                Return ResourceManager.GetString("svcuser", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The T keys use the same string order, so T10 is followed by T100 to T109 and only then
        ''' by T11.
        ''' </summary>
        Friend Shared ReadOnly Property T1() As String
            Get
                ' The T keys are listed by string comparison, so a key's number gives no hint of
                ' its place. T5, for example, sits below T49.
                Return ResourceManager.GetString("T1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T10() As String
            Get
                ' T10 is immediately followed by T100 because T10 is a prefix of T100.
                Return ResourceManager.GetString("T10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T100() As String
            Get
                ' T100 comes after T10 and before T101. The numeric value plays no part in the
                ' order.
                Return ResourceManager.GetString("T100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T101() As String
            Get
                Return ResourceManager.GetString("T101", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T102() As String
            Get
                Return ResourceManager.GetString("T102", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T103() As String
            Get
                Return ResourceManager.GetString("T103", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T104() As String
            Get
                Return ResourceManager.GetString("T104", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T105() As String
            Get
                Return ResourceManager.GetString("T105", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T106() As String
            Get
                Return ResourceManager.GetString("T106", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T107() As String
            Get
                Return ResourceManager.GetString("T107", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T108() As String
            Get
                Return ResourceManager.GetString("T108", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T109() As String
            Get
                ' T109 is the last key starting with T10. T11 follows because 1 sorts after 0 at
                ' the third character.
                Return ResourceManager.GetString("T109", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T11() As String
            Get
                ' T11 is followed by T110 to T119 before T12.
                Return ResourceManager.GetString("T11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T110() As String
            Get
                Return ResourceManager.GetString("T110", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T111() As String
            Get
                Return ResourceManager.GetString("T111", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T112() As String
            Get
                Return ResourceManager.GetString("T112", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T113() As String
            Get
                Return ResourceManager.GetString("T113", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T114() As String
            Get
                Return ResourceManager.GetString("T114", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T115() As String
            Get
                Return ResourceManager.GetString("T115", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T116() As String
            Get
                Return ResourceManager.GetString("T116", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T117() As String
            Get
                Return ResourceManager.GetString("T117", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T118() As String
            Get
                Return ResourceManager.GetString("T118", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T119() As String
            Get
                Return ResourceManager.GetString("T119", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T12() As String
            Get
                ' T12 comes after T119 because the third characters, 2 and 1, are compared, and 2
                ' is larger.
                Return ResourceManager.GetString("T12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T120() As String
            Get
                Return ResourceManager.GetString("T120", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T121() As String
            Get
                Return ResourceManager.GetString("T121", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T122() As String
            Get
                Return ResourceManager.GetString("T122", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T123() As String
            Get
                Return ResourceManager.GetString("T123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T124() As String
            Get
                Return ResourceManager.GetString("T124", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T125() As String
            Get
                Return ResourceManager.GetString("T125", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T126() As String
            Get
                Return ResourceManager.GetString("T126", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T127() As String
            Get
                Return ResourceManager.GetString("T127", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T128() As String
            Get
                Return ResourceManager.GetString("T128", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T129() As String
            Get
                Return ResourceManager.GetString("T129", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T13() As String
            Get
                Return ResourceManager.GetString("T13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T130() As String
            Get
                Return ResourceManager.GetString("T130", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T131() As String
            Get
                Return ResourceManager.GetString("T131", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T132() As String
            Get
                Return ResourceManager.GetString("T132", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T133() As String
            Get
                Return ResourceManager.GetString("T133", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T134() As String
            Get
                Return ResourceManager.GetString("T134", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T135() As String
            Get
                Return ResourceManager.GetString("T135", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T136() As String
            Get
                Return ResourceManager.GetString("T136", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T137() As String
            Get
                Return ResourceManager.GetString("T137", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T138() As String
            Get
                Return ResourceManager.GetString("T138", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T139() As String
            Get
                Return ResourceManager.GetString("T139", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T14() As String
            Get
                Return ResourceManager.GetString("T14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T140() As String
            Get
                Return ResourceManager.GetString("T140", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T141() As String
            Get
                Return ResourceManager.GetString("T141", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T142() As String
            Get
                Return ResourceManager.GetString("T142", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T143() As String
            Get
                Return ResourceManager.GetString("T143", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T144() As String
            Get
                Return ResourceManager.GetString("T144", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T145() As String
            Get
                Return ResourceManager.GetString("T145", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T146() As String
            Get
                Return ResourceManager.GetString("T146", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T147() As String
            Get
                Return ResourceManager.GetString("T147", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T148() As String
            Get
                Return ResourceManager.GetString("T148", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T149() As String
            Get
                Return ResourceManager.GetString("T149", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T15() As String
            Get
                Return ResourceManager.GetString("T15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T150() As String
            Get
                Return ResourceManager.GetString("T150", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T151() As String
            Get
                Return ResourceManager.GetString("T151", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T152() As String
            Get
                Return ResourceManager.GetString("T152", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T153() As String
            Get
                Return ResourceManager.GetString("T153", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T154() As String
            Get
                Return ResourceManager.GetString("T154", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T155() As String
            Get
                Return ResourceManager.GetString("T155", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T156() As String
            Get
                Return ResourceManager.GetString("T156", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T157() As String
            Get
                Return ResourceManager.GetString("T157", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T158() As String
            Get
                Return ResourceManager.GetString("T158", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T159() As String
            Get
                Return ResourceManager.GetString("T159", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T16() As String
            Get
                ' T16 is followed by T160, T161 and T162, and only then by T17.
                Return ResourceManager.GetString("T16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T160() As String
            Get
                Return ResourceManager.GetString("T160", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T161() As String
            Get
                Return ResourceManager.GetString("T161", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T162() As String
            Get
                ' T162 is the highest-numbered T key. T17 follows it in string order.
                Return ResourceManager.GetString("T162", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T17() As String
            Get
                ' T17 follows T162 because 7 sorts after 6 at the second digit.
                Return ResourceManager.GetString("T17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T18() As String
            Get
                Return ResourceManager.GetString("T18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T19() As String
            Get
                ' T19 ends the run of keys starting with T1, and T2 comes next.
                Return ResourceManager.GetString("T19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T2() As String
            Get
                ' T2 is a prefix of T20 to T29, which follow it.
                Return ResourceManager.GetString("T2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T20() As String
            Get
                Return ResourceManager.GetString("T20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T21() As String
            Get
                Return ResourceManager.GetString("T21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T22() As String
            Get
                Return ResourceManager.GetString("T22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T23() As String
            Get
                Return ResourceManager.GetString("T23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T24() As String
            Get
                Return ResourceManager.GetString("T24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T25() As String
            Get
                Return ResourceManager.GetString("T25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T26() As String
            Get
                Return ResourceManager.GetString("T26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T27() As String
            Get
                Return ResourceManager.GetString("T27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T28() As String
            Get
                Return ResourceManager.GetString("T28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T29() As String
            Get
                Return ResourceManager.GetString("T29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T3() As String
            Get
                ' T3 is followed by T30 to T39; each later single-digit T key likewise heads the
                ' two-digit keys that begin with its digit.
                Return ResourceManager.GetString("T3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T30() As String
            Get
                Return ResourceManager.GetString("T30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T31() As String
            Get
                Return ResourceManager.GetString("T31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T32() As String
            Get
                Return ResourceManager.GetString("T32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T33() As String
            Get
                Return ResourceManager.GetString("T33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T34() As String
            Get
                Return ResourceManager.GetString("T34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T35() As String
            Get
                Return ResourceManager.GetString("T35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T36() As String
            Get
                Return ResourceManager.GetString("T36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T37() As String
            Get
                Return ResourceManager.GetString("T37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T38() As String
            Get
                Return ResourceManager.GetString("T38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T39() As String
            Get
                Return ResourceManager.GetString("T39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T4() As String
            Get
                Return ResourceManager.GetString("T4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T40() As String
            Get
                Return ResourceManager.GetString("T40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T41() As String
            Get
                Return ResourceManager.GetString("T41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T42() As String
            Get
                Return ResourceManager.GetString("T42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T43() As String
            Get
                Return ResourceManager.GetString("T43", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T44() As String
            Get
                Return ResourceManager.GetString("T44", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T45() As String
            Get
                Return ResourceManager.GetString("T45", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T46() As String
            Get
                Return ResourceManager.GetString("T46", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T47() As String
            Get
                Return ResourceManager.GetString("T47", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T48() As String
            Get
                Return ResourceManager.GetString("T48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T49() As String
            Get
                Return ResourceManager.GetString("T49", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T5() As String
            Get
                ' T5 follows T49 and precedes T50.
                Return ResourceManager.GetString("T5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T50() As String
            Get
                Return ResourceManager.GetString("T50", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T51() As String
            Get
                Return ResourceManager.GetString("T51", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T52() As String
            Get
                Return ResourceManager.GetString("T52", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T53() As String
            Get
                Return ResourceManager.GetString("T53", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T54() As String
            Get
                Return ResourceManager.GetString("T54", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T55() As String
            Get
                Return ResourceManager.GetString("T55", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T56() As String
            Get
                Return ResourceManager.GetString("T56", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T57() As String
            Get
                Return ResourceManager.GetString("T57", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T58() As String
            Get
                Return ResourceManager.GetString("T58", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T59() As String
            Get
                Return ResourceManager.GetString("T59", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T6() As String
            Get
                Return ResourceManager.GetString("T6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T60() As String
            Get
                Return ResourceManager.GetString("T60", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T61() As String
            Get
                Return ResourceManager.GetString("T61", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T62() As String
            Get
                Return ResourceManager.GetString("T62", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T63() As String
            Get
                Return ResourceManager.GetString("T63", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T64() As String
            Get
                Return ResourceManager.GetString("T64", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T65() As String
            Get
                Return ResourceManager.GetString("T65", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T66() As String
            Get
                Return ResourceManager.GetString("T66", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T67() As String
            Get
                Return ResourceManager.GetString("T67", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T68() As String
            Get
                Return ResourceManager.GetString("T68", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T69() As String
            Get
                Return ResourceManager.GetString("T69", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T7() As String
            Get
                Return ResourceManager.GetString("T7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T70() As String
            Get
                Return ResourceManager.GetString("T70", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T71() As String
            Get
                Return ResourceManager.GetString("T71", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T72() As String
            Get
                Return ResourceManager.GetString("T72", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T73() As String
            Get
                Return ResourceManager.GetString("T73", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T74() As String
            Get
                Return ResourceManager.GetString("T74", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T75() As String
            Get
                Return ResourceManager.GetString("T75", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T76() As String
            Get
                Return ResourceManager.GetString("T76", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T77() As String
            Get
                Return ResourceManager.GetString("T77", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T78() As String
            Get
                Return ResourceManager.GetString("T78", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T79() As String
            Get
                Return ResourceManager.GetString("T79", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T8() As String
            Get
                Return ResourceManager.GetString("T8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T80() As String
            Get
                Return ResourceManager.GetString("T80", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T81() As String
            Get
                Return ResourceManager.GetString("T81", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T82() As String
            Get
                Return ResourceManager.GetString("T82", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T83() As String
            Get
                Return ResourceManager.GetString("T83", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T84() As String
            Get
                Return ResourceManager.GetString("T84", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T85() As String
            Get
                Return ResourceManager.GetString("T85", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T86() As String
            Get
                Return ResourceManager.GetString("T86", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T87() As String
            Get
                Return ResourceManager.GetString("T87", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T88() As String
            Get
                Return ResourceManager.GetString("T88", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T89() As String
            Get
                Return ResourceManager.GetString("T89", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T9() As String
            Get
                ' T9 follows T89 and precedes T90.
                Return ResourceManager.GetString("T9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T90() As String
            Get
                Return ResourceManager.GetString("T90", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T91() As String
            Get
                Return ResourceManager.GetString("T91", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T92() As String
            Get
                Return ResourceManager.GetString("T92", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T93() As String
            Get
                Return ResourceManager.GetString("T93", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T94() As String
            Get
                Return ResourceManager.GetString("T94", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T95() As String
            Get
                Return ResourceManager.GetString("T95", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T96() As String
            Get
                Return ResourceManager.GetString("T96", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T97() As String
            Get
                Return ResourceManager.GetString("T97", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T98() As String
            Get
                ' T98 is the last T key. tabtitleform follows because the digit 9 sorts before the
                ' letter a.
                Return ResourceManager.GetString("T98", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tabtitleform() As String
            Get
                ' tabtitleform precedes tabtitlemessage because, after tabtitle, f sorts before m.
                ' messagetabtext is another entry.
                Return ResourceManager.GetString("tabtitleform", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tabtitlemessage() As String
            Get
                Return ResourceManager.GetString("tabtitlemessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tbcreation() As String
            Get
                ' tbcreation precedes tbvalidation because, after tb, c sorts before v.
                Return ResourceManager.GetString("tbcreation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tbvalidation() As String
            Get
                Return ResourceManager.GetString("tbvalidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property templatecontainer() As String
            Get
                Return ResourceManager.GetString("templatecontainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property templatedetails() As String
            Get
                Return ResourceManager.GetString("templatedetails", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property test() As String
            Get
                ' test is a prefix of testagain, testconfigs, testmode, testservice and testvalue,
                ' which follow it ordered by a, c, m, s and v.
                Return ResourceManager.GetString("test", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testagain() As String
            Get
                Return ResourceManager.GetString("testagain", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testconfigs() As String
            Get
                Return ResourceManager.GetString("testconfigs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testmode() As String
            Get
                Return ResourceManager.GetString("testmode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testservice() As String
            Get
                Return ResourceManager.GetString("testservice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property testvalue() As String
            Get
                Return ResourceManager.GetString("testvalue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property text() As String
            Get
                ' text is a prefix of textbox, which follows it. btnaddtext, closetext and the
                ' other keys ending in text are separate entries.
                Return ResourceManager.GetString("text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property textbox() As String
            Get
                Return ResourceManager.GetString("textbox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property today() As String
            Get
                ' Inside this class an unqualified today resolves to this String property rather
                ' than the Today date function of the Visual Basic runtime, because class members
                ' are found first.
                Return ResourceManager.GetString("today", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tooltip() As String
            Get
                Return ResourceManager.GetString("tooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property total() As String
            Get
                ' total is a prefix of totaldays. totalworkdays follows because, after total, w
                ' sorts after d.
                Return ResourceManager.GetString("total", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property totaldays() As String
            Get
                Return ResourceManager.GetString("totaldays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property totalworkdays() As String
            Get
                Return ResourceManager.GetString("totalworkdays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ttpttp() As String
            Get
                ' ttpttp is one key. The repeated ttp does not lead to two lookups.
                Return ResourceManager.GetString("ttpttp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtnew() As String
            Get
                Return ResourceManager.GetString("txtnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property typeregex() As String
            Get
                Return ResourceManager.GetString("typeregex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property update() As String
            Get
                ' update is a prefix of updateroot. updchart and the other shorter upd keys come
                ' after both, because c sorts after a at the fourth letter.
                Return ResourceManager.GetString("update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updateroot() As String
            Get
                Return ResourceManager.GetString("updateroot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updchart() As String
            Get
                Return ResourceManager.GetString("updchart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updcolprec() As String
            Get
                ' updcolprec precedes updcolsize because, after updcol, p sorts before s.
                Return ResourceManager.GetString("updcolprec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updcolsize() As String
            Get
                Return ResourceManager.GetString("updcolsize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updfield() As String
            Get
                Return ResourceManager.GetString("updfield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property uploadedfile() As String
            Get
                ' uploadedfile precedes uploadfile because, after upload, e sorts before f.
                Return ResourceManager.GetString("uploadedfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property uploadfile() As String
            Get
                Return ResourceManager.GetString("uploadfile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property useauthuser() As String
            Get
                ' The use keys are ordered by the letter after use: a, c, d, g, and then r for
                ' user and the keys that extend it.
                Return ResourceManager.GetString("useauthuser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usecurrent() As String
            Get
                ' usecurrent and opencurrent are separate entries.
                Return ResourceManager.GetString("usecurrent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usedatasource() As String
            Get
                Return ResourceManager.GetString("usedatasource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usedefaulttitle() As String
            Get
                Return ResourceManager.GetString("usedefaulttitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usegrid() As String
            Get
                Return ResourceManager.GetString("usegrid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property user() As String
            Get
                ' user is a prefix of useragent and userid, which follow it in that order.
                Return ResourceManager.GetString("user", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property useragent() As String
            Get
                Return ResourceManager.GetString("useragent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property userid() As String
            Get
                Return ResourceManager.GetString("userid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property usrauth() As String
            Get
                ' usrauth follows userid because r sorts after e at the third letter.
                Return ResourceManager.GetString("usrauth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property validaterequired() As String
            Get
                ' validaterequired precedes validationds because, after validat, e sorts before i.
                Return ResourceManager.GetString("validaterequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property validationds() As String
            Get
                Return ResourceManager.GetString("validationds", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Inside the Culture setter, "value" refers to the setter's parameter and not to this
        ''' property. A reference to this text from there has to be written as LocalGlossary.value.
        ''' </summary>
        Friend Shared ReadOnly Property value() As String
            Get
                ' value is a prefix of valuefield and valuetype, which follow it as separate
                ' entries.
                Return ResourceManager.GetString("value", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property valuefield() As String
            Get
                Return ResourceManager.GetString("valuefield", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property valuetype() As String
            Get
                Return ResourceManager.GetString("valuetype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property version() As String
            Get
                Return ResourceManager.GetString("version", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property viewresult() As String
            Get
                ' viewresult precedes viewsections because, after view, r sorts before s.
                Return ResourceManager.GetString("viewresult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property viewsections() As String
            Get
                Return ResourceManager.GetString("viewsections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property warcolsize() As String
            Get
                Return ResourceManager.GetString("warcolsize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property webforms() As String
            Get
                Return ResourceManager.GetString("webforms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wfattached() As String
            Get
                ' wfattached follows webforms because f sorts after e at the second letter.
                Return ResourceManager.GetString("wfattached", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property selbera() As String
            Get
                Return ResourceManager.GetString("selbera", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property windowsauthentication() As String
            Get
                Return ResourceManager.GetString("windowsauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsauthenticationtitle() As String
            Get
                ' wsauthenticationtitle precedes wsdlloaded because, after ws, a sorts before d.
                Return ResourceManager.GetString("wsauthenticationtitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsdlloaded() As String
            Get
                Return ResourceManager.GetString("wsdlloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property wsseauthentication() As String
            Get
                Return ResourceManager.GetString("wsseauthentication", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xmlmissing() As String
            Get
                ' xmlmissing and errxmlfile are separate entries.
                Return ResourceManager.GetString("xmlmissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property yesnovalidation() As String
            Get
                ' yesnovalidation precedes yesvalidation because, after yes, n sorts before v.
                ' Each reads its own entry.
                Return ResourceManager.GetString("yesnovalidation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property yesvalidation() As String
            Get
                ' This is the last property in the class, so a new key that sorts after
                ' yesvalidation would be added below this one.
                Return ResourceManager.GetString("yesvalidation", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
