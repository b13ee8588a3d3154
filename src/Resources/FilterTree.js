// Checking a node's box gives its loaded child nodes the same state, as CreateTreeNodes does
// for children loaded later. FilterTree.ToTable hooks it to the tree.
function FilterTreeClick(evt) {
    var box = evt.target || evt.srcElement;
    if (box.tagName != "INPUT" || box.type != "checkbox") return;
    // Microsoft's TreeView: ...nCheckBox and ...nNodes; Mono's: name ..._cs_n and id ..._n.
    var nodes = box.id ? document.getElementById(box.id.replace(/CheckBox$/, "Nodes")) : document.getElementById(box.name.replace(/_cs_/, "_"));
    if (nodes == null) return;
    var boxes = nodes.getElementsByTagName("input");
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i].type == "checkbox") boxes[i].checked = box.checked;
    }
}
