' Library._Sql as the program calls it, against the SQL Server stand-in and MariaDB.
Public Class DatabaseTests

    Private ReadOnly conn As String = Settings.ConnStr

    Public Sub New()
        Servers.EmptyTables()
        Servers.Insert("dealers", "dealercode", "D1", "dname", "Dealer One")
        Servers.Insert("trades", "transid", "T1", "dealercode", "D1", "invalidstatus", 2, "spanish", True,
                       "createddate", New DateTime(2026, 3, 4, 5, 6, 7), "price", 12345.67D, "kickmsg", DBNull.Value)
    End Sub

    <Fact>
    Public Sub ReturnDatasetGivesTypedRowsAndTheirCount()
        Dim sql As New Library._Sql
        Dim row = sql.ReturnDataset("stp_ldas_GetTradeRecord 'T1'", conn).Tables(0).Rows(0)
        Assert.False(sql.IsError, sql.ErrorMessage)
        Assert.Equal(1L, sql.RecordCount)
        Assert.Equal(2, row("invalidstatus"))
        Assert.Equal(True, row("spanish"))
        Assert.Equal(New DateTime(2026, 3, 4, 5, 6, 7), row("createddate"))
        Assert.Equal(12345.67D, row("price"))
        Assert.Equal("Dealer One", row("dname"))
        Assert.True(IsDBNull(row("kickmsg")))

        Dim longText = String.Concat(Enumerable.Repeat("<p>Ñandú 'quoted'</p>", 900))
        Servers.Insert("pageconfig", "dealercode", "D1", "page", "CERTIFICATE", "seq", 1, "caption", longText)
        Servers.Insert("pageconfig", "dealercode", "D1", "page", "CERTIFICATE", "seq", 2, "caption", "")
        Dim ds = sql.ReturnDataset("stp_appr_ReadPageconfig 'T1', 'CERTIFICATE'", conn)
        Assert.Equal(2L, sql.RecordCount)
        Assert.Equal(longText, ds.Tables(0).Rows(0)("caption"))
        Assert.Equal("", ds.Tables(0).Rows(1)("caption"))
    End Sub

    <Fact>
    Public Sub ExecuteSqlReturnsTheRowsAffected()
        Dim sql As New Library._Sql
        Assert.Equal(1L, sql.ExecuteSql("stp_appr_UpdateAppraisalFlags 'T1', 1 ", conn, Nothing, CommandType.Text))
        Assert.Equal(0L, sql.ExecuteSql("stp_appr_UpdateAppraisalFlags 'NONE', 1 ", conn, Nothing, CommandType.Text))
        Assert.Equal(1, Servers.Db("SELECT appraisalsent FROM trades WHERE transid = 'T1'"))
    End Sub

    <Fact>
    Public Sub ExecuteSqlCallsAStoredProcedureWithItsParameters()
        Dim sql As New Library._Sql
        Dim parameters = {
            New Library._Sql.StoredProcedureParameters With {.spName = "@p_transid", .spType = SqlDbType.NVarChar, .spValue = "T1"},
            New Library._Sql.StoredProcedureParameters With {.spName = "@p_status", .spType = SqlDbType.Int, .spValue = 3}}
        Assert.Equal(1L, sql.ExecuteSql("stp_appr_UpdateLeadCopyStatus", conn, parameters))
        Assert.False(sql.IsError, sql.ErrorMessage)
        Assert.Equal(3, Servers.Db("SELECT leadcopystatus FROM trades WHERE transid = 'T1'"))
    End Sub

    <Fact>
    Public Sub ServerErrorsAreReportedNotThrown()
        Dim sql As New Library._Sql
        Dim f = conn.Split(","c)
        Assert.Null(sql.ReturnDataset("stp_ldas_GetTradeRecord 'T1'", f(0) & "," & f(1) & "," & f(2) & ",wrong"))
        Assert.True(sql.IsError)
        Assert.Contains("Access denied", sql.ErrorMessage)
        Assert.Equal(-1L, sql.RecordCount)

        Assert.Null(sql.ReturnDataset("EXEC stp_no_such_procedure 'T1'", conn))
        Assert.True(sql.IsError)
        Assert.Contains("stp_no_such_procedure does not exist", sql.ErrorMessage)
        Assert.Equal(-1L, sql.RecordCount)
        Assert.Equal(-1L, sql.ExecuteSql("UPDATE no_such_table SET x = 1", conn))
        Assert.Contains("no_such_table", sql.ErrorMessage)
    End Sub

End Class
