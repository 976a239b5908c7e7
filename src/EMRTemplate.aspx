<%@ Page Language="C#" AutoEventWireup="false" Inherits="EMR_EMRTemplate" %>
<!DOCTYPE html>
<html>
<head>
    <title>EMR Template</title>
    <script src="/javascript/jquery/jquery.min.js"></script>
    <script>
        function ShowError(title, message) {
            $(function () { $('#divMessage').text(title + ': ' + message); });
        }
    </script>
</head>
<body>
    <form id="MedicalHistory" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <div id="divMessage"></div>
        <asp:UpdatePanel ID="UpdPanel" runat="server">
            <ContentTemplate>
                <input type="hidden" id="txtScreenType" runat="server" />
                <input type="hidden" id="hdnChanged" runat="server" />
                <input type="hidden" id="hidRptRowCount" runat="server" />
                Description <input type="text" id="txtDesc" runat="server" />
                Keyword <input type="text" id="txtKeyword" runat="server" />
                Status <select id="cmbStatus" runat="server"><option value="Y">Active</option><option value="N">Inactive</option></select>
                <asp:Repeater ID="rptComplaintExam" runat="server">
                    <HeaderTemplate><table></HeaderTemplate>
                    <ItemTemplate>
                        <tr>
                            <td><asp:Label ID="lblItem" runat="server" Text='<%# Eval("Desc") %>' />
                                <input type="hidden" id="hdnRowSlno" runat="server" value='<%# Eval("Slno") %>' />
                                <input type="hidden" id="txtItemSlno" runat="server" value='<%# Eval("ItemSlno") %>' />
                                <input type="hidden" id="hdnTemplateSlno" runat="server" />
                                <input type="hidden" id="txtRepKey" runat="server" value='<%# Eval("RepKey") %>' />
                                <input type="hidden" id="hdnCntrlType" runat="server" value='<%# Eval("EDC_CONTROLTYPE") %>' />
                                <input type="hidden" id="hdnCntrlFormat" runat="server" value='<%# Eval("EDC_CONTROLDATA") %>' /></td>
                            <td><input type="text" id="txtPeriod" runat="server" value='<%# Eval("Period") %>' /></td>
                            <td><select id="cmbPeriodType" runat="server" DataSource='<%# "Days,Weeks,Months,Years".Split(",".ToCharArray()) %>'></select>
                                <input type="hidden" id="txtPeriodType" runat="server" value='<%# Eval("PeriodType") %>' /></td>
                            <td><textarea id="txtDetails" runat="server" data-templtype='<%# Eval("ItemSlno") %>' Value='<%# Eval("Details") %>'></textarea></td>
                            <td><asp:LinkButton ID="imgDelete" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("Slno") %>' Text="Delete" /></td>
                        </tr>
                    </ItemTemplate>
                    <FooterTemplate>
                        <tr id="trFooter" runat="server">
                            <td><input type="text" id="txtFootDesc" runat="server" />
                                <input type="hidden" id="txtFootItemSerial" runat="server" />
                                <input type="hidden" id="hdnFooterCntrlType" runat="server" />
                                <input type="hidden" id="hdnFooterCntrlFormat" runat="server" /></td>
                            <td><input type="text" id="txtFootPeriod" runat="server" /></td>
                            <td><select id="cmbPeriodType" runat="server" DataSource='<%# "Days,Weeks,Months,Years".Split(",".ToCharArray()) %>'></select></td>
                            <td><textarea id="txtFootItemDesc" runat="server"></textarea></td>
                            <td><asp:LinkButton ID="lnkAddRow" runat="server" CommandName="AddRow" Text="Add" /></td>
                        </tr>
                        </table>
                    </FooterTemplate>
                </asp:Repeater>
                <input type="button" id="btnClear" runat="server" value="Clear" />
                <asp:Button ID="btSave" runat="server" Text="Save" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
