// The client functions that the forms screens' code writes calls to (the designer of the new forms, its
// dialogs and the mobile forms' list), beside wf-admin.js. The designer's changes go to its Web API
// (api/formconfig/updateconfig/), which answers "OK" or the message to show.

// The forms list: a form opens in the designer (in a tab of its own, or a window).
function openEditor(formId, useTabs) {
    var url = 'Editor/MainEditor.aspx?id=' + encodeURIComponent(formId);
    var editor = useTabs ? window.open(url, '_blank') : window.open(url, 'formseditor', 'resizable=1,scrollbars=1,width=' + (screen.availWidth - 20) + ',height=' + (screen.availHeight - 80));
    if (editor) editor.focus();
    return false;
}

function downloadForm(url) {
    window.open(url, 'WFDownload', 'width=10,height=10');
}

// From the import dialog: the list that opened it opens the imported form's designer.
function ParentOpenEditor(formId, useTabs) {
    var dialog = GetRadWindow();
    var list = dialog ? dialog.BrowserWindow : (window.opener || window);
    list.openEditor(formId, useTabs);
    CancelEdit();
}

function postBackExport(id) {
    postBackHiddenField(id, 'EXPORT' + MySelectedItem);
}

// A page in the designer's dialog; with a post-back target, that control posts back once the dialog closes.
function OpenPopUp(url, title, width, height, postBackTarget) {
    var dialog = window.radopen(url, 'EditDialog');
    if (title) dialog.set_title(title);
    if (width && height) dialog.setSize(parseInt(width, 10), parseInt(height, 10));
    if (postBackTarget) {
        var close = dialog.close;
        dialog.close = dialog.Close = function (arg) {
            dialog.close = dialog.Close = close;
            close(arg);
            __doPostBack(postBackTarget, '');
        };
    }
    return false;
}

function ToggleConfig() {
    var settings = document.getElementById('formSettings');
    settings.style.display = settings.style.display == 'none' ? '' : 'none';
}

function RefreshPage() {
    window.location.href = window.location.href;
}

// In a dialog: the designer that opened it lists its data sources (or formulas) again, and the dialog closes.
function RefreshDataSources(isFormula) {
    var dialog = GetRadWindow();
    var designer = dialog ? dialog.BrowserWindow : window.opener;
    if (designer && designer !== window && designer.RefreshDataSources) {
        designer.RefreshDataSources(isFormula);
        return CancelEdit();
    }
    document.getElementById(isFormula ? 'btnRefreshFormulas' : 'btnRefreshDataSources').click();
}

function OpenEditDataSource(formId, dataSourceId, title) {
    var dialog = window.radopen('./Popups/DSConfiguration.aspx?FormId=' + encodeURIComponent(formId) + '&DataSource=' + encodeURIComponent(dataSourceId), 'EditDialog');
    dialog.set_title(title);
}

// --- the layout editor ---

function FormId() {
    return document.getElementById('hidFormId').value;
}

function UpdateConfig(action, controlName, paramName, paramValue) {
    var request = new XMLHttpRequest();
    request.open('POST', '/api/formconfig/updateconfig/', false);
    request.setRequestHeader('Content-Type', 'application/json');
    request.send(JSON.stringify({ action: action, formId: FormId(), controlName: controlName, paramName: paramName, paramValue: paramValue }));
    var answer = request.status == 200 ? JSON.parse(request.responseText) : request.statusText;
    if (answer != 'OK') alert(answer);
    return answer == 'OK';
}

// A field of the toolbar: its block goes in at the caret and the layout is saved.
function AddHTMLBlock(editor, html) {
    editor.pasteHtml(html);
    SaveLayout(editor);
}

// The field type's name with the first number no field of the layout has.
function GetNewControlId(name) {
    var html = RadEditors[Object.keys(RadEditors)[0]].get_html(), number = 1;
    while (html.indexOf('id="' + name + number + '"') >= 0) number++;
    return name + number;
}

function SaveLayout(editor) {
    UpdateConfig('layoutUpdate', CurrentFieldId(), 'layout', editor.get_html());
}

function OnClientLoad(editor) {
    var area = editor.get_textArea();
    area.addEventListener('change', function () { SaveLayout(editor); });
    area.addEventListener('click', function () { OnClientSelectionChange(editor); });
}

// The field whose tag holds the caret: the properties panel shows it.
function OnClientSelectionChange(editor) {
    var html = editor.get_html(), at = editor.get_textArea().selectionStart;
    var start = html.lastIndexOf('<', at), tag = html.substring(start, html.indexOf('>', start) + 1);
    var id = /\bid="([^"]+)"/i.exec(tag), moduleId = /\bmoditemid="([^"]+)"/i.exec(tag);
    if (start < 0 || !id || !moduleId || id[1] == CurrentFieldId()) return;
    FieldsHidden().value = 'OBJECTNAME=' + id[1] + '&MODITEMID=' + moduleId[1];
    document.getElementById('btnRefreshFieldConfigs').click();
}

// --- the field properties panel (ConfigFrame) ---

function FieldsHidden() {
    return document.getElementById('ConfigFrame_txtHidden');
}

function CurrentFieldId() {
    var selected = /OBJECTNAME=([^&]*)/.exec(FieldsHidden().value);
    return selected ? selected[1] : '';
}

function UpdateFieldValue(element, property, id, controlId) {
    UpdateConfig('fieldUpdate', controlId, property, element.value);
}

// A field's alias in use elsewhere: changed only when confirmed and accepted, then the panel posts back.
function CheckNewAlias(element, property, id, controlId, confirmText, postBackTarget, oldAlias) {
    if (!confirm(confirmText) || !UpdateConfig('checkAlias', controlId, property, element.value)) {
        element.value = oldAlias;
        return;
    }
    __doPostBack(postBackTarget, '');
}

function OnContextTextChange(picker) {
    UpdateFieldValue(picker, picker.name.replace(/\$Input$/, '').split('$').pop().substring(3), null, CurrentFieldId());
}

function OnContextSelectionChange(picker) {
    OnContextTextChange(picker);
}

// Aliases are names of tables and columns: letters, digits and _ only.
function ValidaApelido(element) {
    var clean = element.value.replace(/[^A-Za-z0-9_]/g, '');
    if (clean != element.value) element.value = clean;
}

// A new form's alias from its title, behind the tables' prefix.
function SuggestAlias(title, aliasId, prefix) {
    var alias = document.getElementById(aliasId);
    if (alias.value) return;
    alias.value = prefix + title.value.normalize('NFD').replace(/[^A-Za-z0-9]/g, '');
}

// --- fields of a filled form ---

// A check box list's hidden value (what its validator reads): the values checked, as the server joins them.
function UpdateCBLValidator(list) {
    var checked = [].filter.call(list.getElementsByTagName('input'), function (box) { return box.checked; });
    var hidden = document.querySelector('[vlControlSelector="' + list.id + '"]');
    if (hidden) hidden.value = checked.map(function (box) { return box.value; }).join('\u00fe');
}

// A form in a dialog (ZFFormContainer.aspx), saved or cancelled: the dialog closes (and its opener posts back).
function CloseContainerWindow() {
    var dialog = GetRadWindow();
    if (dialog) dialog.close(); else window.close();
}

// A form page on its own (LorvavexFormContainer.aspx): the site's menus fold away.
function retractMenu() {
    [].forEach.call(document.querySelectorAll('.wfmenu'), function (menu) { menu.style.display = 'none'; });
}
