// Keeps a text area within its maximum length and shows, in the counter beside it, how many characters are left.
function textCounter(field, counter, maxLength) {
    if (field.value.length > maxLength) field.value = field.value.substring(0, maxLength);
    if (counter) counter.innerHTML = maxLength - field.value.length;
}
