<%@ Page Language="C#" AutoEventWireup="true" Inherits="ZalveZo.Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:Wizard ID="Wizard1" runat="server" DisplaySideBar="false"
                    OnActiveStepChanged="Wizard1_ActiveStepChanged" OnFinishButtonClick="OnFinishButtonClick">
                    <WizardSteps>
                        <asp:WizardStep ID="stepWelcome" runat="server" Title="Welcome">
                            <p><asp:Label ID="lblWelcome" runat="server" /></p>
                            <p><asp:Label ID="lblTrialMode" runat="server" Text="Trial mode" /></p>
                            <p><asp:Label ID="lblDaysLeft" runat="server" /></p>
                            <p><asp:Label ID="lblPurchaseLink" runat="server" /></p>
                            <p><asp:HyperLink ID="lnkPurchaseLink" runat="server" Target="_blank" /></p>
                        </asp:WizardStep>
                        <asp:WizardStep ID="stepEnterSerial" runat="server" Title="License key">
                            <p><asp:Label ID="lblLicenseKey" runat="server" Text="License key:" AssociatedControlID="tbLicenseKey" />
                               <asp:TextBox ID="tbLicenseKey" runat="server" Columns="40" /></p>
                            <p><asp:Label ID="lblEnterSerial" runat="server" /></p>
                        </asp:WizardStep>
                        <asp:WizardStep ID="stepManageUsers" runat="server" Title="Users" StepType="Finish">
                            <p><asp:Label ID="lblPleaseSpecifyUsers" runat="server" Text="Please specify the users who may use this license." /></p>
                            <p><asp:Label ID="lblDisplayUsedLicenses" runat="server" Text="Used licenses:" /> <asp:Label ID="lblUsedLicenses" runat="server" /></p>
                            <p><asp:Label ID="lblDisplayTotalLicenses" runat="server" Text="Total licenses:" /> <asp:Label ID="lblTotalLicenses" runat="server" /></p>
                            <p><asp:Label ID="lblDisplayLicenseExpire" runat="server" Text="License duration:" /> <asp:Label ID="lblLicenseExpire" runat="server" /></p>
                            <p><asp:Label ID="lblUser" runat="server" Text="User:" AssociatedControlID="cbUsers" />
                               <asp:DropDownList ID="cbUsers" runat="server" />
                               <asp:Button ID="btnAdd" runat="server" Text="Add" OnClick="btnAdd_Click" />
                               <asp:Button ID="btnDelete" runat="server" Text="Delete" OnClick="btnDelete_Click" /></p>
                            <asp:GridView ID="GridView1" runat="server" AutoGenerateSelectButton="true" OnRowCreated="GridView1_RowCreated">
                                <SelectedRowStyle BackColor="#CCDDFF" />
                            </asp:GridView>
                        </asp:WizardStep>
                    </WizardSteps>
                </asp:Wizard>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
