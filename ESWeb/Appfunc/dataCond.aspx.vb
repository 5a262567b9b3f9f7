' Builds a query-condition form from the tables and fields of the report in Session("repref"),
' restores the last saved conditions, and saves the checked ones as XML before returning to
' dataQuery.aspx. setTConds adds a header row for each table, then calls newTCondRow for each
' field to add a row with a checkbox, an operator list and two value boxes. setTCondValue reads
' the XML in Session("DataCond") back into these controls. newXML writes checked rows into the
' same XML shape, so the two must agree on control ID prefixes and attribute names.
Imports System.Xml
Imports System.Web.UI.WebControls

Namespace Appfunc
    Public Class dataCond
        Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code "
        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents btnQry As System.Web.UI.WebControls.LinkButton
        ''' <summary>
        ''' Validators added in newTCondRow show only "*" beside the box, so their full ErrorMessage
        ''' text appears in this summary.
        ''' </summary>
        Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
        Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
        Protected WithEvents tCond As System.Web.UI.WebControls.Table

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()

            ' The resource manager is loaded here because Init runs before Load, and newTCondRow
            ' needs mRm for operator labels and validator messages.
            mRm = CType(Application.Item("RM"), Resources.ResourceManager)
            If mRm Is Nothing Then
                errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Else
                btnQry.Text = mRm.GetString("00071")
                btnBack.Text = mRm.GetString("00072")
            End If
        End Sub

