// The client functions that the old forms' screens (SelbeRa, DrataVia.SelbeRa.UI) and the dynamic reports' screens (SeldaNia, DrataVia.SeldaNia.UI)
// write calls to, beside the shared ones of wf-admin.js.

// The old forms list: a row's editor (MySelectedItem holds the encrypted id of the row clicked last).
function openEditor(id) {
    id = id || window.MySelectedItem;
    if (!id) return false;
    var area = document.getElementById('SelectedAreaId');
    window.location.href = 'Editor/MainEditor.aspx?id=' + encodeURIComponent(id) + '&FormID=' + encodeURIComponent(id) + (area ? '&AreaID=' + encodeURIComponent(area.value) : '');
    return false;
}

// Opens a page of the old forms list in its dialog, with the area (and the row clicked last, when the page needs one).
function openFormsDialog(page, dialog, withItem) {
    if (withItem && !window.MySelectedItem) return false;
    var area = document.getElementById('SelectedAreaId');
    var url = page + '?AREAID=' + encodeURIComponent(area ? area.value : '') + (withItem ? '&ID=' + encodeURIComponent(window.MySelectedItem) + '&FormId=' + encodeURIComponent(window.MySelectedItem) : '');
    window.radopen(url, dialog);
    return false;
}

// The old forms' designer (MainEditor.aspx). A field tool's block goes in at the caret with the attribute values
// quoted, as the editor writes them, and the field is chosen: the properties panel (ConfigFrame) then makes the
// field's configuration and saves the layout.
function AddHTMLBlock(editor, html) {
    html = html.replace(/(\s[\w-]+)=([^\s"'>\/]+)/g, '$1="$2"');
    editor.pasteHtml(html);
    SelectField(/<[^>]*>/.exec(html)[0]);
}

// A new field's id: the field type's name, the editor's page, 'p' and the first number no field has (TextBox1p1).
function GetNewControlId(name) {
    var html = RadEditors[Object.keys(RadEditors)[0]].get_html(), prefix = name + (window.SelbeRaPageId || 1) + 'p', number = 1;
    while (html.indexOf('id="' + prefix + number + '"') >= 0) number++;
    return prefix + number;
}

// The properties panel shows the field whose tag is given (its id, tool and type).
function SelectField(tag) {
    var id = /\bid="([^"]+)"/i.exec(tag), item = /\bmoditemid="([^"]+)"/i.exec(tag), type = /\btipo="([^"]+)"/i.exec(tag);
    if (!id || !item || !type) return;
    document.getElementById('ConfigFrame_txtHidden').value = 'ObjectName=' + id[1] + '&ModItemId=' + item[1] + '&Type=' + type[1];
    __doPostBack('lnkConfigFrame', '');
}

// A click in the editor chooses the field whose tag holds the caret.
function SelbeRaEditorLoad(editor) {
    var area = editor.get_textArea();
    area.addEventListener('click', function () {
        var html = editor.get_html(), start = html.lastIndexOf('<', area.selectionStart);
        if (start >= 0) SelectField(html.substring(start, html.indexOf('>', start) + 1));
    });
}

// A field property changed in the properties panel goes to the form's configuration (FormsUpdate.aspx).
function AtualizaXML(controle, prop, element, formId) {
    var text = function (value) { return String(value).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;'); };
    var request = new XMLHttpRequest();
    request.open('POST', '../FormsUpdate.aspx', true);
    request.setRequestHeader('Content-Type', 'text/xml; charset=utf-8');
    request.send('<update><controle>' + text(controle) + '</controle><prop>' + text(prop) + '</prop><value>' + text(element.value) +
        '</value><formid>' + text(formId) + '</formid></update>');
}

// A field's alias names its column: letters, digits and _ only.
function ValidaApelido(element) {
    var clean = element.value.replace(/[^A-Za-z0-9_]/g, '');
    if (clean != element.value) element.value = clean;
}

// Called by a dialog that closes with CloseAndRebind: the designer refreshes its formulas (arg true) or its data
// sources; a list posts back to rebind.
function refreshGrid(arg) {
    var button = document.getElementById(arg === true ? 'btnRefreshFormulas' : 'btnRefreshDataSources');
    if (button) return button.click();
    var hidden = document.getElementById('PostBackHidden');
    if (hidden) postBackHiddenField('PostBackHidden');
}

// The form picker (FormPicker.ascx): fills a list with the answer of FormPickerService.asmx (a ScriptService).
function formPickerFill(method, args, list, empty) {
    var request = new XMLHttpRequest();
    request.open('POST', (window.formPickerServiceUrl || '/WFControls/SelbeRa/FormPickerService.asmx') + '/' + method, true);
    request.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
    request.onreadystatechange = function () {
        if (request.readyState !== 4 || request.status !== 200) return;
        var items = JSON.parse(request.responseText).d || [];
        list.options.length = 1;
        for (var i = 0; i < items.length; i++) list.options[list.options.length] = new Option(items[i].Name, items[i].Id);
    };
    list.options.length = 1;
    if (empty) empty.options.length = 1;
    request.send(JSON.stringify(args));
}

function formPickerAreas(portalList, areaList, formList) {
    formPickerFill('ListAreas', { portalId: parseInt(portalList.value, 10) || 0 }, areaList, formList);
}

function formPickerForms(areaList, formList) {
    formPickerFill('ListForms', { areaId: parseInt(areaList.value, 10) || 0 }, formList, null);
}

// A child form of an old form (FormsChild.ascx): in the inline panel whose id is given, else in a dialog of the
// given size.
var AlvitixWeb = window.AlvitixWeb || {};
AlvitixWeb.OpenChild = function (url, width, height, inline, e) {
    if (e && e.stopPropagation) e.stopPropagation();
    var panel = inline ? document.getElementById(inline) : null;
    if (panel && panel.tagName !== 'INPUT') {
        panel.innerHTML = '<iframe src="' + url + '" style="width:100%;height:' + (parseInt(height, 10) || 400) + 'px;border:0"></iframe>';
        return false;
    }
    var dialog = window.radopen ? window.radopen(url, 'ChildForm') : null;
    if (dialog) dialog.setSize(parseInt(width, 10) || 800, parseInt(height, 10) || 600);
    else window.open(url, '_blank', 'width=' + (parseInt(width, 10) || 800) + ',height=' + (parseInt(height, 10) || 600));
    return false;
};

// A number field of the dynamic reports' parameters (GeraRelatorio): keys other than digits are not typed.
function Valida_Numeros() {
    var e = window.event;
    var key = e ? (e.which || e.keyCode) : 0;
    if (e && key >= 32 && (key < 48 || key > 57)) {
        if (e.preventDefault) e.preventDefault();
        e.returnValue = false;
    }
}
