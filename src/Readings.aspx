<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPage.master" Inherits="Readings" Title="Readings" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <p><asp:Button ID="Button1" runat="server" Text="Alarm Status" />
        <asp:Button ID="Export_Button" runat="server" Text="Export to Excel" /></p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="wgrdata" AllowPaging="true" EnableViewState="false" AutoGenerateColumns="false">
        <Columns>
            <asp:BoundField DataField="NodeID" HeaderText="Node" />
            <asp:BoundField DataField="NodeName" HeaderText="Name" />
            <asp:BoundField DataField="TimeStamp" HeaderText="Time Stamp" />
            <asp:TemplateField HeaderText="Reading"><ItemTemplate><asp:Label ID="lblReading" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField HeaderText="Status"><ItemTemplate><asp:Label ID="lblError" runat="server" Text="OK" /></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
        SelectCommand="SELECT n.NodeID, n.NodeName, c.TimeStamp, c.Reading, c.Errors, c.Below_LCL, c.Above_UCL FROM NodeSettings n LEFT JOIN Readings_Current c ON c.NodeID = n.NodeID ORDER BY n.NodeID" />
</asp:Content>
