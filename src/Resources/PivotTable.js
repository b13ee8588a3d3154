// Keeps the scroll position of the data panel across postbacks: Display writes the calls.
function WriteScrollStatus(panel, leftField, topField) {
    leftField.value = panel.scrollLeft;
    topField.value = panel.scrollTop;
}

function SetScrollStatus(panelId, leftField, topField) {
    var panel = document.getElementById(panelId);
    if (panel == null) return;
    panel.scrollLeft = parseInt(leftField.value, 10) || 0;
    panel.scrollTop = parseInt(topField.value, 10) || 0;
}
