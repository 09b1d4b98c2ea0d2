// The workflow's portal modules: client functions that their code writes calls to.

// A work-area row's click (DrataVia.WFWorkflow.UI's WFAreaTrabalho): a touch screen, which has no double click, opens the item with a tap on
// the row; a tap on one of the row's inputs or links does what that control does.
function mobileClickAvoidInputs(e, open) {
    var target = e.target || e.srcElement;
    if (/^(input|a|select|textarea|label|button)$/i.test(target.tagName) || $(target).closest('a,label,button').length) return;
    if (window.matchMedia && window.matchMedia('(pointer: coarse)').matches) open();
}
