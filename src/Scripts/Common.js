// Shows a message of the page to the user, under its title (Error, Info).
function ShowError(title, message) {
    alert(title + ': ' + message);
}
