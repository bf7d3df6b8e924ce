// Client side of the AJAX redirects in Global.asax.vb (PreSendRequestHeaders): a redirect answered to an
// AJAX request arrives as 200 with the target in NEW_LOCATION, which the page then follows itself.
function auroraLoad(method, url, body, target) {
    var request = new XMLHttpRequest();
    request.open(method, url, true);
    request.setRequestHeader("X-Requested-With", "XMLHttpRequest");
    if (body !== null) request.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
    request.onload = function () {
        var newLocation = request.getResponseHeader("NEW_LOCATION");
        if (newLocation) { window.location = newLocation; return; }
        if (target) target.innerHTML = request.responseText;
    };
    request.send(body);
}

// Reloads a status part every few seconds (the page's refresh timer; 0 = never) by posting its form
// as AJAX; the status actions answer an AJAX post with the partial view.
function auroraRefresh(formId, targetId, seconds) {
    if (!(seconds > 0)) return;
    setInterval(function () {
        var form = document.getElementById(formId);
        auroraLoad("POST", form.action, new URLSearchParams(new FormData(form)).toString(), document.getElementById(targetId));
    }, seconds * 1000);
}
