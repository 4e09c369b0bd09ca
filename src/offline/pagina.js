// What the offline pages share: the functions that QuaroTia calls on them.
// The database folder, set up (when the program started offline) before the page reads the databases.
window.external.initQuaroTiaSetup();
function showAlert(msg) { alert(msg); }
function ErrorAlert(msg) { alert(msg); }
function BackToHome() { location.href = "start.html"; }
function rigaTabella(row) {
    var r = JSON.parse(row), tr = document.createElement("tr");
    for (var k in r) { if (k.trim() != "") { var td = document.createElement("td"); td.textContent = r[k]; tr.appendChild(td); } }
    document.getElementById("tabella").appendChild(tr);
}
function AttivaTabella() { document.getElementById("tabella").style.display = ""; }
function param(name) { var m = new RegExp("[?&]" + name + "=([^&]*)").exec(location.search); return m ? decodeURIComponent(m[1]) : ""; }
