// Shared by the DbAdmin pages: RunSql posts SQL (txtSqlCommand, hdnConnectionId, db in the query string) to
// Execute.aspx in a hidden frame; Execute answers by calling FrameLoaded(text): "1" means done, else the error.
function RunSql(sSql, sConnectionId, sDb) {
    var f = document.getElementById("frmRunSql");
    if (!f) {
        var frame = document.createElement("iframe");
        frame.name = "ifrRunSql";
        frame.style.display = "none";
        document.body.appendChild(frame);
        f = document.createElement("form");
        f.id = "frmRunSql";
        f.method = "post";
        f.target = "ifrRunSql";
        f.innerHTML = "<input type=hidden name=hdnConnectionId><textarea name=txtSqlCommand style='display:none'></textarea>";
        document.body.appendChild(f);
    }
    f.action = "Execute.aspx?db=" + encodeURIComponent(sDb || "");
    f.hdnConnectionId.value = sConnectionId;
    f.txtSqlCommand.value = sSql;
    f.submit();
}

// A page may define its own FrameLoaded; by default "1" reloads the page and anything else is shown.
if (!window.FrameLoaded) {
    window.FrameLoaded = function (s) {
        if (s == "1") location.reload(); else alert(s);
    };
}

// Save as Excel: posts the element's HTML (hdnExcel) and a report name (hdnReportName) to Excel1.aspx, which returns an .xls.
function SaveAsExcel(sElementId, sReportName) {
    var f = document.createElement("form");
    f.method = "post";
    f.action = "Excel1.aspx";
    f.innerHTML = "<textarea name=hdnExcel style='display:none'></textarea><input type=hidden name=hdnReportName>";
    document.body.appendChild(f);
    f.hdnExcel.value = document.getElementById(sElementId).outerHTML;
    f.hdnReportName.value = sReportName;
    f.submit();
}

// A name quoted for the server kind: `name` (MySql), "name" (Oracle, DB2), [name] (the others).
function Quote(s, sDbName) {
    if (sDbName == "MySql") return "`" + s + "`";
    if (sDbName == "ORA" || sDbName == "DB2") return '"' + s + '"';
    return "[" + s + "]";
}

// A table name as DbManager.PadColumnName(name, kind, True) gives it: the part after a first dot is quoted.
// Oracle and DB2 names without a schema belong to the page's db.
function Pad(s, sDbName, sDb) {
    if (s.indexOf(".") == -1 && sDb && (sDbName == "ORA" || sDbName == "DB2")) s = sDb + "." + s;
    var i = s.indexOf(".");
    if (i == -1) return Quote(s, sDbName);
    return s.substring(0, i + 1) + Quote(s.substring(i + 1), sDbName);
}

// The trimmed text of the element with that id.
function Text(sId) {
    var o = document.getElementById(sId);
    return (o.innerText || o.textContent).replace(/^\s+|\s+$/g, "");
}

// The sp= value of the link in the list row's name cell dtName<i>.
function GetRowName(i) {
    var a = document.getElementById("dtName" + i).getElementsByTagName("a")[0];
    var m = /[?&]sp=([^&]*)/.exec(a.getAttribute("href"));
    return decodeURIComponent(m[1].replace(/\+/g, " "));
}
