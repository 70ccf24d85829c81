// Client helpers for the back office: the admin master, list_v2, form_tabs_v1 and login_v3 call these.

function show_element(id) {
    document.getElementById(id).style.visibility = 'visible';
}

// ASP.NET AJAX calls pageLoad after every (partial) postback: the processing popup has done its job.
function pageLoad() {
    var popup = document.getElementById('div_processing_popup');
    if (popup) popup.style.visibility = 'hidden';
    mend_ajax_scripts();
}

// Two mends to the ASP.NET AJAX scripts that Mono serves, made once they are loaded:
// - Mono's ScriptManager names the update panels nested in a refreshed panel among the panels to
//   refresh, although their HTML comes only inside that panel. The page request manager drops the
//   whole answer when one of them is not on the page yet (an edit form just loaded into the list),
//   so those are left out of the names it checks.
// - The script loader takes Chrome for Safari and hears twice that a script it loads (the
//   validators' script, with the first edit form) has loaded, and it refuses a script that does not
//   tell it so itself (the Facebook SDK of the your-kitchens form). It now hears only the first
//   report for the script in hand, and takes its load event as that report when it made none.
function mend_ajax_scripts() {
    var prm = Sys.WebForms.PageRequestManager.prototype, split = prm._splitNodeIntoArray;
    var loader = Sys._ScriptLoader.prototype, loaded = loader._scriptLoadedHandler;
    if (split.mended) return;
    prm._splitNodeIntoArray = function (node) {
        var ids = split.call(this, node), self = this;
        if (node.type !== 'panelsToRefreshIDs') return ids;
        return ids.filter(function (id) { return document.getElementById(self._uniqueIDToClientID(id)); });
    };
    prm._splitNodeIntoArray.mended = true;
    loader._scriptLoadedHandler = function (script, ok) {
        var task = this._currentTask;
        if (!task || task.get_scriptElement() !== script) return;
        if (ok && !task._notified) task._notified = 1;
        loaded.call(this, script, ok);
    };
    var instance = Sys._ScriptLoader._activeInstance;
    if (instance) instance._scriptLoadedDelegate = Function.createDelegate(instance, loader._scriptLoadedHandler);
}

// list_v2 keeps its items in the scroll box div.list_content, and that box's scroll position in
// its hidden field hf_list_scroll_position across postbacks.
function list_box() { return document.querySelector('.list_content'); }
function list_scroll_field() { return document.querySelector("input[id$='hf_list_scroll_position']"); }

// Before a list item posts back: keep the list's scroll position.
function setScrollValue() {
    var box = list_box(), field = list_scroll_field();
    if (box && field) field.value = box.scrollTop;
}

// After a list postback: fit the list box to the window and scroll it back to where it was.
function resize_body() {
    var box = list_box(), field = list_scroll_field();
    if (!box || !field) return;
    box.style.height = (window.innerHeight - box.getBoundingClientRect().top) + 'px';
    box.style.overflowY = 'auto';
    box.scrollTop = parseInt(field.value, 10) || 0;
}

// Once the signed-in admin has been idle for the auto-logout interval (ms), show the prompt; without
// an answer within a minute, press the hidden logout button (login_v3 then says "automatically logged out").
var session_expire_timer;
function SessionExpireAlert(timeout) {
    clearTimeout(session_expire_timer);
    session_expire_timer = setTimeout(function () {
        show_element('div_session_expire_prompt');
        session_expire_timer = setTimeout(function () {
            document.getElementById('btn_popup_prompt_hidden_logout').click();
        }, 60000);
    }, timeout);
}
