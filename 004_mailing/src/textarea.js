// Mono writes the indentation of a server table row (one tab) before the text of a text area in it;
// take it off again so that the text goes back as it came.
function dropIndent(ids) {
  for (var i = 0; i < ids.length; i++) {
    var t = document.getElementById(ids[i]);
    if (t && t.tagName == 'TEXTAREA' && t.value.charAt(0) == '\t') t.value = t.value.substring(1);
  }
}
