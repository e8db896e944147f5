// Client script of UltimateMenu's scripted menu: the functions its markup calls, under the names
// the markup uses. Arguments that UltimateMenu leaves empty at the end of a call may be missing.
var bm = window.bm || { menus: {}, groups: {}, items: {}, parentOf: {}, cur: null, showTimer: null };

function bmText(value) { return value === undefined || value === null ? '' : String(value); }

// A menu and its settings; the flags are 'true' or ''.
function NzJLwzbq(menuId, hideTimeout, showTimeout, openOnClick, clickCssClass, contextMenu, contextMenuSourceID, overlay, showPath, sourceFrame, targetFrame, cssFile, divId, targetFrameOffsetX, targetFrameOffsetY, tabView, initiallyOpenTabGroupId) {
    var m = bm.menus[menuId] = {
        id: menuId, hide: +hideTimeout || 0, show: +showTimeout || 0,
        openOnClick: openOnClick == 'true', clickCss: bmText(clickCssClass),
        context: contextMenu == 'true', contextSource: bmText(contextMenuSourceID),
        overlay: overlay == 'true', showPath: showPath == 'true',
        sourceFrame: bmText(sourceFrame), targetFrame: bmText(targetFrame), cssFile: bmText(cssFile), divId: bmText(divId),
        offsetX: +targetFrameOffsetX || 0, offsetY: +targetFrameOffsetY || 0,
        tabView: tabView == 'true',
        isOpen: false, clicked: null, tab: null, hideTimer: null
    };
    if (m.context && document.addEventListener) {
        document.addEventListener('contextmenu', function (e) { if (bmInContextSource(m, e.target)) e.preventDefault(); }, false);
    }
}

// A group: 'h' or 'v'; a scrolling group also names its pane, arrows, scroller and arrow images.
function d6zbm6r4(groupId, menuId, layout, scrollLayout, paneId, beginArrowId, endArrowId, scrollerId, beginImageId, beginImage, beginImageDisabled, endImageId, endImage, endImageDisabled, arrowOverCssClass, arrowCssClass, arrowDisabledCssClass, scrollIncrement, scrollTimeout) {
    bm.groups[groupId] = {
        id: groupId, menu: menuId, layout: layout, items: [], open: false,
        pane: bmText(paneId), begin: bmText(beginArrowId), end: bmText(endArrowId), scroller: bmText(scrollerId),
        beginImageId: bmText(beginImageId), beginImage: bmText(beginImage), beginImageDisabled: bmText(beginImageDisabled),
        endImageId: bmText(endImageId), endImage: bmText(endImage), endImageDisabled: bmText(endImageDisabled),
        arrowOver: bmText(arrowOverCssClass), arrowCss: bmText(arrowCssClass), arrowDisabled: bmText(arrowDisabledCssClass),
        increment: +scrollIncrement || 1, timeout: +scrollTimeout || 10, pos: 0, scrollTimer: null
    };
}

// An item of a group. Separators, disabled items, server controls and scroll arrows give fewer arguments.
function z5uw455C(itemId, groupId, cssClass, overCssClass, subGroupId, offsetX, offsetY, openDirection, align, rightIconId, rightIcon, rightIconOver, leftIconId, leftIcon, leftIconOver, imageId, image, imageOver, hotKey) {
    var g = bm.groups[groupId];
    bm.items[itemId] = {
        id: itemId, group: groupId, menu: g.menu, css: bmText(cssClass), over: bmText(overCssClass), sub: bmText(subGroupId),
        offsetX: +offsetX || 0, offsetY: +offsetY || 0, direction: bmText(openDirection), align: bmText(align),
        images: [[rightIconId, rightIcon, rightIconOver], [leftIconId, leftIcon, leftIconOver], [imageId, image, imageOver]],
        hotKey: bmText(hotKey).toUpperCase()
    };
    g.items.push(itemId);
    if (subGroupId) bm.parentOf[subGroupId] = itemId;
}

// Mouse over an item.
function SeNQBeGv(itemId) {
    var it = bm.items[itemId], el = it && bmItemElement(it);
    if (!el || bmWithin(el, 'mouseover')) return;
    var g = bm.groups[it.group], m = bm.menus[it.menu], top = it.group == m.id;
    clearTimeout(m.hideTimer);
    clearTimeout(bm.showTimer);
    bm.cur = itemId;
    bmCloseChildren(g, itemId);
    bmSetOver(it, true);
    if (top && m.tabView) m.tab = itemId;
    if (it.sub && !bm.groups[it.sub].open && !(top && m.openOnClick && !m.isOpen)) {
        bm.showTimer = setTimeout(function () { bmOpen(it); }, m.show);
    }
}

