// The client functions that the old forms' screens (SelbeRa, 014) and the dynamic reports' screens (SeldaNia, 042)
// write calls to, beside the shared ones of wf-admin.js.

// The old forms list: a row's editor (MySelectedItem holds the encrypted id of the row clicked last).
function openEditor(id) {
    id = id || window.MySelectedItem;
    if (!id) return false;
    var area = document.getElementById('SelectedAreaId');
    window.location.href = 'Editor/MainEditor.aspx?id=' + encodeURIComponent(id) + (area ? '&AreaID=' + encodeURIComponent(area.value) : '');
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