#End Region
        ''' <summary>
        ''' Row counter whose value becomes the suffix of every control ID in a field row; it starts
        ''' at 0 on each new page instance.
        ''' </summary>
        Private mRowIndex As Int32 = 0
        Public mRm As Resources.ResourceManager

        ''' <summary>
        ''' The table is rebuilt on every request, postbacks included, with the same IDs, so posted
        ''' checkbox, list and text values map back onto these controls before btnQry_Click reads
        ''' them.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here
            setTConds(Session("repref"))
            ' Saved conditions are applied only on the first load; on a postback they would
            ' overwrite what the user just entered.
            If Not IsPostBack Then
                If Session("DataCond") IsNot Nothing Then
                    If Session("DataCond") <> "" Then '保存的上一次查询条件
                        setTCondValue(Session("DataCond"))
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Clears tCond and adds one header row plus one row per field for each table the template
        ''' returns; connection or lookup failures go to errWindow.errDebug instead of building
        ''' rows.
        ''' </summary>
        Public Sub setTConds(ByVal repref As String)
            tCond.Controls.Clear()
            Dim intTable As Integer
            Dim aTable As ESData.ESTable
            Dim aTables As ESData.ESTables
            Dim aTemp As New ESSvr.Template
            If Not aTemp.Connect(Session("ServerName"), Session("DBName")) Then
                errWindow.errDebug(Me, CStr(aTemp.ErrNumber - vbObjectError), aTemp.ErrDescription, True)
            Else
                aTables = aTemp.GetTables(repref, 1, -1)
                If aTables Is Nothing Then
                    errWindow.errDebug(Me, CStr(aTemp.ErrNumber - vbObjectError), aTemp.ErrDescription, True)
                Else
                    ' With no tables, tCond stays empty and the restore and save loops find no
                    ' rows.
                    If aTables.Count() = 0 Then Exit Sub
                    For intTable = 1 To aTables.Count
                        aTable = aTables.Item(intTable)
                        Call newTCond(aTable)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Adds a one-cell header row holding the table name, then a row for each field in order.
        ''' </summary>
        Public Sub newTCond(ByVal Tab As ESData.ESTable)
            Dim intField As Integer
            Dim newTableRow As New TableRow
            Dim newTableCell As New TableCell
            With newTableCell
                .Text = Tab.Name
                .BackColor = Drawing.Color.FromName("#FFFF99")
                ' Spanning the four field columns leaves the header with a single cell, which
                ' setTCondValue and newXML use to tell headers from field rows.
                .ColumnSpan = 4
                .HorizontalAlign = HorizontalAlign.Center
                .Font.Bold = True
            End With
            newTableRow.Cells.Add(newTableCell)
            tCond.Rows.Add(newTableRow)

            ' 输出所有字段
            mRowIndex += 1
            For intField = 1 To Tab.Fields.Count
                newTCondRow(Tab, Tab.Fields.Item(intField))
                mRowIndex += 1
            Next
        End Sub
        ''' <summary>
        ''' Row cells are field checkbox, operator list, first value box and second value box; only
        ''' the first value box is usually needed, and the second exists for "between".
        ''' </summary>
        Public Sub newTCondRow(ByVal Tab As ESData.ESTable, ByVal Fld As ESData.ESField)
            Dim newTableRow As New TableRow
            Dim newTableCell As New TableCell
            Dim newCheckBox As New CheckBox
            With newCheckBox
                .ID = "chkfldName_" & mRowIndex
                .Text = Fld.FldName
            End With
            newTableCell.Controls.Add(newCheckBox)
            newTableRow.Cells.Add(newTableCell)

            newTableCell = New TableCell
            Dim newDDL As New DropDownList
            Dim strTemp As String
            With newDDL
                .ID = "cboop_" & mRowIndex
                .Page = Me
                ' Operators are a comma-separated list; "between" and "like" each carry a
                ' localized resource string after a colon.
                strTemp = "=,<>,>,>=,<,<=,between:" & mRm.GetString("00039") _
                    & ",like:" & mRm.GetString("00073")
            End With
            publicCls.CreateDropListBydef(newDDL, strTemp, "")
            newTableCell.Controls.Add(newDDL)
            newTableRow.Cells.Add(newTableCell)

            newTableCell = New TableCell
            Dim newText As New TextBox
            Dim newTextID As String
            newTextID = "txtv1_" & mRowIndex
            With newText
                .ID = newTextID
            End With
            newTableCell.Controls.Add(newText)
            ' Numeric fields get a Double type check and date fields a Date type check; any other
            ' base type gets no validator, and an empty box is not checked.
            Select Case Fld.BaseType
                Case esTypeNum
                    Dim NewValidate As New CompareValidator
                    With NewValidate
                        .ID = "cpv1_" & mRowIndex
                        .Text = "*"
                        .ErrorMessage = "[" & Tab.Name & "] - [" & Fld.FldName & "] " & mRm.GetString("00074")
                        .Display = ValidatorDisplay.Dynamic
                        .ControlToValidate = newTextID
                        .Operator = ValidationCompareOperator.DataTypeCheck
                        .Type = ValidationDataType.Double
                        .Enabled = True
                        .Visible = True
                    End With
                    newTableCell.Controls.Add(NewValidate)
                Case esTypeDate
                    Dim NewValidate As New CompareValidator
                    With NewValidate
                        .ID = "cpv1_" & mRowIndex
                        .Text = "*"
                        .Display = ValidatorDisplay.Dynamic

                        .ErrorMessage = "[" & Tab.Name & "] - [" & Fld.FldName & "] " & _
                            publicCls.rmFunc(mRm.GetString("00075"), New String() {Today.ToShortDateString})
                        .ControlToValidate = newTextID
                        .Operator = ValidationCompareOperator.DataTypeCheck
                        .Type = ValidationDataType.Date
                        .Enabled = True
                        .Visible = True
                    End With
                    newTableCell.Controls.Add(NewValidate)
            End Select
            newTableRow.Cells.Add(newTableCell)

            newTableCell = New TableCell
            newText = New TextBox
            newTextID = "txtv2_" & mRowIndex
            With newText
                .ID = newTextID
            End With
            newTableCell.Controls.Add(newText)
            Select Case Fld.BaseType
                Case esTypeNum
                    Dim NewValidate As New CompareValidator
                    With NewValidate
                        .ID = "cpv2_" & mRowIndex
                        .Text = "*"
                        .Display = ValidatorDisplay.Dynamic
                        .ErrorMessage = "[" & Tab.Name & "] - [" & Fld.FldName & "] " & mRm.GetString("00076")
                        .ControlToValidate = newTextID
                        .Operator = ValidationCompareOperator.DataTypeCheck
                        .Type = ValidationDataType.Double
                        .Enabled = True
                        .Visible = True
                    End With
                    newTableCell.Controls.Add(NewValidate)
                Case esTypeDate
                    Dim NewValidate As New CompareValidator
                    With NewValidate
                        .ID = "cpv2_" & mRowIndex
                        .Text = "*"
                        .Display = ValidatorDisplay.Dynamic
                        .ErrorMessage = "[" & Tab.Name & "] - [" & Fld.FldName & "] " & _
                            publicCls.rmFunc(mRm.GetString("00077"), New String() {Today.ToShortDateString})
                        .ControlToValidate = newTextID
                        .Operator = ValidationCompareOperator.DataTypeCheck
                        .Type = ValidationDataType.Date
                        .Enabled = True
                        .Visible = True
                    End With
                    newTableCell.Controls.Add(NewValidate)
            End Select
            newTableRow.Cells.Add(newTableCell)
            tCond.Rows.Add(newTableRow)
        End Sub
        ''' <summary>
        ''' Walks tCond and, for each field row with a matching cond element, checks the box and
        ''' fills the operator and both values; LoadXml throws on malformed XML.
        ''' </summary>
        Public Sub setTCondValue(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlRoot As XmlElement
            Dim condNode As XmlNode
            Dim attName As String
            Dim strTableName As String = ""
            Dim i, j As Integer
            xmlDoc.LoadXml(strXML)
            xmlRoot = xmlDoc.DocumentElement
            For i = 0 To tCond.Rows.Count - 1
                Dim TblRow As TableRow = tCond.Rows(i)
                ' Header rows set the current table name, which applies to every field row below
                ' them until the next header.
                If TblRow.Cells.Count = 1 Then
                    strTableName = TblRow.Cells(0).Text
                Else
                    ' The row index i doubles as the ID suffix, which holds because mRowIndex
                    ' tracked row positions while the rows were built.
                    condNode = xmlRoot.SelectSingleNode("cond[@tabName='" & strTableName & "'][@fldName='" & _
                        CType(TblRow.FindControl("chkfldName_" & i), CheckBox).Text & "']")
                    If Not condNode Is Nothing Then
                        CType(TblRow.FindControl("chkfldName_" & i), CheckBox).Checked = True
                        For j = 0 To condNode.Attributes.Count - 1
                            ' Attribute names are lower-cased before matching, so only op, v1 and
                            ' v2 are applied; tabName and fldName were already matched by the
                            ' query.
                            attName = condNode.Attributes.Item(j).Name.ToLower
                            If attName = "op" Then
                                Call publicCls.SetDropListValue(CType(TblRow.FindControl("cboop_" & i), DropDownList), condNode.Attributes.Item(j).Value, "[noText]")
                            ElseIf attName = "v1" Then
                                CType(TblRow.FindControl("txtv1_" & i), TextBox).Text = condNode.Attributes.Item(j).Value
                            ElseIf attName = "v2" Then
                                CType(TblRow.FindControl("txtv2_" & i), TextBox).Text = condNode.Attributes.Item(j).Value
                            End If
                        Next
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Saves the current conditions to the session before redirecting, so dataQuery.aspx sees
        ''' them.
        ''' </summary>
        Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.Click
            Call newXML()
            Response.Redirect("dataQuery.aspx?ifHasCond=1")
        End Sub
        ''' <summary>
        ''' Produces &lt;conds&gt; with one &lt;cond&gt; per checked row, carrying tabName, fldName,
        ''' op, v1 and v2; with nothing checked it stores "&lt;conds /&gt;", which setTCondValue
        ''' later reads as no matches.
        ''' </summary>
        Public Sub newXML()
            Dim xmlDoc As New XmlDocument
            Dim xmlRoot As XmlElement
            Dim condElement As XmlElement
            Dim condAttribute As XmlAttribute
            xmlRoot = xmlDoc.CreateElement("conds")
            Dim strTableName As String = ""
            Dim strFieldValue As String
            For i As Integer = 0 To tCond.Rows.Count - 1
                Dim TblRow As TableRow = tCond.Rows(i)
                If TblRow.Cells.Count = 1 Then
                    strTableName = TblRow.Cells(0).Text
                ElseIf CType(TblRow.FindControl("chkfldName_" & i), CheckBox).Checked Then

                    condElement = xmlDoc.CreateElement("cond")
                    condAttribute = xmlDoc.CreateAttribute("tabName")
                    condAttribute.Value = strTableName
                    condElement.Attributes.Append(condAttribute)

                    Dim myTable As TableCell
                    For Each myTable In TblRow.Cells
                        For Each myControl As Object In myTable.Controls
                            ' Controls are told apart by type name; CompareValidator matches none
                            ' of these, gets Nothing and adds no attribute.
                            If myControl.GetType().Name.ToLower = "checkbox" Then
                                strFieldValue = CType(myControl, CheckBox).Text
                            ElseIf myControl.GetType().Name.ToLower = "dropdownlist" Then
                                strFieldValue = CType(myControl, DropDownList).SelectedItem.Value
                            ElseIf myControl.GetType().Name.ToLower = "textbox" Then
                                strFieldValue = CType(myControl, TextBox).Text
                            Else : strFieldValue = Nothing
                            End If

                            If Not strFieldValue Is Nothing Then
                                ' The attribute name is the ID text between the three-letter
                                ' prefix and the underscore: "chkfldName_5" has its underscore at
                                ' 10, giving Substring(3, 7) = "fldName", and "cboop_5" gives
                                ' Substring(3, 2) = "op".
                                condAttribute = xmlDoc.CreateAttribute(myControl.id.ToString.Substring(3, myControl.id.ToString.IndexOf("_") - 3))
                                condAttribute.Value = strFieldValue
                                condElement.Attributes.Append(condAttribute)
                            End If
                        Next
                    Next

                    xmlRoot.AppendChild(condElement)
                End If
            Next
            ' Only the root's markup is kept; the root is never attached to xmlDoc, which OuterXml
            ' does not need.
            Session("DataCond") = xmlRoot.OuterXml
        End Sub

        Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
            ' Returns without calling newXML, so Session("DataCond") keeps whatever was saved
            ' before.
            Response.Redirect("dataQuery.aspx?ifHasCond=1")
        End Sub
    End Class
End Namespace
