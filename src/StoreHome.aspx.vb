Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.HttpContext
Imports System.Web.UI

''' <summary>
''' Builds a pharmacy-store dashboard page. On first load it looks up the signed-in user's group
''' from session values, reads that group's dashboard settings for module "PS", writes up to six
''' empty card shells into divDash, and queues a client-side loader call for each recognised card.
''' The shared web methods fill those cards afterwards: each reads the store counter from session,
''' queries PharmacyStoreBLL and returns chart XML or HTML table markup. Next, Prev and the
''' counter-change button all post back to one handler that redraws page 1 or page 2. The tab
''' anchors written by DrawDashboard point at the divExpiry, divMinStock and divMaxStock ids that
''' LoadAlertMessages wraps its tables in.
''' </summary>
Public Class PharmacyStore_StoreHome
    Inherits System.Web.UI.Page

    Protected WithEvents divDash As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnNext As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnPrev As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents divButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnCounterChange As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Updatepanel1 As Global.System.Web.UI.UpdatePanel

    ''' <summary>
    ''' Dashboard page number, either 1 or 2. It starts at 1 on every request because each request
    ''' gets a new page instance, so only the Next button's click moves it to 2, while Prev and
    ''' counter change both redraw page 1.
    ''' </summary>
    Dim nDashPgCount As Integer = 1
    ''' <summary>
    ''' Helper used by the instance methods for the session check, script injection, logging and
    ''' date formatting; the shared web methods cannot reach this field and create their own
    ''' GenFunction when they need one.
    ''' </summary>
    Dim objGenFun As New GenFunction


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Runs before the dashboard query below, which relies on UserCode and HoCode already
            ' being in session.
            objGenFun.CheckSession()
            ' Only the first request draws here; postbacks from the three buttons redraw in
            ' btnCounterChange_ServerClick instead.
            If Not IsPostBack Then
                ' Only the first row's GRP_KEY is used if the user maps to several groups; with no
                ' rows nothing is drawn and divDash keeps whatever markup it had.
                Dim dt As DataTable = New PharmacyStoreBLL().GetGroupCodeForUser(Session("UserCode"), Session("HoCode"))
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    DrawDashboard(dt.Rows(0)("GRP_KEY"), "PS", nDashPgCount)
                End If
            End If
            ' Sits outside the IsPostBack check, so the left menu is hidden after postbacks as
            ' well as on first load.
            objGenFun.RunScript(Me, "$('#divLeftMenu').hide();", True)
        Catch ex As Exception
            ' Logs the method name, message and raw URL, then swallows the exception so the page
            ' still renders.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Page method that takes a comma-separated list of serial numbers. Trim plus TrimEnd turns "
    ''' 12,15, " into "12,15" before canceldata is called with the session UserCode and an empty
    ''' third argument; its string result is returned unchanged.
    ''' </summary>
    <WebMethod()>
    Public Shared Function cancelclk(ByVal slno As String) As String
        Dim objPendReqBll As New Cylaza.Mediware.CAS.Domain.PendingRequestBLL
        slno = Trim(slno).TrimEnd(","c)
        Return objPendReqBll.canceldata(slno, System.Web.HttpContext.Current.Session("UserCode"), "")
    End Function

    ''' <summary>
    ''' Renders one page of dashboard card shells from the settings table and collects the
    ''' JavaScript loader calls that fill them. Rows are shown in table order, and the page number
    ''' chooses the window: i is the first index and j is one past the last.
    ''' </summary>
    Private Sub DrawDashboard(ByVal GrpCode As Object, ByVal ModuleName As String, ByVal nDashpgCount As Integer)
        Dim objPharmacyStoreBLL As New PharmacyStoreBLL
        Dim dtDashboard As DataTable = objPharmacyStoreBLL.GetDashboardSettings(GrpCode, ModuleName)
        Dim i, j, nTotDashCnt As Integer
        Dim sbDB As New StringBuilder
        Dim sFunction As String = ""
        ' Fixed page size; it decides both whether the paging buttons appear and where page 2
        ' starts.
        Dim nDashperPageCnt As Integer = 6
        nTotDashCnt = 0
        j = 0
        i = 0
        If Not IsNothing(dtDashboard) AndAlso dtDashboard.Rows.Count > 0 Then
            nTotDashCnt = dtDashboard.Rows.Count
            ' The paging button row is visible only with seven or more cards, e.g. 9 settings rows
            ' show it and 6 rows hide it.
            If nTotDashCnt > nDashperPageCnt Then
                divButtons.Style.Remove("display")
            Else
                divButtons.Style.Add("display", "none")
            End If


            If nDashpgCount > 1 Then
                btnPrev.Visible = True
            Else
                btnPrev.Visible = False
            End If

            ' Worked example with 9 rows: page 1 gives j = 6 (rows 0 to 5, Next shown); page 2
            ' gives j = 9 and, below, i = 6 (rows 6 to 8, Next hidden). With 4 rows on page 1, j
            ' is capped to 4 by the next check.
            j = IIf(nDashpgCount = 1, nDashperPageCnt, nTotDashCnt)

            If j < nTotDashCnt Then

            Else
                j = nTotDashCnt
            End If

            ' i is still 0 at this point, so page 2 always starts at index 6, the seventh card.
            i = IIf(nDashpgCount = 1, 0, i + nDashperPageCnt)

            ' Next is hidden once the window reaches the last row, so from page 2 it is never
            ' shown.
            If j = nTotDashCnt Then
                btnNext.Visible = False
            Else
                btnNext.Visible = True

            End If

            ' Each pass emits one outer card div keyed by DB_CODE, a header that depends on
            ' DBC_UNIQUEID, and an empty body div for the loader to fill.
            While i < j
                sbDB.AppendLine("<div  class='LGBorder LGShadow LabDashBoard' id='" & dtDashboard.Rows(i)("DB_CODE") & "'>")
                ' Purchase-order card header carries a 10/20/30 day picker with id cmbDays plus
                ' the unique id; that number of days is the value LoadPurchaseOrders takes.
                If dtDashboard.Rows(i)("DBC_UNIQUEID") = "PURCHASEORDERS" Then

                    sbDB.AppendLine("<h1 title='" & dtDashboard.Rows(i)("DBC_DASHBOARDNOTE") & "'>" & dtDashboard.Rows(i)("DBC_DISPLAYNAME") & "<div class='TitleLabels'>" + _
                                    "<table><tr><td>Last </td><td><select class='Timepicker' id='cmbDays" & dtDashboard.Rows(i)("DBC_UNIQUEID") & "'>" + _
                                    "<option value='10'>10</option><option value='20'>20</option><option value='30'>30</option>" + _
                                    "</select></td><td>Days</td></tr></table></div></h1>")
                    sbDB.AppendLine("<div class='DashButtonDiv'>" &
                    "<input type='button' id='btnRecent' class='NewDashButton'  value='Recent Orders' autocomplete='off'/>")
                    sbDB.AppendLine("<input type='button' id='btnPending' class='NewDashButton'  value='Pending Orders' autocomplete='off'/>")
                    sbDB.AppendLine("<input type='button' id='btnCompleted' class='NewDashButton' value='Completed Orders' autocomplete='off'/></div>")
                ElseIf dtDashboard.Rows(i)("DBC_UNIQUEID") = "PURCHASEANDISSUE" Then
                    ' Values M and Y match the Type argument of LoadPurchaseAndIssue, where M
                    ' gives a Months axis and anything else a Year axis.
                    sbDB.AppendLine("<h1 title='" & dtDashboard.Rows(i)("DBC_DASHBOARDNOTE") & "'>" & dtDashboard.Rows(i)("DBC_DISPLAYNAME") & _
                                         "    <select class='Timepicker' id='cmb" & dtDashboard.Rows(i)("DBC_UNIQUEID") & "'><option value='M'>Monthly</option><option value='Y'>Yearly</option></select> </h1>")

                ElseIf dtDashboard.Rows(i)("DBC_UNIQUEID") = "TOP10SUPPLIERS" Then
                    ' COUNT/COST and I/S values match the Type and CompType arguments of
                    ' LoadTop10ItemsAndSuppliers, which has a heading for each of the four pairs.
                    sbDB.AppendLine(" <div id='test'> <h1 title='" & dtDashboard.Rows(i)("DBC_DASHBOARDNOTE") & "'>" & dtDashboard.Rows(i)("DBC_DISPLAYNAME") & _
                                         "<select class='Timepicker'  id='cmb" & dtDashboard.Rows(i)("DBC_UNIQUEID") & "'><option value='COUNT'>Count</option><option value='COST'>Cost</option></select>  " & _
                                         "<select class='Timepicker' id='cmbType" & dtDashboard.Rows(i)("DBC_UNIQUEID") & "' style='margin-right:0.5em ;'><option value='I'>Items</option><option value='S'>Suppliers</option></select></h1></div>")
                ElseIf dtDashboard.Rows(i)("DBC_UNIQUEID") = "ALERTMESSAGES" Then
                    ' Alert card header holds three tabs whose hrefs name the div ids
                    ' LoadAlertMessages wraps each table in: divExpiry, divMinStock and
                    ' divMaxStock.
                    sbDB.AppendLine(" <div id='divAlerts'> <h1 title='" & dtDashboard.Rows(i)("DBC_DASHBOARDNOTE") & "'>" & dtDashboard.Rows(i)("DBC_DISPLAYNAME"))
                    sbDB.AppendLine("<ul class='tabs' id='tabs_container' style='background-color: #FFFFFF;margin-top: -1px;'>")
                    sbDB.AppendLine("<li class='tab' id='tabExpiry' tabindex='2' style='margin-left: -9px;' runat='server'>")
                    ' The expiry tab's tooltip shows a window from 30 days before to 30 days after
                    ' the server's current date, formatted dd/MM/yyyy.
                    sbDB.AppendLine("<a class='active' href='#divExpiry' title='Expiry between " & objGenFun.GetDateString(Date.Now.AddDays(-30), "dd/MM/yyyy") & " and " & objGenFun.GetDateString(Date.Now.AddDays(30), "dd/MM/yyyy") & "'>Expiry</a></li>")
                    sbDB.AppendLine("<li class='tab' id='tabMinStock' style='' tabindex='3' runat='server'>")
                    sbDB.AppendLine("<a href='#divMinStock'>Minimum&nbsp;Stock</a></li>")
                    sbDB.AppendLine("<li class='tab' id='tabMaxStock' style='' tabindex='3' runat='server'>")
                    sbDB.AppendLine("<a href='#divMaxStock'>Over&nbsp;Stock</a></li></ul>")
                    sbDB.AppendLine("  </h1></div>")
                Else
                    sbDB.AppendLine("<h1 title='" & dtDashboard.Rows(i)("DBC_DASHBOARDNOTE") & "'>" & dtDashboard.Rows(i)("DBC_DISPLAYNAME") & "</h1>")
                End If
                ' Body div id is "div" plus the unique id, e.g. divPURCHASEORDERS, and carries the
                ' row's graph dimension and type as data attributes for client code to read.
                sbDB.AppendLine(" <div class='DashBoardDiv' id='div" & dtDashboard.Rows(i)("DBC_UNIQUEID") & "' data-dim='" & dtDashboard.Rows(i)("GRAPHDIMENSION") & "' data-type='" & dtDashboard.Rows(i)("GRAPHTYPE") & "'>")
                sbDB.AppendLine("</div>")
                sbDB.AppendLine("</div>")
                ' Only these four unique ids queue a loader; any other card gets a header and an
                ' empty body. The alert card starts on the expiry tab, matching TabType "E" in
                ' LoadAlertMessages.
                Select Case dtDashboard.Rows(i)("DBC_UNIQUEID")
                    Case "PURCHASEORDERS"
                        sFunction = sFunction & "LoadPurchaseOrders();"
                    Case "ALERTMESSAGES"
                        sFunction = sFunction & "LoadalertMessages('E');"
                    Case "PURCHASEANDISSUE"
                        sFunction = sFunction & "LoadPurchaseAndIssue();"

                    Case "TOP10SUPPLIERS"
                        sFunction = sFunction & "LoadTop10ItemsAndSuppliers();"
                End Select

                i = i + 1
            End While
        End If
        ' Replaces divDash's content on every call, so an empty or missing settings table leaves
        ' the dashboard blank.
        divDash.InnerHtml = sbDB.ToString
        ' Runs all queued loaders in card order, e.g.
        ' "LoadPurchaseOrders();LoadalertMessages('E');" when those two cards are on the page.
        objGenFun.RunScript(Me, sFunction, True)
    End Sub

    ''' <summary>
    ''' Page method returning chart XML that compares purchase and issue amounts per period for the
    ''' session's store counter. Returns an empty string when the query gives no rows.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadPurchaseAndIssue(ByVal Type As String) As String
        Dim dt As New DataTable
        Dim sbGraph As New StringBuilder
        Dim sbCatgry As New StringBuilder
        Dim sbPurchase As New StringBuilder
        Dim sbIssue As New StringBuilder
        Dim objDashboardBLL As New PharmacyStoreBLL
        dt = objDashboardBLL.GetPurchaseAndIssueForDashboard(System.Web.HttpContext.Current.Session("StoreCounter"), Type)
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            ' Three builders are filled in the same row order, so the k-th category label lines up
            ' with the k-th purchase and the k-th issue value.
            For Each dr As DataRow In dt.Rows
                sbCatgry.AppendLine("<category label='" & dr("MONTHS").ToString.Trim & "' />")
                sbPurchase.AppendLine("<set value='" & dr("P_AMOUNT").ToString.Trim & "' />")
                sbIssue.AppendLine("<set value='" & dr("I_AMOUNT").ToString.Trim & "' />")
            Next
            sbGraph.Append("<graph  labelDisplay='auto' maxLabelWidthPercent='100' slantLabels='1' rotatevalues='1' placevaluesinside='0'  ")
            ' Only "M" gets the Months axis title; any other Type, including "Y", gets Year.
            If Type = "M" Then
                sbGraph.Append("xAxisName='Months' yAxisName='Amount'")
            Else
                sbGraph.Append("xAxisName='Year' yAxisName='Amount'")
            End If
            sbGraph.Append(" decimals='1' useEllipsesWhenOverflow='auto' showLabel='0'  legendshadow='0' legendborderalpha='0' legendbgcolor='FFFFFF'  pieSliceDepth='30'>")
            sbGraph.Append("<categories>")
            sbGraph.Append(sbCatgry.ToString)
            sbGraph.Append("</categories>")
            sbGraph.Append("<dataset seriesname='Purchase' color='91C728' showvalues='1'>")
            sbGraph.Append(sbPurchase.ToString)
            sbGraph.Append("</dataset>")
            sbGraph.Append("<dataset seriesname='Issue' color='AFD8F8' showvalues='1'>")
            sbGraph.Append(sbIssue.ToString)
            sbGraph.Append(" </dataset>")
            sbGraph.Append(" </graph>")
        End If
        Return sbGraph.ToString

    End Function


    ''' <summary>
    ''' Page method returning chart XML of top items or suppliers for the session's store counter.
    ''' CompType "I" or "S" picks items or suppliers and Type "COUNT" or "COST" picks the measure;
    ''' an empty result gives an empty string.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadTop10ItemsAndSuppliers(ByVal CompType As String, ByVal Type As String) As String
        Dim dt As New DataTable
        Dim sbGraph As New StringBuilder
        Dim objDashboardBLL As New PharmacyStoreBLL
        dt = objDashboardBLL.GetTop10ItemsAndSuppliersForDashboard(System.Web.HttpContext.Current.Session("StoreCounter"), CompType, Type)
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then

            ' Each of the four CompType and Type pairs picks its own axis titles for the opening
            ' graph tag.
            If CompType = "I" And Type = "COUNT" Then
                sbGraph.Append("<graph xAxisName='Items' yAxisName='Count' pieSliceDepth='30' >")
            ElseIf CompType = "I" And Type = "COST" Then
                sbGraph.Append("<graph xAxisName='Items' yAxisName='Cost' pieSliceDepth='30' >")
            ElseIf CompType = "S" And Type = "COUNT" Then
                sbGraph.Append("<graph xAxisName='Suppliers' yAxisName='Count' pieSliceDepth='30' >")
            ElseIf CompType = "S" And Type = "COST" Then
                sbGraph.Append("<graph xAxisName='Suppliers' yAxisName='Cost' pieSliceDepth='30' >")
            End If
            For Each dr As DataRow In dt.Rows
                ' Each row becomes one set: ALIASNAME as the label, CNT as the value and the
                ' proper-cased NAME as the tooltip, all HTML-encoded; showName='0' hides the label
                ' on the chart.
                sbGraph.Append("<set name='" & HttpUtility.HtmlEncode(dr("ALIASNAME").ToString.Trim) & "'  value='" & HttpUtility.HtmlEncode(dr("CNT").ToString.Trim) + "' toolText='" + HttpUtility.HtmlEncode(StrConv(dr("NAME"), VbStrConv.ProperCase)) + "' showName='0' />")
            Next
            sbGraph.Append("</graph>")
        End If
        Return sbGraph.ToString
    End Function

    ''' <summary>
    ''' Page method returning the purchase-order list for the session's store counter, filtered by
    ''' order type and by the number of days chosen in the card's picker. The result has two keys:
    ''' "Table" holds the HTML and "RowsCount" holds the number of orders.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadPurchaseOrders(ByVal OrderType As String, ByVal Days As Integer) As Dictionary(Of String, String)
        Dim dt As New DataTable
        Dim sbGraph As New StringBuilder
        Dim nCount As Integer = 1
        Dim objDashboardBLL As New PharmacyStoreBLL
        dt = objDashboardBLL.GetPurchaseOrderForDashboard(System.Web.HttpContext.Current.Session("StoreCounter"), OrderType, Days)
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            ' The scrolling wrapper caps the list at 193px tall; each order is written as its own
            ' small table inside it.
            sbGraph.Append("<div style='overflow-y: scroll;max-height: 193px;margin-top: 10px;'>")
            For Each dr As DataRow In dt.Rows
                sbGraph.Append("<table id='tblPurchaseOrders' border='0' class='LGBorder LGShadow' width='100%' border='0' cellpadding='0' cellspacing='1' style='color:black !important;'>")
                ' A null order date prints as blank instead of being formatted as "dd MMM yyyy".
                sbGraph.Append("<tr><td>" & nCount & ". <span class='PODate'>" & IIf(IsDBNull(dr("POD_DATE")), "", New GenFunction().GetDateString(dr("POD_DATE"), "dd MMM yyyy")) & "</span><br/>")
                sbGraph.Append("<span class='SupplierName'>" & HttpUtility.HtmlEncode(dr("SUC_NAME").ToString.Trim) & "</span>,<br/> Order # <b>" & HttpUtility.HtmlEncode(dr("PO_NO").ToString.Trim) & "</b>  ")
                sbGraph.Append(" User : <b>" & HttpUtility.HtmlEncode(StrConv(dr("USC_NAME").ToString.Trim, VbStrConv.ProperCase)) & "</b> <br/>")
                sbGraph.Append("<td style='text-align:right;'>Total Amt <br/> <span class='TotAmt'>" & HttpUtility.HtmlEncode(dr("AMOUNT").ToString.Trim) & "</span></td>")
                sbGraph.Append("</tr>")
                sbGraph.Append("</table>")
                nCount = nCount + 1
            Next
            sbGraph.Append("</div>")

        End If

        Dim PORes As New Dictionary(Of String, String)
        PORes.Add("Table", sbGraph.ToString)
        ' nCount starts at 1 and rises once per row, so nCount - 1 is the row count, e.g. "3" for
        ' three orders; with no rows, Table is "" and RowsCount is "0".
        PORes.Add("RowsCount", nCount - 1)
        Return PORes

    End Function

    ''' <summary>
    ''' Page method returning one alert tab's table plus its row count for the session's store
    ''' counter. TabType "E" lists expiring batches, "M" lists items at minimum stock and "O" lists
    ''' items over maximum stock.
    ''' </summary>
    <WebMethod()>
    Public Shared Function LoadAlertMessages(ByVal TabType As String) As Dictionary(Of String, String)
        Dim dt As New DataTable
        Dim sbGraph As New StringBuilder
        Dim nCount As Integer = 1
        Dim objDashboardBLL As New PharmacyStoreBLL
        dt = objDashboardBLL.GetAlertMessagesForDashboard(System.Web.HttpContext.Current.Session("StoreCounter"), TabType)
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            ' Expiry rows show the proper-cased item name with its batch number in a badge, the
            ' expiry date (blank if null) and the days to expiry.
            If TabType = "E" Then
                sbGraph.Append("<div id='divExpiry' >" & "<table id='tblprocedures' class='gradienttable' width='100%' border='0' cellpadding='0' cellspacing='1' style='color:black !important;'>")
                sbGraph.Append("<thead><tr bgcolor='#e3e3e3'>")
                sbGraph.Append("<th>Sl#</th>")
                sbGraph.Append("<th align='left'>Item</th>")
                sbGraph.Append("<th>Expiry Date</th>")
                sbGraph.Append("<th>Days to expire</th>")
                sbGraph.Append("</tr></thead>")
                For Each dr As DataRow In dt.Rows
                    sbGraph.Append("<tr style='line-height: 20px;'>")
                    sbGraph.Append("<td align='center'>" & nCount & "</td>")
                    sbGraph.Append("<td>" & HttpUtility.HtmlEncode(StrConv(dr("ITC_DESC").ToString.Trim, VbStrConv.ProperCase)) & "<span title='Batch No' style='background-color: black; color: white;margin-left: 4px;padding: 0px 3px 0px 3px;'>" & HttpUtility.HtmlEncode(StrConv(dr("ITC_BATCHNO").ToString.Trim, VbStrConv.ProperCase)) & "</span> </td>")
                    sbGraph.Append("<td align='center'>" & IIf(IsDBNull(dr("ITD_EXPDATE")), "", New GenFunction().GetDateString(dr("ITD_EXPDATE"), "dd/MM/yyyy")) & "</td>")
                    sbGraph.Append("<td align='center'>" & HttpUtility.HtmlEncode(dr("DAYS").ToString.Trim) & "</td>")

                    sbGraph.Append("</tr>")
                    nCount = nCount + 1
                Next
                sbGraph.Append("</table></div>")
            ElseIf TabType = "M" Then
                sbGraph.Append("<div id='divMinStock'>" & "<table id='tblprocedures' class='gradienttable' width='100%' border='0' cellpadding='0' cellspacing='1' style='color:black !important;'>")
                sbGraph.Append("<thead><tr bgcolor='#e3e3e3'>")
                sbGraph.Append("<th><p>Sl#</p></th>")
                sbGraph.Append("<th align='left'><p>Item</p></th>")
                sbGraph.Append("<th><p>QOH</p></th>")
                sbGraph.Append("<th><p>Min. Qty</p></th>")
                sbGraph.Append("</tr></thead>")
                For Each dr As DataRow In dt.Rows

                    sbGraph.Append("<tr>")
                    sbGraph.Append("<td align='center'><p>" & nCount & "</p></td>")
                    sbGraph.Append("<td><p>" & HttpUtility.HtmlEncode(StrConv(dr("ITC_DESC").ToString.Trim, VbStrConv.ProperCase)) & "</p></td>")
                    sbGraph.Append("<td align='center'><p>" & HttpUtility.HtmlEncode(dr("ITN_QOH").ToString.Trim) & "</p></td>")
                    sbGraph.Append("<td align='center'><p>" & HttpUtility.HtmlEncode(dr("ITN_MINQTY").ToString.Trim) & "</p></td>")
                    sbGraph.Append("</tr>")
                    nCount = nCount + 1
                Next
                sbGraph.Append("</table></div>")
            ElseIf TabType = "O" Then
                sbGraph.Append("<div id='divMaxStock'>" & "<table id='tblprocedures' class='gradienttable' width='100%' border='0' cellpadding='0' cellspacing='1' style='color:black !important;'>")
                sbGraph.Append("<thead><tr bgcolor='#e3e3e3'>")
                sbGraph.Append("<th><p>Sl#</p></th>")
                sbGraph.Append("<th align='left'><p>Item</p></th>")
                sbGraph.Append("<th><p>QOH</p></th>")
                sbGraph.Append("<th><p>Max. Qty</p></th>")

                sbGraph.Append("</tr></thead>")
                For Each dr As DataRow In dt.Rows

                    sbGraph.Append("<tr>")
                    sbGraph.Append("<td align='center'><p>" & nCount & "</p></td>")
                    sbGraph.Append("<td><p>" & HttpUtility.HtmlEncode(StrConv(dr("ITC_DESC").ToString.Trim, VbStrConv.ProperCase)) & "</p></td>")
                    sbGraph.Append("<td align='center'><p>" & HttpUtility.HtmlEncode(dr("ITN_QOH").ToString.Trim) & "</p></td>")
                    sbGraph.Append("<td align='center'><p>" & HttpUtility.HtmlEncode(dr("ITN_MAXQTY").ToString.Trim) & "</p></td>")

                    sbGraph.Append("</tr>")
                    nCount = nCount + 1
                Next
                sbGraph.Append("</table></div>")
            End If
        End If

        Dim AlertRes As New Dictionary(Of String, String)
        AlertRes.Add("Table", sbGraph.ToString)
        ' Same counting as LoadPurchaseOrders; if TabType matches none of the three branches,
        ' nCount stays 1 and RowsCount is "0" even when rows came back.
        AlertRes.Add("RowsCount", nCount - 1)
        Return AlertRes

    End Function

    ''' <summary>
    ''' One handler serves all three buttons. Only Next moves to page 2; Prev and counter change
    ''' keep the default page 1. The group lookup is repeated because nothing from the first load is
    ''' kept between requests.
    ''' </summary>
    Protected Sub btnCounterChange_ServerClick(sender As Object, e As EventArgs) Handles btnCounterChange.ServerClick, btnNext.ServerClick, btnPrev.ServerClick
        If sender Is btnNext Then nDashPgCount = 2
        Dim dt As DataTable = New PharmacyStoreBLL().GetGroupCodeForUser(Session("UserCode"), Session("HoCode"))
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            DrawDashboard(dt.Rows(0)("GRP_KEY"), "PS", nDashPgCount)
        End If
    End Sub
End Class
