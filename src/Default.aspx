<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPage.master" Inherits="_Default" Title="Nodes" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
        SelectCommand="SELECT n.NodeID, n.NodeName, n.NodeDetail, c.TimeStamp, c.Reading FROM NodeSettings n LEFT JOIN Readings_Current c ON c.NodeID = n.NodeID ORDER BY n.NodeID" />
</asp:Content>
