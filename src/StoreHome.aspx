<%@ Page Title="" Language="VB" MasterPageFile="~/PharmacyStore/PharmacyStore.master" AutoEventWireup="false" CodeBehind="StoreHome.aspx.vb" Inherits="PharmacyStore_StoreHome" %>

<asp:Content ID="Content1" ContentPlaceHolderID="Masterhead" runat="server">
   
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="DoctorContentPlaceHolder" runat="server">
    <asp:UpdatePanel ID="Updatepanel1" runat="server">
        <ContentTemplate>
            <div id="divDash" runat="server" style="background-position: bottom; width: 100%; height: 500px;">
            </div>
            <div class="DivButtonClass" id="divButtons" runat="server" style="display: none;">
                <input type="button" value="Next" class="NewButton" id="btnNext" runat="server" />
                <input type="button" value="Prev" class="NewButton" id="btnPrev" runat="server" />
            </div>
            <input type="hidden" id="hdnOrderType" />
            <input type="button" id="btnCounterChange" runat="server" style="display: none;" />
        </ContentTemplate>
    </asp:UpdatePanel>
    <div class="Clear">
    </div>
</asp:Content>