// Mouse out of an item.
function KvFHSvXn(itemId) {
    var it = bm.items[itemId], el = it && bmItemElement(it);
    if (!el || bmWithin(el, 'mouseout')) return;
    var m = bm.menus[it.menu];
    if (bm.cur == itemId) {
        bm.cur = null;
        clearTimeout(bm.showTimer);
    }
    if (!(m.showPath && it.sub && bm.groups[it.sub].open)) bmSetOver(it, false);
    bmHideLater(m);
}

// A top item's click with OpenOnClick: toggles whether its menu is open.
function a58y456T() {
    var e = window.event, target = e && e.currentTarget, it = bm.items[target && bm.items[target.id] ? target.id : bm.cur];
    if (!it) return;
    var m = bm.menus[it.menu];
    m.isOpen = !m.isOpen;
    if (m.isOpen) {
        m.clicked = it.id;
    } else {
        m.clicked = null;
        bmCloseChildren(bm.groups[m.id], null);
    }
    bmSetOver(it, true);
}

// Key down: the item whose hot key was pressed runs as a click on it would.
function v47s344Y(event) {
    var e = event || window.event, code = e.keyCode, key;
    if (e.ctrlKey || e.altKey || e.metaKey) return true;
    if (code >= 112 && code <= 123) key = 'F' + (code - 111);
    else if ((code >= 48 && code <= 57) || (code >= 65 && code <= 90)) key = String.fromCharCode(code);
    else if (code >= 96 && code <= 105) key = String.fromCharCode(code - 48);
    else return true;
    for (var id in bm.items) {
        var el = bm.items[id].hotKey == key && bmItemElement(bm.items[id]);
        if (el) {
            if (e.preventDefault) e.preventDefault();
            el.click();
            return false;
        }
    }
    return true;
}

// Mouse over a scroll arrow: scrolls the group's content towards that end until it is reached.
function QclOzce8(groupId, direction) {
    var g = bm.groups[groupId];
    if (!g || !g.open) return;
    var doc = bmDocument(groupId), back = direction == 'u' || direction == 'l', arrow = back ? g.begin : g.end;
    if (bmWithin(doc.getElementById(arrow), 'mouseover')) return;
    clearTimeout(bm.menus[g.menu].hideTimer);
    bmCloseChildren(g, null);
    clearInterval(g.scrollTimer);
    bmArrows(g, doc, arrow);
    g.scrollTimer = setInterval(function () {
        g.pos = back ? Math.min(0, g.pos + g.increment) : Math.max(g.last, g.pos - g.increment);
        doc.getElementById(g.scroller).style[g.layout == 'v' ? 'top' : 'left'] = g.pos + 'px';
        bmArrows(g, doc, arrow);
        if (g.pos == (back ? 0 : g.last)) clearInterval(g.scrollTimer);
    }, g.timeout);
}

// Mouse out of a scroll arrow: stops the scrolling.
function GsBEOsUj(arrowId) {
    var g = bm.groups[arrowId.substring(0, arrowId.length - 2)];
    if (!g || !g.open) return;
    var doc = bmDocument(g.id);
    if (bmWithin(doc.getElementById(arrowId), 'mouseout')) return;
    clearInterval(g.scrollTimer);
    bmArrows(g, doc, null);
    bmHideLater(bm.menus[g.menu]);
}

// Mouse up: the right button shows a context menu at the pointer, another button hides it.
function s33q733L(event) {
    var e = event || window.event, target = e.target || e.srcElement;
    for (var id in bm.menus) {
        var m = bm.menus[id], d = document.getElementById(id);
        if (!m.context || !d) continue;
        bmCloseChildren(bm.groups[id], null);
        if (e.button == 2 && bmInContextSource(m, target)) {
            var x = e.pageX === undefined ? e.clientX + document.body.scrollLeft : e.pageX;
            var y = e.pageY === undefined ? e.clientY + document.body.scrollTop : e.pageY;
            bmPlace(d, x, y);
            d.style.visibility = 'visible';
        } else {
            d.style.visibility = 'hidden';
        }
    }
}

function bmInContextSource(m, target) {
    if (!m.contextSource) return true;
    var source = document.getElementById(m.contextSource);
    return !!source && source.contains(target);
}

