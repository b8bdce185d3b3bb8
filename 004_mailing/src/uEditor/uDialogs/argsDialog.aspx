<%@ Page Language="vb" AutoEventWireup="false" %>
<html>
<head><title>insert table</title>
<script type="text/javascript">
// The editor opens this page with showModalDialog: dialogArguments holds NumRows, NumCols,
// TableAttrs, CellAttrs and Caption; returnValue hands the edited values back (null = cancel).
function val(a, k, d) { return (a && a[k] != null && a[k] != "") ? a[k] : d; }
function load() {
  var a = window.dialogArguments;
  var f = document.forms[0];
  f.NumRows.value = val(a, "NumRows", "2");
  f.NumCols.value = val(a, "NumCols", "2");
  f.TableAttrs.value = val(a, "TableAttrs", "border=\"1\" cellpadding=\"2\" cellspacing=\"0\" width=\"100%\"");
  f.CellAttrs.value = val(a, "CellAttrs", "");
  f.Caption.value = val(a, "Caption", "");
}
function ok() {
  var f = document.forms[0];
  var arr = new Array();
  arr["NumRows"] = f.NumRows.value;
  arr["NumCols"] = f.NumCols.value;
  arr["TableAttrs"] = f.TableAttrs.value;
  arr["CellAttrs"] = f.CellAttrs.value;
  arr["Caption"] = f.Caption.value;
  window.returnValue = arr;
  window.close();
}
function cancel() { window.returnValue = null; window.close(); }
</script>
</head>
<body onload="load()" style="font-family:Verdana; font-size:10pt; background-color:#d3d3d3">
<form onsubmit="ok(); return false;">
<table cellpadding="2" cellspacing="0" border="0">
  <tr><td>rows</td><td><input name="NumRows" size="4"></td></tr>
  <tr><td>columns</td><td><input name="NumCols" size="4"></td></tr>
  <tr><td>table attributes</td><td><input name="TableAttrs" size="24"></td></tr>
  <tr><td>cell attributes</td><td><input name="CellAttrs" size="24"></td></tr>
  <tr><td>caption</td><td><input name="Caption" size="24"></td></tr>
  <tr><td colspan="2" align="right"><input type="submit" value="OK"> <input type="button" value="Cancel" onclick="cancel()"></td></tr>
</table>
</form>
</body>
</html>
