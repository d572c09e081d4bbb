// Browser functions that the pages' code writes calls to.

// addproperties.aspx: copies the item chosen in a COMBOBOX property's list into its text field.
function ComboChange(name) {
  var list = document.getElementById('inp_' + name + 'lst');
  document.getElementById('inp_' + name).value = list.options[list.selectedIndex].text;
}

// Text for HTML.
function esc(s) {
  return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;');
}

// Up.aspx: the tool bar. skin 1 is the trial edition, 2 the personal edition.
function drawupwin(title, width, unused, color, skin) {
  var links = [['Upload.aspx', 'Upload', 'list'], ['findfile.aspx', 'Find', 'list'], ['Themes.aspx', 'Settings', 'list'],
    ['Folders.aspx', 'Folders', 'list'], ['adminpanel.aspx', 'Administration', '_top'], ['logoff.aspx', 'Log off', '_top']];
  var html = '<table width="' + width + '" bgcolor="' + color + '"><tr><td>' + title + '</td>';
  for (var i = 0; i < links.length; i++)
    html += '<td><a href="' + links[i][0] + '" target="' + links[i][2] + '">' + links[i][1] + '</a></td>';
  if (skin == 1) html += '<td>Trial version</td>';
  if (skin == 2) html += '<td>Personal edition</td>';
  document.write(html + '</tr></table>');
}

// tree.aspx: another root of the user; a click logs in to it again (Default.aspx?goto=index).
function DrawRoot(name, index, missing) {
  document.write('<div><a href="Default.aspx?goto=' + index + '" target="_top">' + esc(name) + '</a>' + (missing ? ' (not found)' : '') + '</div>');
}

// tree.aspx / UpdateTree.aspx: the folder tree. A node's folderpath is its path below the root.
function dNode(o) {
  this.id = String(o.id); this.caption = o.caption; this.folderpath = o.folderpath; this.haschild = o.haschild;
  this.pid = '-1'; this._io = false;
}
dNode.prototype.alter = function (o) { for (var k in o) this[k] = o[k]; };
dNode.prototype.open = function () { this._io = true; };
dNode.prototype._refresh = function () { tree.draw(); };

function dTree() { this._aNodes = []; }
dTree.prototype.add = function (node, pid) {
  node.pid = String(pid);
  if (node.folderpath == null) {
    var p = this._aNodes[this._searchNode(pid)];
    node.folderpath = (p.folderpath == '' ? '' : p.folderpath + '\\') + node.caption;
  }
  this._aNodes.push(node);
};
dTree.prototype._searchNode = function (id) {
  for (var i = 0; i < this._aNodes.length; i++) if (this._aNodes[i].id == String(id)) return i;
  return -1;
};
dTree.prototype.emptyChild = function (id) {
  var kids = [], i;
  for (i = 0; i < this._aNodes.length; i++) if (this._aNodes[i].pid == String(id)) kids.push(this._aNodes[i].id);
  for (i = 0; i < kids.length; i++) { this.emptyChild(kids[i]); this._aNodes.splice(this._searchNode(kids[i]), 1); }
};
dTree.prototype._html = function (pid, indent) {
  var html = '';
  for (var i = 0; i < this._aNodes.length; i++) {
    var n = this._aNodes[i];
    if (n.pid != pid) continue;
    html += '<div>' + indent + (n.haschild ? '<a href="javascript:tree.toggle(\'' + n.id + '\')">' + (n._io ? '-' : '+') + '</a> ' : '&nbsp; ')
      + '<a href="javascript:tree.show(\'' + n.id + '\')">' + esc(n.caption) + '</a></div>';
    if (n._io) html += this._html(n.id, indent + '&nbsp;&nbsp;&nbsp;');
  }
  return html;
};
dTree.prototype.draw = function () {
  if (!document.getElementById('dtree')) document.write('<div id="dtree"></div>');
  document.getElementById('dtree').innerHTML = this._html('-1', '');
};
// Opening a node asks UpdateTree.aspx (in the hidden frame) for its sub-folders.
dTree.prototype.toggle = function (id) {
  var n = this._aNodes[this._searchNode(id)];
  n._io = !n._io;
  this.draw();
  if (n._io) parent.frames['hidden'].location = 'UpdateTree.aspx?nodeid=' + n.id + '&folderpath=' + encodeURIComponent(n.folderpath);
};
// Shows a folder in the list: goto.aspx takes the root's name and the path below it.
dTree.prototype.show = function (id) {
  var f = document.createElement('form');
  f.method = 'post'; f.action = 'goto.aspx'; f.target = 'list';
  var i = document.createElement('input');
  i.type = 'hidden'; i.name = 'fullpath';
  i.value = this._aNodes[this._searchNode(0)].caption + this._aNodes[this._searchNode(id)].folderpath;
  f.appendChild(i); document.body.appendChild(f); f.submit();
};
var tree = new dTree();
var lastid = 1;

// Drops the children of node whose names are not in names.
function RemoveNotExistedNodes(node, names) {
  var gone = [], a = tree._aNodes, i, j;
  for (i = 0; i < a.length; i++)
    if (a[i].pid == node.id) {
      for (j = 0; j < names.length && names[j] != a[i].caption; j++);
      if (j == names.length) gone.push(a[i].id);
    }
  for (i = 0; i < gone.length; i++) { tree.emptyChild(gone[i]); a.splice(tree._searchNode(gone[i]), 1); }
}

// pairs: name, haschild, name, haschild, ... Adds the children not there yet; returns the next free id.
function UpdateNodes(node, pairs) {
  for (var i = 0; i < pairs.length; i += 2) {
    var c = null, a = tree._aNodes;
    for (var j = 0; j < a.length; j++) if (a[j].pid == node.id && a[j].caption == pairs[i]) c = a[j];
    if (c) c.haschild = pairs[i + 1];
    else tree.add(new dNode({ id: lastid++, caption: pairs[i], haschild: pairs[i + 1] }), node.id);
  }
  return lastid;
}

// findfile.aspx: one file found (folder as the user sees it, ending in a backslash).
function afs(folder, name) {
  document.write('<div><a href="getfile.aspx?fullpath=' + encodeURIComponent(folder + name) + '">' + esc(folder + name) + '</a></div>');
}

// ProgressBar.aspx: the upload's bar (halfPercent of 50 steps) and its sizes, as HTML.
function drawprogressinfo(halfPercent, minutes, seconds, doneKB, totalKB, KBps) {
  return '<div style="width:200px;border:1px solid #000"><div style="width:' + Math.round(halfPercent * 4) + 'px;height:12px;background:#36c"></div></div>'
    + '<div>' + doneKB + ' KB of ' + totalKB + ' KB, ' + KBps + ' KB/s, ' + minutes + ' min ' + seconds + ' s left</div>';
}
