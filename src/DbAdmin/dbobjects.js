// Names for the SQL the procedure, function, trigger and permission pages run: PadName quotes an item name
// (SCHEMA.NAME or NAME; Oracle and DB2 names without a schema belong to the page's db) for the server kind.
function QuoteName(s, sDbName) {
    if (sDbName == "MySql") return "`" + s + "`";
    if (sDbName.substring(0, 3) == "SQL") return "[" + s + "]";
    return '"' + s + '"';
}

function PadName(s, sDbName, sDb) {
    if (sDbName == "MySql") return QuoteName(s, sDbName);
    if (s.indexOf(".") < 0 && (sDbName == "ORA" || sDbName == "DB2")) s = sDb + "." + s;
    var i = s.indexOf(".");
    if (i < 0) return QuoteName(s, sDbName);
    return QuoteName(s.substring(0, i).trim(), sDbName) + "." + QuoteName(s.substring(i + 1), sDbName);
}

// The sp= value of the link in the list row's name cell dtName<i>.
function GetRowName(i) {
    var a = document.getElementById("dtName" + i).getElementsByTagName("a")[0];
    var m = /[?&]sp=([^&]*)/.exec(a.getAttribute("href"));
    return decodeURIComponent(m[1].replace(/\+/g, " "));
}
