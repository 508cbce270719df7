Imports System.Web.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PharmacyStoreBLL

        ' Runs one query against the database of the PharmacyStore connection string; the values bind as @p1, @p2, ...
        Friend Shared Function GetData(ByVal sSql As String, ByVal ParamArray arrValues() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(WebConfigurationManager.ConnectionStrings("PharmacyStore").ConnectionString)
                Using cmd As New NpgsqlCommand(sSql, con)
                    For i As Integer = 0 To arrValues.Length - 1
                        ' A Nothing value is bound as DBNull, that is SQL NULL; with values ("C1",
                        ' 10) the command gets p1 = "C1" and p2 = 10, typed from their .NET types.
                        cmd.Parameters.AddWithValue("p" & (i + 1), If(arrValues(i), DBNull.Value))
                    Next
                    con.Open()
                    Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                        ' Load reads every row before the reader, command and connection are
                        ' disposed, so the returned table is filled and detached; an UPDATE with
                        ' RETURNING yields its rows the same way.
                        dt.Load(rdr)
                    End Using
                End Using
            End Using
            Return dt
        End Function

        Public Function GetGroupCodeForUser(ByVal UserCode As Object, ByVal HoCode As Object) As DataTable
            Return GetData("SELECT grp_key FROM user_groups WHERE usc_code = @p1 AND hoc_code = @p2", UserCode, HoCode)
        End Function

        Public Function GetDashboardSettings(ByVal GrpCode As Object, ByVal ModuleName As String) As DataTable
            Return GetData("SELECT db_code, dbc_uniqueid, dbc_displayname, dbc_dashboardnote, graphtype, graphdimension FROM dashboard_settings " &
                           "WHERE grp_key = @p1 AND dbc_module = @p2 ORDER BY dbn_order", GrpCode, ModuleName)
        End Function

        Public Function GetStoreCounters(ByVal HoCode As Object) As DataTable
            Return GetData("SELECT stc_code, stc_name FROM store_counters WHERE hoc_code = @p1 ORDER BY stc_code", HoCode)
        End Function

        ' OrderType R: all orders, P: pending, C: completed.
        Public Function GetPurchaseOrderForDashboard(ByVal Counter As Object, ByVal OrderType As String, ByVal Days As Integer) As DataTable
            ' @p2 = 'R' makes the status test pass for every row, while any other type must equal
            ' poc_status; with Days 10 the date must fall after today minus 10, that is the last
            ' nine days and today. The amount is the sum of the order's lines, NULL when it has
            ' none.
            Return GetData("SELECT p.pod_date, s.suc_name, p.po_no, u.usc_name, (SELECT sum(pon_amount) FROM po_lines l WHERE l.po_no = p.po_no) AS amount " &
                           "FROM purchase_orders p JOIN suppliers s ON s.suc_code = p.suc_code JOIN users u ON u.usc_code = p.usc_code " &
                           "WHERE p.stc_code = @p1 AND (@p2 = 'R' OR p.poc_status = @p2) AND p.pod_date > current_date - @p3 ORDER BY p.pod_date DESC, p.po_no DESC",
                           Counter, OrderType, Days)
        End Function

        ' TabType E: batches expiring between 30 days ago and 30 days ahead, M: below minimum stock, O: above maximum stock.
        Public Function GetAlertMessagesForDashboard(ByVal Counter As Object, ByVal TabType As String) As DataTable
            If TabType = "E" Then
                ' The window includes both ends, only batches with stock on hand count, and days
                ' is negative for batches already past expiry.
                Return GetData("SELECT i.itc_desc, s.itc_batchno, s.itd_expdate, s.itd_expdate - current_date AS days FROM stock s JOIN items i ON i.itc_code = s.itc_code " &
                               "WHERE s.stc_code = @p1 AND s.itn_qoh > 0 AND s.itd_expdate BETWEEN current_date - 30 AND current_date + 30 ORDER BY s.itd_expdate", Counter)
            End If
            ' Stock is summed over all batches of an item at the counter; the HAVING keeps items
            ' under the minimum for M and over the maximum for every other TabType, so O and any
            ' unknown type behave alike.
            Return GetData("SELECT i.itc_desc, sum(s.itn_qoh) AS itn_qoh, i.itn_minqty, i.itn_maxqty FROM items i JOIN stock s ON s.itc_code = i.itc_code " &
                           "WHERE s.stc_code = @p1 GROUP BY i.itc_code HAVING CASE @p2 WHEN 'M' THEN sum(s.itn_qoh) < i.itn_minqty ELSE sum(s.itn_qoh) > i.itn_maxqty END " &
                           "ORDER BY i.itc_desc", Counter, TabType)
        End Function

        ' Type M: the last twelve months, Y: per year.
        Public Function GetPurchaseAndIssueForDashboard(ByVal Counter As Object, ByVal Type As String) As DataTable
            ' @p2 is the date_trunc field and @p3 the to_char pattern: month and Mon YYYY for M,
            ' year and YYYY for any other Type. Purchase lines and issues are merged with UNION
            ' ALL, each carrying 0 in the other column, then summed per period; for months the
            ' period must lie after the first of the current month less twelve months, so in June
            ' the periods run from last July through this June.
            Return GetData("SELECT to_char(period, @p3) AS months, sum(p_amount) AS p_amount, sum(i_amount) AS i_amount FROM (" &
                           "SELECT date_trunc(@p2, p.pod_date) AS period, l.pon_amount AS p_amount, 0 AS i_amount " &
                           "FROM purchase_orders p JOIN po_lines l ON l.po_no = p.po_no WHERE p.stc_code = @p1 UNION ALL " &
                           "SELECT date_trunc(@p2, isd_date), 0, isn_amount FROM issues WHERE stc_code = @p1) t " &
                           "WHERE @p2 = 'year' OR period > date_trunc('month', current_date) - interval '12 months' GROUP BY period ORDER BY period",
                           Counter, IIf(Type = "M", "month", "year"), IIf(Type = "M", "Mon YYYY", "YYYY"))
        End Function

        ' CompType I: items, S: suppliers; Type COUNT: by number of purchase orders, COST: by purchase cost.
        Public Function GetTop10ItemsAndSuppliersForDashboard(ByVal Counter As Object, ByVal CompType As String, ByVal Type As String) As DataTable
            Return GetData("SELECT substr(name, 1, 12) AS aliasname, CASE @p3 WHEN 'COST' THEN cost ELSE cnt END AS cnt, name FROM (" &
                           "SELECT CASE @p2 WHEN 'I' THEN i.itc_desc ELSE s.suc_name END AS name, count(DISTINCT p.po_no) AS cnt, sum(l.pon_amount) AS cost " &
                           "FROM purchase_orders p JOIN po_lines l ON l.po_no = p.po_no JOIN items i ON i.itc_code = l.itc_code JOIN suppliers s ON s.suc_code = p.suc_code " &
                           "WHERE p.stc_code = @p1 GROUP BY 1) t ORDER BY 2 DESC, name LIMIT 10", Counter, CompType, Type)
        End Function
    End Class

    Public Class PendingRequestBLL

        ' SlNos: a comma list of serial numbers, e.g. "3,4". Returns "Success" when it cancelled any of them.
        Public Function canceldata(ByVal SlNos As String, ByVal UserCode As Object, ByVal Remarks As String) As String
            ' Only requests still in status P change, so cancelling the same numbers twice returns
            ' Success and then the other message; RETURNING gives one row per cancelled request,
            ' which GetData reads back as the row count.
            Return IIf(PharmacyStoreBLL.GetData("UPDATE pending_requests SET prc_status = 'X', prc_cancelby = @p2, prd_canceldate = now(), prc_remarks = @p3 " &
                                            "WHERE prc_status = 'P' AND prn_slno = ANY (string_to_array(@p1, ',')::int[]) RETURNING prn_slno", SlNos, UserCode, Remarks).Rows.Count > 0, "Success", "No pending request cancelled")
        End Function
    End Class
End Namespace
