// The tree frame's functions, shared by the desk's tree pages. A node's elements are named by its
// ID: nodeTxt_ (name), togImg_ (+/-), nodeImg_ (icon with imgC/imgE), sub_ (child nodes). The
// children come from the section's tree-data page (PageName), loaded into the 'treedata' frame; it
// writes them into sub_<id> and calls these functions back.
var ExpandedNodes = {};

// Shows the node's sub_ element with the loading text and asks the tree-data page for its children
function LoadNode(id, query) {
    var sub = document.getElementById('sub_' + id);
    var tog = document.getElementById('togImg_' + id);
    var img = document.getElementById('nodeImg_' + id);
    ExpandedNodes[id] = true;
    sub.innerHTML = LoadingText;
    sub.style.display = '';
    if (tog) tog.setAttribute('src', tog.getAttribute('src').replace('plus.gif', 'minus.gif'));
    if (img) img.setAttribute('src', img.getAttribute('imgE'));
    parent.frames['treedata'].location.href = PageName + '?' + query + '&sample=' + encodeURIComponent(tog ? tog.getAttribute('sample') : '') + (window.MaxNodeCount ? '&maxnodecount=' + MaxNodeCount : '');
}

// Expands a collapsed node (loading its children), collapses an expanded one
function ExpandNode(id, value) {
    if (ExpandedNodes[id]) {
        var tog = document.getElementById('togImg_' + id);
        var img = document.getElementById('nodeImg_' + id);
        ExpandedNodes[id] = false;
        document.getElementById('sub_' + id).style.display = 'none';
        if (tog) tog.setAttribute('src', tog.getAttribute('src').replace('minus.gif', 'plus.gif'));
        if (img) img.setAttribute('src', img.getAttribute('imgC'));
        return;
    }
    LoadNode(id, 'action=expandnode&nodeid=' + encodeURIComponent(id) + '&value=' + encodeURIComponent(value));
}

// Expands the node 'target' on the way to the node 'find'; the tree-data page goes on to the next one
function FindNode(find, target) {
    LoadNode(target, 'action=findnode&nodeid=' + encodeURIComponent(target) + '&value=' + encodeURIComponent(target) + '&findidpath=' + encodeURIComponent(find));
}

// Marks the node as selected (its name in bold) and keeps its ID in the tree's selectedNode_ field
function SelectNode(id) {
    var selected = document.getElementById('selectedNode_' + TreeID);
    var txt = document.getElementById('nodeTxt_' + selected.value);
    if (txt) txt.style.fontWeight = '';
    txt = document.getElementById('nodeTxt_' + id);
    if (txt) txt.style.fontWeight = 'bold';
    selected.value = id;
}

// Loads the selected node's children again (after a delete, copy or move); none selected, the root's
function ReloadSelectedNode() {
    var id = document.getElementById('selectedNode_' + TreeID).value || '/';
    if (document.getElementById('sub_' + id)) {
        ExpandedNodes[id] = false;
        ExpandNode(id, id);
    }
}
