// Checking a node's box gives its loaded child nodes the same state, as CreateTreeNodes does
// for children loaded later. FilterTree.ToTable hooks it to the tree.
function FilterTreeClick(evt) {
    var box = evt.target || evt.srcElement;
    if (box.tagName != "INPUT" || box.type != "checkbox") return;
    var nodes = document.getElementById(box.id.replace(/CheckBox$/, "Nodes"));
    if (nodes == null) return;
    var boxes = nodes.getElementsByTagName("input");
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i].type == "checkbox") boxes[i].checked = box.checked;
    }
}
