// DeleteIndex, for the table and view pages (after dbadmin.js). A page sets sConnectionId, sDb (the request's db),
// sDbName (the connection's kind) and sTable (the quoted table) first.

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
