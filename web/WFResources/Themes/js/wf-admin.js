// The client functions that the administration screens' code writes calls to: a list's refresh, delete and
// home-page links (through the page's hidden post-back field, whose value the page's code reads), and the
// dialogs' cancel and close (the dialog is a window of the Telerik stand-in, reached from its frame).
// A page's own function of the same name (ShowNewForm, postBackHiddenField, postBackDelete: the script its code
// writes, which stands before or after this file, included by the head's /theme/scripts and by the ScriptManager)
// wins: these stand only where the page has none.
var MySelectedItem = window.MySelectedItem || 0;

// Posts the page back with the hidden field set: any value rebinds the list; DELETE<id> and HP<id> act on the row.
window.postBackHiddenField = window.postBackHiddenField || function (id, value) {
    var field = document.getElementById(id);
    field.value = value || 'REFRESH';
    if (window.__doPostBack) __doPostBack(field.name, ''); else field.form.submit();
};

window.postBackDelete = window.postBackDelete || function (id) {
    postBackHiddenField(id, 'DELETE' + MySelectedItem);
};

function postBackHP(id) {
    postBackHiddenField(id, 'HP' + MySelectedItem);
}

// The dialog window this page is open in, or null.
function GetRadWindow() {
    return window.frameElement ? window.frameElement.radWindow || null : null;
}

function CancelEdit() {
    var dialog = GetRadWindow();
    if (dialog) dialog.close(); else window.close();
}

// Closes the dialog and refreshes the list of the page that opened it.
function CloseAndRebind(arg) {
    var dialog = GetRadWindow();
    if (!dialog) return window.close();
    if (dialog.BrowserWindow.refreshGrid) dialog.BrowserWindow.refreshGrid(arg);
    dialog.close();
}

// Closes the dialog; with a URL (an exported file), the page that opened it goes there.
function Close(url) {
    var dialog = GetRadWindow();
    if (url) (dialog ? dialog.BrowserWindow : window).location.href = url;
    if (dialog) dialog.close();
}

// Opens the edit dialog: at url (a module's edit page), or with no url at the page the EditDialog window names.
window.ShowNewForm = window.ShowNewForm || function (url, height, width) {
    var dialog = radopen(url || null, 'EditDialog');
    if (height && width) dialog.setSize(width, height);
    return false;
};

// Closes a settings dialog of the process designer (wf-designer.js) and has the designer read the process again,
// with the configured state of the node (partId, objectType, processId: what the dialog set up).
function CloseAndRefresh(partId, objectType, processId) {
    var dialog = GetRadWindow(), designer = dialog ? dialog.BrowserWindow : window.opener;
    if (designer && designer.Lorvavex && designer.Lorvavex.refresh) designer.Lorvavex.refresh(partId, objectType, processId);
    if (dialog) dialog.close(); else window.close();
}

// The page's modals, which the page renders closed (a div of class modal, e.g. the portal template's "My data",
// registrationmodal): opened and closed by their id (the template's code closes registrationmodal once saved).
var modalController = {
    openModal: function (id) { document.getElementById(id).classList.add('open'); },
    closeModal: function (id) { document.getElementById(id).classList.remove('open'); }
};
