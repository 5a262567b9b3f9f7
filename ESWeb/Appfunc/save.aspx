<%@ Page CodeBehind="save.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.save" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title><%# mRm.GetString("00400") %></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
		<script language="javascript">
		// Takes the period from the boxes of the template's cycle into hidMsTimeInfo, as
		// TimeCombiner writes it, and checks the index and the next-step users before saving.
		function validInput() {
			var f = document.all, v = function (n) { return f(n) ? f(n).value : ""; };
			var y = ["", v("txtYy0"), v("txtYy0"), v("txtYy1"), v("txtYy2"), v("txtYy2"), v("txtYy2"), "", v("txtYy4"), v("txtYy4")][v("hidCycle")];
			if (y != undefined && y != "" && isNaN(y)) { alert("<%# mRm.GetString("00162") %>"); return false; }
			switch (v("hidCycle")) {
				case "1": f("hidMsTimeInfo").value = "yy=" + y; break;
				case "2": f("hidMsTimeInfo").value = "yy=" + y + ",hy=" + v("cboHy"); break;
				case "3": f("hidMsTimeInfo").value = "yy=" + y + ",qq=" + v("cboQq"); break;
				case "4": f("hidMsTimeInfo").value = "yy=" + y + ",mm=" + v("cboMM2"); break;
				case "5": f("hidMsTimeInfo").value = "yy=" + y + ",mm=" + v("cboMM2") + ",hm=" + v("cboMmExt"); break;
				case "6": f("hidMsTimeInfo").value = "yy=" + y + ",mm=" + v("cboMM2") + ",td=" + v("cboMmExt"); break;
				case "7": f("hidMsTimeInfo").value = "ww=" + v("txtWbegin"); break;
				case "8": f("hidMsTimeInfo").value = "yy=" + y + ",mm=" + v("cboMM4") + ",dd=" + v("txtDd"); break;
				case "9": f("hidMsTimeInfo").value = "yy=" + y + ",mm=" + v("cboMM4") + ",dd=" + v("txtDd") + ",ws=" + v("cboWs"); break;
			}
			if (f("optIndex1") && f("optIndex1").checked && v("txtIndex") == "") { alert("<%# mRm.GetString("00401") %>"); return false; }
			var i, n = 0, c = document.getElementsByTagName("input"), s = document.getElementsByTagName("select");
			for (i = 0; i < c.length; i++) if (c[i].type == "checkbox" && c[i].checked) n++;
			if (f("optIndex2") && f("optIndex2").checked && n == 0) { alert("<%# mRm.GetString("00402") %>"); return false; }
			for (i = 0; i < s.length; i++) if (s[i].id.indexOf("cboUser") >= 0 && s[i].value == " ") { alert("<%# mRm.GetString("00403") %>"); return false; }
			return true;
		}
		</script>
		<script language="vbscript">
		' A changed year box i is kept when it holds a year, else it gets the last year back.
		Sub txtYyupd(i)
			Dim t
			Set t = document.all("txtYy" & i)
			If IsNumeric(t.value) And Len(t.value) = 4 Then
				hidYy.value = t.value
			Else
				t.value = hidYy.value
			End If
		End Sub
		' A changed month list i: on the day panel (4) the day is kept within the month.
		Sub cboMmUpd(i)
			hidMm.value = document.all("cboMM" & i).value
			If i = 4 And IsNumeric(txtDd.value) Then
				If CInt(txtDd.value) > Day(DateSerial(hidYy.value, hidMm.value + 1, 0)) Then txtDd.value = Day(DateSerial(hidYy.value, hidMm.value + 1, 0))
			End If
		End Sub
		' Index type i: custom text (1) and the field list (2) can be edited only when chosen.
		Sub optIndexClk(i)
			On Error Resume Next
			txtIndex.disabled = (i <> 1)
			GridlvFld.disabled = (i <> 2)
		End Sub
		</script>
	</HEAD>
	<body>
		<form id="Form1" method="post" runat="server">
			<asp:Panel id="PanelGen" runat="server">
				<TABLE cellSpacing="1" cellPadding="2" border="0">
					<TR>
						<TD><asp:Label id="Label1" runat="server" Text='<%# mRm.GetString("00404") %>'></asp:Label></TD>
						<TD><asp:DropDownList id="cboRtId" runat="server"></asp:DropDownList></TD>
					</TR>
					<TR>
						<TD><%# mRm.GetString("00103") %></TD>
						<TD><asp:TextBox id="txtUserName" runat="server" ReadOnly="True"></asp:TextBox></TD>
					</TR>
					<TR>
						<TD><%# mRm.GetString("00104") %></TD>
						<TD><asp:DropDownList id="cboDept" runat="server"></asp:DropDownList></TD>
					</TR>
					<TR>
						<TD><asp:Label id="Label3" runat="server" Text='<%# mRm.GetString("00111") %>'></asp:Label></TD>
						<TD>
							<asp:Panel id="PanelTime" runat="server">
								<asp:Panel id="Panel0" runat="server" Visible="False">
									<asp:TextBox id="txtYy0" runat="server" Columns="4"></asp:TextBox><%# mRm.GetString("00163") %>
									<asp:DropDownList id="cboHy" runat="server" Visible="False"></asp:DropDownList>
								</asp:Panel>
								<asp:Panel id="Panel1" runat="server" Visible="False">
									<asp:TextBox id="txtYy1" runat="server" Columns="4"></asp:TextBox><%# mRm.GetString("00163") %>
									<asp:DropDownList id="cboQq" runat="server"></asp:DropDownList>
								</asp:Panel>
								<asp:Panel id="Panel2" runat="server" Visible="False">
									<asp:TextBox id="txtYy2" runat="server" Columns="4"></asp:TextBox><%# mRm.GetString("00163") %>
									<asp:DropDownList id="cboMM2" runat="server"></asp:DropDownList>
									<asp:DropDownList id="cboMmExt" runat="server" Visible="False"></asp:DropDownList>
								</asp:Panel>
								<asp:Panel id="Panel3" runat="server" Visible="False">
									<asp:TextBox id="txtWbegin" runat="server" Columns="10"></asp:TextBox>--<asp:TextBox id="txtWend" runat="server" Columns="10" Enabled="False"></asp:TextBox>
								</asp:Panel>
								<asp:Panel id="Panel4" runat="server" Visible="False">
									<asp:TextBox id="txtYy4" runat="server" Columns="4"></asp:TextBox><%# mRm.GetString("00163") %>
									<asp:DropDownList id="cboMM4" runat="server"></asp:DropDownList>
									<asp:TextBox id="txtDd" runat="server" Columns="2"></asp:TextBox>
									<asp:DropDownList id="cboWs" runat="server" Visible="False"></asp:DropDownList>
								</asp:Panel>
								<asp:Panel id="Panel5" runat="server" Visible="False">
									<asp:TextBox id="txtTimeDesc" runat="server"></asp:TextBox>
								</asp:Panel>
								<%# mRm.GetString("00405") %><asp:TextBox id="txtStartDate" runat="server" Columns="10" Enabled="False"></asp:TextBox>
								<%# mRm.GetString("00406") %><asp:TextBox id="txtEndDate" runat="server" Columns="10" Enabled="False"></asp:TextBox>
							</asp:Panel>
						</TD>
					</TR>
				</TABLE>
			</asp:Panel>
			<asp:Panel id="PanelIndex" runat="server">
				<asp:Label id="Label2" runat="server" Text='<%# mRm.GetString("00407") %>'></asp:Label><BR>
				<asp:RadioButton id="optIndex0" runat="server" GroupName="grpIndex" Checked="True" Text='<%# mRm.GetString("00408") %>'></asp:RadioButton>
				<asp:TextBox id="txtIndexDefault" runat="server" Columns="60" ReadOnly="True"></asp:TextBox><BR>
				<asp:RadioButton id="optIndex1" runat="server" GroupName="grpIndex" Text='<%# mRm.GetString("00409") %>'></asp:RadioButton>
				<asp:TextBox id="txtIndex" runat="server" Columns="60" Enabled="False"></asp:TextBox><BR>
				<asp:RadioButton id="optIndex2" runat="server" GroupName="grpIndex" Text='<%# mRm.GetString("00410") %>'></asp:RadioButton>
				<asp:DataGrid id="GridlvFld" runat="server" AutoGenerateColumns="False" Enabled="False" CellPadding="2">
					<Columns>
						<asp:TemplateColumn>
							<ItemTemplate>
								<INPUT id="C" type="checkbox" runat="server" checked='<%# DataBinder.Eval(Container.DataItem, "fld0").Equals("1") %>'>
								<asp:Label id="lblFldId" runat="server" Visible="False" Text='<%# DataBinder.Eval(Container.DataItem, "fld3") %>'></asp:Label>
							</ItemTemplate>
						</asp:TemplateColumn>
						<asp:BoundColumn DataField="fld1"></asp:BoundColumn>
						<asp:BoundColumn DataField="fld2"></asp:BoundColumn>
					</Columns>
				</asp:DataGrid>
				<asp:RadioButton id="optIndex" runat="server" Visible="False"></asp:RadioButton>
				<asp:RadioButton id="RadioButton1" runat="server" Visible="False"></asp:RadioButton>
				<asp:RadioButton id="RadioButton2" runat="server" Visible="False"></asp:RadioButton>
				<asp:CheckBoxList id="chkListIndex" runat="server" Visible="False"></asp:CheckBoxList>
				<asp:DropDownList id="Dropdownlist1" runat="server" Visible="False"></asp:DropDownList>
				<asp:TextBox id="txtYy" runat="server" Visible="False"></asp:TextBox>
				<asp:DropDownList id="cboMM" runat="server" Visible="False"></asp:DropDownList>
			</asp:Panel>
			<asp:Panel id="PanelWf" runat="server">
				<asp:DataGrid id="GridUser" runat="server" AutoGenerateColumns="False" CellPadding="2">
					<Columns>
						<asp:TemplateColumn>
							<ItemTemplate>
								<asp:Label id="lblName" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "fld0") %>'></asp:Label>
							</ItemTemplate>
						</asp:TemplateColumn>
						<asp:TemplateColumn>
							<ItemTemplate>
								<asp:DropDownList id="cboUser" runat="server"></asp:DropDownList>
							</ItemTemplate>
						</asp:TemplateColumn>
					</Columns>
				</asp:DataGrid>
			</asp:Panel>
			<P>
				<asp:LinkButton id="btnSave" runat="server" Text='<%# mRm.GetString("00095") %>'></asp:LinkButton>&nbsp;&nbsp;
				<asp:LinkButton id="btnBack" runat="server" Text='<%# mRm.GetString("00072") %>'></asp:LinkButton>&nbsp;&nbsp;
				<asp:LinkButton id="btnLeave" runat="server" Text='<%# mRm.GetString("00411") %>'></asp:LinkButton>
			</P>
			<INPUT id="hidCycle" type="hidden" runat="server"> <INPUT id="hidMonthBegin" type="hidden" runat="server">
			<INPUT id="hidAcctDay" type="hidden" runat="server"> <INPUT id="hidYy" type="hidden" runat="server">
			<INPUT id="hidHy" type="hidden" runat="server"> <INPUT id="hidQq" type="hidden" runat="server">
			<INPUT id="hidMm" type="hidden" runat="server"> <INPUT id="hidHm" type="hidden" runat="server">
			<INPUT id="hidTd" type="hidden" runat="server"> <INPUT id="hidWw" type="hidden" runat="server">
			<INPUT id="hidDd" type="hidden" runat="server"> <INPUT id="hidWs" type="hidden" runat="server">
			<INPUT id="hidMsTimeInfo" type="hidden" runat="server"> <INPUT id="hidMsTimeDesc" type="hidden" runat="server">
			<INPUT id="hidMbHasNextTask" type="hidden" runat="server"> <INPUT id="hidNotOut" type="hidden" runat="server">
		</form>
	</body>
</HTML>