// The window of the menu's target frame, when there is one.
function bmTargetWindow(m) {
    try {
        var w = m.targetFrame && window.parent.frames[m.targetFrame];
        return w && w.document ? w : null;
    } catch (e) {
        return null;
    }
}

// The document that holds a group: the target frame's, once it has been readied, for submenus.
function bmDocument(groupId) {
    var m = bm.menus[bm.groups[groupId].menu], w = groupId != m.id && bmTargetWindow(m);
    return w && w.document.getElementById(groupId) ? w.document : document;
}

function bmItemElement(it) { return bmDocument(it.group).getElementById(it.id); }

// True while the pointer only moves between the parts of one element.
function bmWithin(el, type) {
    var w = el && el.ownerDocument.defaultView, e = w && w.event;
    return !!(e && e.type == type && e.relatedTarget && el.contains(e.relatedTarget));
}

// An item's own class and images, or its over class and images; a clicked top item keeps the click class.
function bmSetOver(it, on) {
    var el = bmItemElement(it), m = bm.menus[it.menu];
    if (!el) return;
    if (it.css) {
        var css = m.isOpen && m.clicked == it.id && m.clickCss ? m.clickCss : on ? it.over : it.css;
        var row = el.getElementsByTagName('tr')[0];
        el.className = css;
        if (row && row.parentNode.parentNode.parentNode == el) row.className = css;
    }
    for (var i = 0; i < it.images.length; i++) {
        var image = it.images[i][0] && el.ownerDocument.getElementById(it.images[i][0]);
        if (image) image.src = on ? it.images[i][2] : it.images[i][1];
    }
}

function bmHideLater(m) {
    clearTimeout(m.hideTimer);
    m.hideTimer = setTimeout(function () { bmHideMenu(m); }, m.hide);
}

// The pointer has left the menu: its submenus close, but for the open tab's.
function bmHideMenu(m) {
    var tab = m.tabView && bm.items[m.tab];
    bmCloseChildren(bm.groups[m.id], tab ? tab.id : null);
    if (tab && tab.sub) bmCloseChildren(bm.groups[tab.sub], null);
    var clicked = bm.items[m.clicked];
    m.isOpen = false;
    m.clicked = null;
    if (clicked) bmSetOver(clicked, clicked.id == bm.cur);
}

// Closes the open submenus of a group's items, but for one item's.
function bmCloseChildren(g, keepItemId) {
    for (var i = 0; i < g.items.length; i++) {
        var it = bm.items[g.items[i]];
        if (it.id != keepItemId && it.sub) bmClose(it.sub);
    }
}

function bmClose(groupId) {
    var g = bm.groups[groupId];
    if (!g || !g.open) return;
    bmCloseChildren(g, null);
    clearInterval(g.scrollTimer);
    var doc = bmDocument(groupId), d = doc.getElementById(groupId), frame = doc.getElementById(groupId + 'F');
    if (d) d.style.display = 'none';
    if (frame) frame.style.display = 'none';
    g.open = false;
    var parent = bm.items[bm.parentOf[groupId]];
    if (parent && parent.id != bm.cur) bmSetOver(parent, false);
}

// Opens an item's submenu beside it (or, for a top item of a menu with a target frame, in that frame).
function bmOpen(it) {
    var g = bm.groups[it.sub], m = bm.menus[g.menu], doc = bmDocument(g.id), d = doc.getElementById(g.id);
    if (!d || g.open) return;
    d.style.visibility = 'hidden';
    d.style.display = 'block';
    if (g.pane) bmLayoutScroll(g, doc, d);
    var pos, w = doc.defaultView, el = bmItemElement(it);
    if (doc != document && it.group == m.id) {
        var r = el.getBoundingClientRect(), h = bm.groups[m.id].layout == 'h';
        pos = { x: (h ? r.left : 0) + w.pageXOffset + m.offsetX, y: (h ? 0 : r.top) + w.pageYOffset + m.offsetY };
    } else {
        pos = bmBeside(it, el, d.offsetWidth, d.offsetHeight);
    }
    bmPlace(d, pos.x, pos.y);
    d.style.visibility = 'visible';
    d.onmouseover = function () { clearTimeout(m.hideTimer); };
    d.onmouseout = function () { bmHideLater(m); };
    g.open = true;
    if (m.overlay) bmOverlay(doc, d);
}

