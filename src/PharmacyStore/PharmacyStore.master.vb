Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain

Public Class PharmacyStore_PharmacyStore
    Inherits System.Web.UI.MasterPage

    Protected WithEvents cmbCounter As Global.System.Web.UI.HtmlControls.HtmlSelect

    ' The store counter choice: the counters of the session's HO; every request takes Session("StoreCounter") from it.
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The counters are added only on the first request, in STC_CODE order, and the
            ' session's earlier choice is preselected when it is still among them.
            For Each dr As DataRow In New PharmacyStoreBLL().GetStoreCounters(Session("HoCode")).Rows
                cmbCounter.Items.Add(New ListItem(dr("STC_NAME"), dr("STC_CODE")))
            Next
            Dim liCounter As ListItem = cmbCounter.Items.FindByValue("" & Session("StoreCounter"))
            If liCounter IsNot Nothing Then liCounter.Selected = True
        End If
        ' This runs on postbacks too, so the value the user posted in cmbCounter becomes the
        ' session's counter.
        Session("StoreCounter") = cmbCounter.Value
    End Sub
End Class
