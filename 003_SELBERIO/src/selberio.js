// Browser functions that the pages' code writes calls to.

// addproperties.aspx: copies the item chosen in a COMBOBOX property's list into its text field.
function ComboChange(name) {
  var list = document.getElementById('inp_' + name + 'lst');
  document.getElementById('inp_' + name).value = list.options[list.selectedIndex].text;
}