// Where a submenu of width w and height h opens beside its item, in page coordinates.
function bmBeside(it, el, w, h) {
    var r = el.getBoundingClientRect(), win = el.ownerDocument.defaultView, dir = it.direction, align = it.align, x, y;
    if (bm.groups[it.group].layout == 'h') {
        if (dir == '') dir = r.bottom + h > win.innerHeight && r.top >= h ? 'u' : 'd';
        y = dir == 'u' ? r.top - h : r.bottom;
        x = align == 'c' ? r.left + (r.width - w) / 2 : align == 'r' ? r.right - w : r.left;
    } else {
        if (dir == '') dir = r.right + w > win.innerWidth && r.left >= w ? 'l' : 'r';
        x = dir == 'l' ? r.left - w : r.right;
        y = align == 'm' ? r.top + (r.height - h) / 2 : align == 'b' ? r.bottom - h : r.top;
    }
    return { x: x + win.pageXOffset + it.offsetX, y: y + win.pageYOffset + it.offsetY };
}

// Moves an absolutely positioned element to page coordinates, from its containing block.
function bmPlace(d, x, y) {
    var win = d.ownerDocument.defaultView, ox = 0, oy = 0;
    for (var p = d.parentNode; p && p.nodeType == 1; p = p.parentNode) {
        if (win.getComputedStyle(p, null).position != 'static') {
            var r = p.getBoundingClientRect();
            ox = r.left + win.pageXOffset + p.clientLeft - p.scrollLeft;
            oy = r.top + win.pageYOffset + p.clientTop - p.scrollTop;
            break;
        }
    }
    d.style.left = Math.round(x - ox) + 'px';
    d.style.top = Math.round(y - oy) + 'px';
}

// A frame beneath an open submenu, which covers windowed controls such as select boxes.
function bmOverlay(doc, d) {
    var frame = doc.getElementById(d.id + 'F');
    if (!frame) {
        frame = doc.createElement('iframe');
        frame.id = d.id + 'F';
        frame.src = 'about:blank';
        frame.frameBorder = '0';
        frame.style.position = 'absolute';
        frame.style.zIndex = '999';
        d.parentNode.insertBefore(frame, d);
    }
    frame.style.left = d.style.left;
    frame.style.top = d.style.top;
    frame.style.width = d.offsetWidth + 'px';
    frame.style.height = d.offsetHeight + 'px';
    frame.style.display = 'block';
}

// Lays an open scrolling group out as begin arrow, pane and end arrow, with its content at the start.
function bmLayoutScroll(g, doc, d) {
    var pane = doc.getElementById(g.pane), scroller = doc.getElementById(g.scroller);
    var begin = doc.getElementById(g.begin), end = doc.getElementById(g.end), content = scroller.firstChild;
    var v = g.layout == 'v', across = v ? content.offsetWidth : content.offsetHeight;
    g.length = v ? content.offsetHeight : content.offsetWidth;
    g.size = parseInt(v ? pane.style.height : pane.style.width, 10) || g.length;
    g.last = -Math.max(0, g.length - g.size);
    g.pos = 0;
    scroller.style.left = scroller.style.top = '0px';
    pane.style.overflow = 'hidden';
    var a = v ? begin.offsetHeight : begin.offsetWidth, b = v ? end.offsetHeight : end.offsetWidth;
    var sizes = [[begin, 0, a], [pane, a, g.size], [end, a + g.size, b], [d, 0, a + g.size + b]];
    for (var i = 0; i < sizes.length; i++) {
        var s = sizes[i][0].style;
        if (sizes[i][0] != d) {
            s.left = (v ? 0 : sizes[i][1]) + 'px';
            s.top = (v ? sizes[i][1] : 0) + 'px';
        }
        s.width = (v ? across : sizes[i][2]) + 'px';
        s.height = (v ? sizes[i][2] : across) + 'px';
    }
    bmArrows(g, doc, null);
}

// Each arrow shows its disabled image and class at its end of the content, else its own (or over) class.
function bmArrows(g, doc, overArrow) {
    bmArrow(g, doc, g.begin, g.beginImageId, g.beginImage, g.beginImageDisabled, g.pos >= 0, overArrow);
    bmArrow(g, doc, g.end, g.endImageId, g.endImage, g.endImageDisabled, g.pos <= g.last, overArrow);
}

function bmArrow(g, doc, arrowId, imageId, image, imageDisabled, disabled, overArrow) {
    doc.getElementById(arrowId).className = disabled ? g.arrowDisabled : arrowId == overArrow ? g.arrowOver : g.arrowCss;
    doc.getElementById(imageId).src = disabled ? imageDisabled : image;
}
