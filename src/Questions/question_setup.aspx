<%@ Page Language="C#" AutoEventWireup="false" Inherits="Questions_Question_Setup" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Question Setup</title>
    <script type="text/javascript">
        function SelectRow(row, index) {
            var rows = row.parentNode.rows;
            for (var i = 0; i < rows.length; i++) rows[i].style.backgroundColor = "";
            row.style.backgroundColor = "#ffff99";
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3><asp:Label ID="lbQuestionHeader" runat="server" Text="Question Setup" /></h3>
        <asp:HyperLink ID="hpQuestion" runat="server" Text="Questions" />
        <div id="msg" runat="server"></div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:GridView ID="Result" runat="server" AutoGenerateColumns="False" DataKeyNames="QDDID" AllowPaging="True">
                    <Columns>
                        <asp:BoundField HeaderText="Question" DataField="QDDName" />
                        <asp:TemplateField HeaderText="Status">
                            <ItemTemplate><asp:Label ID="UDDStatus" runat="server" /></ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Type">
                            <ItemTemplate><asp:Label ID="UDDTypeName" runat="server" /></ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Branches">
                            <ItemTemplate><asp:Label ID="UDDShopLink" runat="server" /></ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField>
                            <ItemTemplate>
                                <asp:LinkButton ID="lnkActive" runat="server" CommandName="cmActive" Text="Switch" />
                                <asp:LinkButton ID="lnkDelete" runat="server" CommandName="cmDelete" Text="Delete" />
                            </ItemTemplate>
                        </asp:TemplateField>
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
