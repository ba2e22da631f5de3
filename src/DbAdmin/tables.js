// Shared by the table, column, index, key, statistics and view pages (after dbadmin.js). A page sets
// sConnectionId, sDb (the request's db), sDbName (the connection's kind) and sTable (the quoted table) first.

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

// The index table's delete icon (cell inx<i>); bConstraint (SQL Server unique keys) drops the constraint.
function DeleteIndex(i, bConstraint) {
    var sIndex = Text("inx" + i);
    var sSql;
    if (bConstraint) sSql = "ALTER TABLE " + sTable + " DROP CONSTRAINT " + Quote(sIndex, sDbName);
    else if (sDbName == "MySql" || sDbName == "JET") sSql = "DROP INDEX " + Quote(sIndex, sDbName) + " ON " + sTable;
    else if (sDbName.substring(0, 3) == "SQL") sSql = "DROP INDEX " + sTable + "." + Quote(sIndex, sDbName);
    else sSql = "DROP INDEX " + sIndex;
    if (confirm(sSql)) RunSql(sSql, sConnectionId, sDb);
}
