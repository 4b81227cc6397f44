// Date field of the admin ad pages: setday(Input) asks for the date (yyyy-mm-dd) and puts it in the field
function setday(T) {
    var D = prompt('yyyy-mm-dd', T.value);
    if (D != null) T.value = D;
}
