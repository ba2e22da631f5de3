<%@ Page Language="C#" AutoEventWireup="false" Inherits="DbAdmin.DbAdminTree" %>
<html>
<head><title>Databases</title>
<link rel="stylesheet" href="../styles.css">
<script src="dbadmin.js"></script>
<script>
var sDbName = "<%= sDbName %>";

function ConnectionId() { return document.form1.selConnectionId.value; }

function DbQuery(i) {
    return "connectionId=" + encodeURIComponent(ConnectionId()) + "&db=" + encodeURIComponent(Text("divDbNode" + i));
}

function Open(sUrl) { parent.main.location = sUrl; }

// Shows or hides a div and sets its +/- image; true when it is now shown.
function Toggle(sDivId, sImgId) {
    var oDiv = document.getElementById(sDivId);
    var bShow = oDiv.style.display == "none";
    oDiv.style.display = bShow ? "" : "none";
    document.getElementById(sImgId).src = "../images/" + (bShow ? "minus" : "plus") + ".gif";
    return bShow;
}

function Fetch(sUrl, fnDone) {
    var x = new XMLHttpRequest();
    x.open("GET", sUrl, true);
    x.onreadystatechange = function () { if (x.readyState == 4) fnDone(x); };
    x.send(null);
}

function FetchInto(sUrl, sDivId) {
    var oDiv = document.getElementById(sDivId);
    oDiv.innerHTML = "Loading...";
    Fetch(sUrl, function (x) { oDiv.innerHTML = x.responseText; });
}

function ExpandDbsFolder() { Toggle("divDbs", "imgDbs"); }
function SelectDatabases() { Open("viewDatabases.aspx?connectionId=" + encodeURIComponent(ConnectionId())); }
function ExpandDB(i) { Toggle("divDB" + i, "imgDB" + i); }
function SelectDB(i) { Open("viewDB.aspx?" + DbQuery(i)); }

function ExpandDbFolder(i, iType) {
    if (Toggle("divDbFolder" + i + "_" + iType, "imgDbFolder" + i + "_" + iType)) {
        FetchInto("analyzertree.aspx?type=" + iType + "&id=" + i + "&" + DbQuery(i), "divDbFolder" + i + "_" + iType);
    }
}

function SelectDBFolder(i, iType) {
    var aPages = ["", "viewTables", "viewViews", "viewSPs", "viewFunctions", "viewTriggers", "viewUsers", "viewRoles", "viewSessions", "viewIndexUsage"];
    Open(aPages[iType] + ".aspx?" + DbQuery(i));
}

function ExpandLogins() {
    if (Toggle("divLogins", "imgLogins")) {
        FetchInto("analyzertree.aspx?type=logins&connectionId=" + encodeURIComponent(ConnectionId()), "divLogins");
    }
}
function SelectLogins() { Open("viewLogins.aspx?connectionId=" + encodeURIComponent(ConnectionId())); }

// Column XML of a table: one line per column, key and auto-increment flags shown after the type.
function ExpandTable(i, j) {
    var oRow = document.getElementById("trCols" + i + "_" + j);
    if (!Toggle("trCols" + i + "_" + j, "imgExp" + i + "_" + j)) return;
    var oCell = document.getElementById("tdCols" + i + "_" + j);
    oCell.innerHTML = "Loading...";
    Fetch("analyzertree.aspx?table=" + encodeURIComponent(Text("tdTbl" + i + "_" + j)) + "&" + DbQuery(i), function (x) {
        if (!x.responseXML || !x.responseXML.documentElement) { oCell.innerText = x.responseText; return; }
        var aCols = x.responseXML.getElementsByTagName("column");
        var sHtml = "";
        for (var k = 0; k < aCols.length; k++) {
            var v = function (s) { var o = aCols[k].getElementsByTagName(s)[0]; return o ? o.textContent : ""; };
            var sInfo = v("Type") + "(" + v("ColumnSize") + ")" + (v("IsKey") == "1" ? ", key" : "") +
                (v("IsAutoIncrement") == "1" ? ", auto" : "") + (v("AllowDBNull") == "1" ? ", null" : ", not null");
            sHtml += "<div nowrap>" + v("Name").replace(/&/g, "&amp;").replace(/</g, "&lt;") + " <i>" + sInfo + "</i></div>";
        }
        oCell.innerHTML = sHtml;
    });
}

function SelectItem(sPage, sCellId, i, sKey) {
    Open(sPage + "?" + DbQuery(i) + "&" + sKey + "=" + encodeURIComponent(Text(sCellId)));
}
function SelectTable(i, j) { SelectItem("viewTable.aspx", "tdTbl" + i + "_" + j, i, "table"); }
function SelectView(i, j) { SelectItem("viewView.aspx", "tdView" + i + "_" + j, i, "view"); }
function SelectSp(i, j) { SelectItem("viewProcedure.aspx", "tdSp" + i + "_" + j, i, "sp"); }
function SelectFunction(i, j) { SelectItem("viewProcedure.aspx", "tdFn" + i + "_" + j, i, "type=f&sp"); }
function SelectTrigger(i, j) { SelectItem("viewProcedure.aspx", "tdTr" + i + "_" + j, i, "type=t&sp"); }
function SelectUser(i, j) { SelectItem("viewUser.aspx", "tdUser" + i + "_" + j, i, "user"); }
function SelectRole(i, j) { SelectItem("viewRole.aspx", "tdRole" + i + "_" + j, i, "role"); }

function SelectLogin(j) {
    Open((sDbName == "MySql" ? "viewLogin_MySql.aspx" : "viewLogin.aspx") + "?connectionId=" +
        encodeURIComponent(ConnectionId()) + "&login=" + encodeURIComponent(Text("tdLogin" + j)));
}

function OverItem(o) { o.style.textDecoration = "underline"; }
function OutItem(o) { o.style.textDecoration = ""; }
</script>
</head>
<body>
<form name="form1" method="post" action="analyzertree.aspx">
<select name="selConnectionId" onchange="document.form1.submit()">
<option value=""></option>
<%= sConnectionSelect %></select>
</form>
<% GetDatabaseList(); %>
<script>
// The connection's own database starts open.
var sSelectedDatabaseKey = "<%= sSelectedDatabaseKey %>";
if (sSelectedDatabaseKey != "" && document.getElementById("divDB" + sSelectedDatabaseKey).style.display == "none") ExpandDB(sSelectedDatabaseKey);
</script>
</body>
</html>
