// Client script of UltimateMenu's scripted menu with a target frame: loads the menu script from
// ScriptPath and adds the functions of the top items, whose submenus open in the target frame.
document.write('<script type="text/javascript" src="' + ScriptPath + 'BelleviaMenuScriptLoader.js"><\/script>');

// Mouse over a top item: readies the target frame, then works as any item does.
function k8fh789N(itemId) {
    var it = bm.items[itemId];
    if (!it) return;
    var m = bm.menus[it.menu];
    m664AflK(m.targetFrame, m.cssFile, m.divId, m.id, bm.groups[m.id].layout, m.offsetX, m.offsetY);
    SeNQBeGv(itemId);
}

// Mouse out of a top item.
function g72e678J(itemId) {
    KvFHSvXn(itemId);
}

// Readies the page loaded in the target frame, once: the style sheet, a copy of the menu's submenus
// inside a DIV with the id divId, and functions that call back to the menu's own frame.
function m664AflK(targetFrame, cssFile, divId, menuId, layout, offsetX, offsetY) {
    var m = bm.menus[menuId], w = m && bmTargetWindow(m), doc = w && w.document;
    if (!doc || !doc.body || doc.getElementById(divId)) return;
    m.offsetX = +offsetX || 0;
    m.offsetY = +offsetY || 0;
    if (cssFile) {
        var link = doc.createElement('link');
        link.rel = 'stylesheet';
        link.type = 'text/css';
        link.href = cssFile;
        (doc.getElementsByTagName('head')[0] || doc.body).appendChild(link);
    }
    var holder = doc.createElement('div'), html = '';
    holder.id = divId;
    for (var id in bm.groups) {
        if (bm.groups[id].menu == menuId && id != menuId) {
            bm.groups[id].open = false;
            html += document.getElementById(id).outerHTML;
        }
    }
    holder.innerHTML = html;
    for (var group = holder.firstChild; group; group = group.nextSibling) group.style.display = 'none';
    doc.body.appendChild(holder);
    var names = ['SeNQBeGv', 'KvFHSvXn', 'QclOzce8', 'GsBEOsUj'];
    for (var i = 0; i < names.length; i++) w[names[i]] = bmCallBack(w, m.sourceFrame, names[i]);
}

function bmCallBack(w, sourceFrame, name) {
    return function (a, b) {
        var source = (sourceFrame && w.parent.frames[sourceFrame]) || window;
        return source[name](a, b);
    };
}
