// The process designer (ProcessDesigner.ascx, on WFAdmin/WFWorkflow/ProcessoDesign.aspx?AREAID=..&Id=..): draws the
// process's nodes and links; adds, links, moves, removes, saves and activates them through the designer's services
// (LorvavexServices: Modules, CurrentUser, Process, LockProcess, UnlockProcess, Node, Link, RemoveNode, RemoveLink),
// and opens a node's settings page (as api/lorvavex/procs/{id}/nodes gives it). Its texts are the designer's strings
// (Lorvavex.translations). A settings dialog that closes calls Lorvavex.refresh through CloseAndRefresh (wf-admin.js).
(function (L) {
    var START = '36d24f1d-15de-47f8-9300-f85057d28737', END = 'ea6fdb27-e80f-47b0-be22-c9d8036d8764', STEP = 'ca4f303d-f89e-4b92-9d4b-d8071358c57f';
    var t = L.translations || {}, code = param('Id'), process = null, modules = [], nodes = [], settings = {}, editable = false, selected = {};

    function param(name) { var m = new RegExp('[?&]' + name + '=([^&#]*)', 'i').exec(location.search); return m ? decodeURIComponent(m[1]) : ''; }
    function $(id) { return document.getElementById(id); }
    function text(key) { return t[key] || key; }
    function say(message) { $('wfdStatus').innerHTML = message; }

    function send(method, url, data, done) {
        var x = new XMLHttpRequest();
        x.open(method, url, true);
        x.setRequestHeader('Content-Type', 'application/json');
        x.onload = function () { var r = null; try { r = JSON.parse(x.responseText); } catch (e) { } if (done) done(x.status == 200 ? r : null); };
        x.send(data === undefined ? null : JSON.stringify(data));
    }
    // GET without data, else POST of the data as JSON
    function service(path, data, done) { send(data === undefined ? 'GET' : 'POST', L.services + path, data, done); }
    function processPath(action) { return action + '/' + encodeURIComponent(code); }

    function moduleOf(guid) {
        guid = (guid || '').toLowerCase();
        for (var i = 0; i < modules.length; i++) if ((modules[i].Guid || '').toLowerCase() == guid) return modules[i];
        return null;
    }
    function ports(node, input) { return (node.Ports || []).filter(function (p) { return p.IsInputPort == input; }); }
    function nodeOfPort(portId) {
        for (var i = 0; i < nodes.length; i++) if ((nodes[i].Ports || []).some(function (p) { return p.Id == portId; })) return nodes[i];
        return null;
    }
    function links() {
        var all = [];
        nodes.forEach(function (n) { ports(n, false).forEach(function (p) { (p.Links || []).forEach(function (l) { all.push(l); }); }); });
        return all;
    }
    function option(select, value, label) { var o = document.createElement('option'); o.value = value; o.text = label; select.appendChild(o); }

    // the tools a user may use: all while he holds the process; adding and linking once the process is saved
    function tools() {
        $('wfdSave').disabled = !editable;
        ['wfdAdd', 'wfdLink', 'wfdRemove'].forEach(function (id) { $(id).disabled = !editable || !code; });
        $('wfdActivate').disabled = !editable || !code;
    }

    function fillPorts(select, input) {
        select.innerHTML = '';
        option(select, '', text('choosePort'));
        nodes.forEach(function (n) {
            var list = ports(n, input);
            list.forEach(function (p) { option(select, p.Id, n.Title + (list.length > 1 ? ' / ' + p.Title : '')); });
        });
    }

    function showSelection() {
        var n = 0, l = 0;
        for (var k in selected) if (selected[k]) { if (k.charAt(0) == 'n') n++; else l++; }
        say(n + ' ' + text('nodesSelected') + ', ' + l + ' ' + text('linksSelected'));
    }
    function toggle(key) { selected[key] = !selected[key]; draw(); showSelection(); }

    function draw() {
        var drawing = $('wfdDrawing'), lines = $('wfdLines'), list = $('wfdLinkList');
        $('wfdName').value = process.Name || '';
        Array.prototype.slice.call(drawing.querySelectorAll('.designer-node')).forEach(function (d) { drawing.removeChild(d); });
        nodes.forEach(function (n) {
            var d = document.createElement('div'), m = moduleOf(n.ModuleGuid), s = settings[n.Identifier];
            d.className = 'designer-node' + (selected['n' + n.Id] ? ' selected' : '') + (n.IsConfigured ? '' : ' not-configured');
            d.style.cssText = 'position:absolute;left:' + n.X + 'px;top:' + n.Y + 'px;min-width:100px;padding:4px;background:#fff;cursor:move;border:' +
                (selected['n' + n.Id] ? '2px solid #06c' : n.IsConfigured ? '1px solid #555' : '1px dashed #c00');
            d.title = (m ? m.Title : '') + (n.IsConfigured ? '' : ' - ' + text('nodeNotConfigured'));
            d.appendChild(document.createTextNode(n.Title));
            if (s && s.markers) {
                var marker = document.createElement('a');
                marker.href = '#'; marker.innerHTML = ' &#9873;';
                marker.onclick = function () { open(s.markers); return false; };
                d.appendChild(marker);
            }
            d.onmousedown = drag(n, d, s);
            drawing.appendChild(d);
        });
        lines.innerHTML = '';
        list.innerHTML = '';
        links().forEach(function (l) {
            var a = nodeOfPort(l.OriginPortId), b = nodeOfPort(l.DestinationPortId);
            if (!a || !b) return;
            var line = document.createElementNS('http://www.w3.org/2000/svg', 'line');
            line.setAttribute('x1', a.X + 50); line.setAttribute('y1', a.Y + 12);
            line.setAttribute('x2', b.X + 50); line.setAttribute('y2', b.Y + 12);
            line.setAttribute('stroke', selected['l' + l.Id] ? '#06c' : '#555');
            lines.appendChild(line);
            var item = document.createElement('li'), box = document.createElement('input');
            box.type = 'checkbox'; box.checked = !!selected['l' + l.Id];
            box.onchange = function () { toggle('l' + l.Id); };
            item.appendChild(box);
            item.appendChild(document.createTextNode(' ' + a.Title + ' \u2192 ' + b.Title + (l.Title ? ' (' + l.Title + ')' : '')));
            list.appendChild(item);
        });
        fillPorts($('wfdFrom'), false);
        fillPorts($('wfdTo'), true);
    }

    // a node is moved by dragging it (then saved), selected by a click, and its settings page opened by a double click (the
    // second click: the first one's redraw leaves the browser no node to send a dblclick to)
    function drag(n, d, s) {
        return function (e) {
            var x = e.clientX, y = e.clientY, moved = false;
            document.onmousemove = function (m) { moved = true; d.style.left = (n.X + m.clientX - x) + 'px'; d.style.top = (n.Y + m.clientY - y) + 'px'; };
            document.onmouseup = function (u) {
                document.onmousemove = document.onmouseup = null;
                if (!moved) return u.detail > 1 && s && s.configuration ? open(s.configuration) : toggle('n' + n.Id);
                if (!editable) return draw();
                n.X = Math.max(0, n.X + u.clientX - x);
                n.Y = Math.max(0, n.Y + u.clientY - y);
                saveNode(n);
            };
            return false;
        };
    }

    // a settings page (of the node, or of its markers) in a dialog of the page
    function open(page) {
        if (!page.url) return;
        if (window.radopen) radopen(page.url, 'ConfigWindow').setSize(page.width, page.height);
        else window.open(page.url, 'ConfigWindow', 'resizable=1,width=' + page.width + ',height=' + page.height);
    }

    function load(done) {
        service(processPath('Process'), undefined, function (p) {
            if (!p) return say(text('errorAcquiringProcess'));
            process = p;
            nodes = p.Items || [];
            send('GET', L.api + 'procs/' + encodeURIComponent(code) + '/nodes', undefined, function (list) {
                settings = {};
                (list || []).forEach(function (n) { settings[n.identifier] = n; });
                draw();
                if (done) done(p);
            });
        });
    }
    L.refresh = function () { load(); };

    // the node as the service stores it (without what it reads back only)
    function stored(n) {
        return {
            Id: n.Id, ModuleGuid: n.ModuleGuid, Title: n.Title, X: n.X, Y: n.Y, Description: n.Description, Identifier: n.Identifier, Scope: n.Scope,
            HideInGPS: n.HideInGPS, IsConfigured: n.IsConfigured, HasMarker: n.HasMarker,
            Ports: (n.Ports || []).map(function (p) { return { Id: p.Id, Title: p.Title, IsInputPort: p.IsInputPort, MaxLinks: p.MaxLinks, Identifier: p.Identifier }; })
        };
    }
    function saveNode(n) {
        service(processPath('Node'), stored(n), function (saved) {
            if (!saved) say(text('unableBlockProcess'));
            load();
        });
    }

    function add() {
        var m = moduleOf($('wfdModule').value);
        if (!m) return alert(text('chooseActivity'));
        var guid = m.Guid.toLowerCase(), p = [];
        if (guid != START) p.push({ IsInputPort: true, Title: 'in' });
        // a module with exits (OutputPortType) has an output port for each exit, which the service makes
        if (guid != END && !m.OutputPortType) p.push({ IsInputPort: false, Title: 'out' });
        saveNode({ ModuleGuid: m.Guid, Title: $('wfdTitle').value || m.Title, X: 30 + 160 * (nodes.length % 6), Y: 30 + 100 * Math.floor(nodes.length / 6), Ports: p });
        $('wfdTitle').value = '';
    }

    function link() {
        var from = $('wfdFrom').value, to = $('wfdTo').value;
        if (!from || !to) return alert(text('choosePort'));
        service(processPath('Link'), { OriginPortId: +from, DestinationPortId: +to, Title: $('wfdLinkTitle').value }, function (l) {
            if (!l || !l.Id) say(text('unableBlockProcess'));
            $('wfdLinkTitle').value = '';
            load();
        });
    }

    // the selected links, then the selected nodes (with their own links)
    function remove() {
        var keys = Object.keys(selected).filter(function (k) { return selected[k]; }).sort();
        if (!keys.length || !confirm(text('askRemoveSelected'))) return;
        (function next() {
            var k = keys.shift();
            if (!k) { selected = {}; return load(); }
            if (k.charAt(0) == 'l') service(processPath('RemoveLink'), { id: +k.substring(1) }, next);
            else service('RemoveNode/' + k.substring(1), {}, next);
        })();
    }

    function save(activate) {
        var name = $('wfdName').value.replace(/^\s+|\s+$/g, '');
        if (!name) return alert(text('processNameMandatory'));
        var p = {};
        for (var k in process) if (['Items', 'Priorities', 'DateCreated', 'DateChanged'].indexOf(k) < 0) p[k] = process[k];
        p.Name = name;
        p.IsActiveButtonClick = !!activate;
        if (activate) {
            if (!nodes.length) return alert(text('processWithoutNodesNotAllowed'));
            if (!p.IsActive && !nodes.some(function (n) { return (n.ModuleGuid || '').toLowerCase() == STEP; })) return alert(text('needStepToActivate'));
            if (!confirm(text('processActivationMessage'))) return;
            p.IsActive = !p.IsActive;
        }
        service('Process', p, function (saved) {
            if (!saved) return say(text('unableBlockProcess'));
            if (!code && window.history.replaceState) history.replaceState(null, '', '?AREAID=' + encodeURIComponent(param('AREAID')) + '&Id=' + encodeURIComponent(saved.Id));
            code = saved.Id;
            tools();
            if (window.opener && window.opener.refreshGrid) window.opener.refreshGrid();
            load(function (loaded) { say(text('processUpdated') + ' - ' + text(loaded.IsActive ? 'activated' : 'deactivated')); });
        });
    }

    function start() {
        // the theme's script bundle (/theme/scripts) brings this file to every page: it starts where the designer stands
        if (!$('wfdAdd')) return;
        $('wfdAdd').textContent = text('addActivity');
        $('wfdLink').textContent = text('links');
        $('wfdSave').onclick = function () { save(false); };
        $('wfdActivate').onclick = function () { save(true); };
        $('wfdAdd').onclick = add;
        $('wfdLink').onclick = link;
        $('wfdRemove').onclick = remove;
        tools();
        service('Modules', undefined, function (list) {
            if (!list) return say(text('errorLoadingModules'));
            modules = list.filter(function (m) { return m.IsNode; });
            var select = $('wfdModule');
            option(select, '', text('chooseActivity'));
            modules.forEach(function (m) { option(select, m.Guid, m.Title); });
            if (!code) {
                process = { Name: '', AreaId: param('AREAID'), IsActive: false };
                editable = true;
                tools();
                return draw();
            }
            service('CurrentUser', undefined, function (me) {
                service(processPath('LockProcess'), {}, function (lock) {
                    load(function (p) {
                        editable = !!(lock && lock.status) || (p.IsEditing && p.Editor && me && p.Editor.Id == me.Id);
                        tools();
                        say(text('status') + ': ' + text(p.IsActive ? 'activated' : 'deactivated') + (p.IsActive ? '' : ' - ' + L.inactiveMessage));
                        if (!editable) alert(text('unableBlockProcess'));
                    });
                });
            });
        });
        // the process is let go when its editor leaves the page
        window.addEventListener('pagehide', function () {
            if (!code || !editable) return;
            var url = L.services + processPath('UnlockProcess');
            if (navigator.sendBeacon) navigator.sendBeacon(url);
            else { var x = new XMLHttpRequest(); x.open('POST', url, false); x.send(); }
        });
    }

    if (document.readyState == 'loading') document.addEventListener('DOMContentLoaded', start); else start();
})(window.Lorvavex = window.Lorvavex || {});
