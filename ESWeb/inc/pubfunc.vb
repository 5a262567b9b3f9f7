' Shared constants and helpers for the web pages: code numbers for log kinds, report kinds, lookup
' methods, period cycles, access modes, data types and default cell attributes, plus a date helper
' and a drop-down helper. TimeCombiner turns a cycle code and its parts (year, half-year, quarter,
' month, half-month, ten-day, week date, day, shift) into start and end time strings, a key=value
' time tag and a localized description. It uses getMonday for weeks and can shift longer periods
' to an accounting day. setCboByXML fills a DropDownList with optional fixed entries followed by
' the child elements of an XML document, and selects an item by value or text. Both helpers read
' localized strings from a ResourceManager; setCboByXML takes it from the page's Application("RM")
' entry.
Imports System.Xml
Imports System.Resources.ResourceManager
Namespace inc
''' <summary>
''' Module members need no qualification wherever ESWeb.inc is imported, as the password page does
''' with esById.
''' </summary>
Module pubfunc
    'define esLogType
    Public Const esLogOp = 1
    Public Const esLogErr = 2
    Public Const esLogBak = 3
    'define esReportType
    Public Const esRepOther = 0
    Public Const esRepSheet = 1
    Public Const esRepBook = 2
    Public Const esRepReport = 3

    Public Const esColorSelected As Integer = &HC0
    Public Const esColorDefault As Integer = &H80000008
    Public Const esFocusBtnColor As Integer = &HFFFFC8
    'define ESOBOK
    Public Const esBKTemp As String = "T"
    Public Const esBKCase As String = "C"
    Public Const esBKBook As String = "B"
    Public Const esBKWi As String = "W"

    'define objects operation code
    Public Const esMin As Double = &H80000000
    'define objects 的get方法
    Public Const esById As Integer = &H1
    Public Const esByName = &H2
    Public Const esByNo = &H3
    Public Const esByRt = &H4
    '用于左右分析时，取上期数
    Public Const esByPattern = &H3
    Public Const esByLogin = &H3

    'define esCycle
    Public Const esCycleYear As Integer = 1
    Public Const esCycleSemiYear As Integer = 2
    Public Const esCycleQuarter As Integer = 3
    Public Const esCycleMonth As Integer = 4
    Public Const esCycleSemiMonth As Integer = 5
    Public Const esCycleTenDay As Integer = 6
    Public Const esCycleWeek As Integer = 7
    Public Const esCycleDay As Integer = 8
    Public Const esCycleWorkShift = 9
    Public Const esCycleNo As Integer = 0
    'define esTimeType
    Public Const esRepGenMonth As Integer = 0
    Public Const esRepFinMonth As Integer = 1
    'define esStateType
    Public Const esRTStateStop As Integer = 0
    Public Const esRTStateUse As Integer = 1
    'define Access Mode
    Public Const esACWrite As Integer = 1
    Public Const esACRead As Integer = 2
    Public Const esACCreate As Integer = 3
    Public Const esACDesign As Integer = 4
    Public Const esGiveTo As Integer = 1
    Public Const esGetFrom As Integer = 2
    'define dataType
    Public Const esDTStateInitial As Integer = 0
    Public Const esDTStateCreated As Integer = 1
    Public Const esDTStateStop As Integer = 2

    Public Const esTypeNum As Integer = 1
    Public Const esTypeString As Integer = 2
    Public Const esTypeDate As Integer = 3
    Public Const esTypeLogic As Integer = 4
    Public Const esTypeVar As Integer = 5
    Public Const esTypeNone As Integer = 0

    '相关性
    Public Const esGlWord As Integer = 1
    Public Const esGlSubject As Integer = 2

    'define report style
    Public Const esStyleSimple = 0
    Public Const esStyleByRow = 1
    Public Const esStyleByCol = 2
    Public Const esStyleCross = 3

    Public Const CFtr_assigned = 0
    Public Const CFtr_fixed = 1
    Public Const CFtr_calculated = 2

    'define wiState
    Public Const wiState_wait As Integer = 0
    Public Const wiState_open As Integer = 1
    Public Const wiState_close As Integer = 2

    'define attribute
    Public Const AttRn As Integer = 1
    Public Const AttCn As Integer = 1
    Public Const AttAutowrap As Integer = 0
    Public Const AttFont = "ËÎÌå"
    Public Const AttFontsize = "10pt"
    Public Const AttAlign = "left"
    Public Const AttValign = "bottom"
    Public Const AttClass = "td0000"
    Public Const AttBgcolor = "#FFFFFF"
    Public Const AttFontcolor = "#000000"

    ''' <summary>
    ''' Returns the Monday of the week that holds baseDate. DatePart with a Sunday week start
    ''' numbers Sunday as 1 through Saturday as 7, so a Sunday moves forward one day to the next
    ''' Monday, while other days move back.
    ''' </summary>
    Function getMonday(ByVal baseDate As Date) As Date
        Dim AdjDate As Date
        Select Case DatePart("w", baseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Case 1
                AdjDate = DateAdd("d", 1, baseDate)
            Case 2
                AdjDate = baseDate
            Case Else
                ' Adds 2 minus the weekday, which is zero or negative here; for a Saturday (7) it
                ' adds -5 days, which lands on the Monday before it.
                AdjDate = DateAdd("d", 2 - DatePart("w", baseDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), baseDate)
        End Select
        Return AdjDate
    End Function
    Function TimeCombiner(ByVal rm As Resources.ResourceManager, ByVal cycle As Integer, ByVal cycleType As Integer, ByVal AcctDay As Integer, ByVal yy As Integer, ByVal hy As Integer, ByVal qq As Integer, ByVal mm As Integer, ByVal hm As Integer, ByVal td As Integer, ByVal ww As Date, ByVal dd As Integer, ByVal ws As Integer, ByRef StartTime As String, ByRef EndTime As String, ByRef timeInfo As String, ByRef timeDesc As String) As Boolean
        '功能：返回时标970603指定的起始时间和终止时间
        '参数：cycleType=0:标准周期,=1:起始日 cycleType=1时有效
        '返回值：起止时间，时标信息，时标说明
        '          cycleType=0:标准周期,=1:起始日
        '说明：返回时标970603指定的起始时间和终止时间，
        '　　如果cycleType=0,以每年的1月1号，7月1号，每季的第一天，月度的1号，旬的1，10，20号，星期的星期一为起始日
        '      如果cycleType=1,以AcctDay的下一天为起始日
        '      如果cycleType=2,以下一个工作日为起始日
        Dim startDate, endDate As Date
        Dim temp As Date
        ' An accounting day of 30 or more forces standard calendar periods, so with AcctDay=31 a
        ' month still runs from the 1st to its last day.
        If AcctDay >= 30 Then cycleType = 0
        Select Case cycle
            Case esCycleYear
                ' Each cycle throws a localized exception when a part it needs is zero; the
                ' function never returns False.
                If yy = 0 Then Throw New Exception(rm.GetString("00162"))
                startDate = DateSerial(yy, 1, 1)
                timeInfo = "yy=" & yy
                timeDesc = yy & rm.GetString("00163")
            Case esCycleSemiYear
                If yy = 0 Or hy = 0 Then Throw New Exception(rm.GetString("00171"))
                ' hy=2 gives month (2-1)*6+1 = 7, so the second half-year starts on July 1.
                startDate = DateSerial(yy, ((hy - 1) * 6 + 1), 1)
                timeInfo = "yy=" & yy & ",hy=" & hy
                If hy = 1 Then
                    timeDesc = yy & rm.GetString("00163") & rm.GetString("00130")
                Else
                    timeDesc = yy & rm.GetString("00163") & rm.GetString("00131")
                End If
            Case esCycleQuarter
                If yy = 0 Or qq = 0 Then Throw New Exception(rm.GetString("00164"))
                '季=1:（1-1,1-2,1-3）=2:(4-1,4-2,4-3)=3:(7-1,7-2,7-3)=4:(10-1,10-2,10-3)
                startDate = DateSerial(yy, 3 * (qq - 1) + 1, 1)
                timeInfo = "yy=" & yy & ",qq=" & qq
                timeDesc = publicCls.rmFunc(rm.GetString("00172"), yy, qq)
            Case esCycleMonth
                If yy = 0 Or mm = 0 Then Throw New Exception(rm.GetString("00166"))
                startDate = DateSerial(yy, mm, 1)
                timeInfo = "yy=" & yy & ",mm=" & mm
                timeDesc = publicCls.rmFunc(rm.GetString("00173"), yy, mm)
            Case esCycleSemiMonth
                If yy = 0 Or mm = 0 Or hm = 0 Then Throw New Exception(rm.GetString("00166"))
                ' hm=2 gives day (2-1)*15+1 = 16, so the second half-month starts on the 16th.
                startDate = DateSerial(yy, mm, (hm - 1) * 15 + 1)
                timeInfo = "yy=" & yy & ",mm=" & mm & ",hm=" & hm
                If hm = 1 Then
                    timeDesc = publicCls.rmFunc(rm.GetString("00174"), yy, mm)
                Else
                    timeDesc = publicCls.rmFunc(rm.GetString("00175"), yy, mm)
                End If
            Case esCycleTenDay
                If yy = 0 Or mm = 0 Or td = 0 Then Throw New Exception(rm.GetString("00167"))
                ' td=3 gives day 1+(3-1)*10 = 21, so the third ten-day period starts on the 21st.
                startDate = DateSerial(yy, mm, 1 + (td - 1) * 10)
                timeInfo = "yy=" & yy & ",mm=" & mm & ",td=" & td
                ' A td outside 1 to 3 leaves timeDesc as the caller passed it in.
                Select Case td
                    Case 1
                        timeDesc = publicCls.rmFunc(rm.GetString("00176"), yy, mm)
                    Case 2
                        timeDesc = publicCls.rmFunc(rm.GetString("00177"), yy, mm)
                    Case 3
                        timeDesc = publicCls.rmFunc(rm.GetString("00178"), yy, mm)
                End Select
            Case esCycleWeek
                If Not IsDate(ww) Then Throw New Exception(rm.GetString("00168"))
                ' Because getMonday rolls a Sunday forward, a Sunday ww yields the week that
                ' begins the next day.
                startDate = getMonday(ww)
                timeInfo = "ww=" & startDate
                timeDesc = startDate & "--" & DateAdd("d", 6, startDate)
            Case esCycleDay
                If yy = 0 Or mm = 0 Or dd = 0 Then Throw New Exception(rm.GetString("00169"))
                startDate = DateSerial(yy, mm, dd)
                timeInfo = "yy=" & yy & ",mm=" & mm & ",dd=" & dd
                timeDesc = publicCls.rmFunc(rm.GetString("00179"), yy, mm, dd)

            Case esCycleWorkShift '班
                If yy = 0 Or mm = 0 Or dd = 0 Then Throw New Exception(rm.GetString("00169"))
                startDate = DateSerial(yy, mm, dd)
                timeInfo = "yy=" & yy & ",mm=" & mm & ",dd=" & dd & ",ws=" & ws
                timeDesc = publicCls.rmFunc(rm.GetString("00179"), yy, mm, dd)
                Select Case ws
                    Case 1
                        timeDesc = timeDesc & Space(1) & rm.GetString("00142")
                    Case 2
                        timeDesc = timeDesc & Space(1) & rm.GetString("00143")
                    Case 3
                        timeDesc = timeDesc & Space(1) & rm.GetString("00144")
                End Select
            Case esCycleNo
                '当前工作期间
                startDate = Today.ToShortDateString
                timeInfo = ""
                timeDesc = startDate
        End Select
        ' A cycle outside the listed cases leaves startDate and endDate at the Date default, and
        ' timeInfo and timeDesc as passed in.
        Select Case cycle
            Case esCycleYear
                endDate = DateAdd("d", -1, DateAdd("yyyy", 1, startDate))
            Case esCycleSemiYear
                endDate = DateAdd("d", -1, DateAdd("m", 6, startDate))
            Case esCycleQuarter
                endDate = DateAdd("d", -1, DateAdd("q", 1, startDate))
            Case esCycleMonth
                endDate = DateAdd("d", -1, DateAdd("m", 1, startDate))
            Case esCycleSemiMonth
                ' The second half runs to the month's last day.
                endDate = DateAdd("d", -1, IIf(hm = 1, DateAdd("d", 15, startDate), DateSerial(yy, mm + 1, 1)))
            Case esCycleTenDay
                ' The third ten days run to the month's last day.
                endDate = DateAdd("d", -1, IIf(td < 3, DateAdd("d", 10, startDate), DateSerial(yy, mm + 1, 1)))
            Case esCycleWeek
                ' Adding one week and taking off a day ends the week on Sunday: a Monday March 6
                ' start ends on March 12.
                endDate = DateAdd("d", -1, DateAdd("ww", 1, startDate))
            ' Day, work-shift and current working periods cover a single calendar day.
            Case esCycleDay, esCycleNo
                endDate = startDate
            Case esCycleWorkShift
                endDate = startDate
        End Select
        ' Only year, half-year, quarter and month cycles shift to the accounting day: the period
        ' starts the day after it in the month before and ends on it in its last month. For
        ' example, with AcctDay=25 the March month starts on Feb 26 and ends on Mar 25. DateSerial
        ' carries a day that the month lacks into the next: with AcctDay=28 in 2023 the February
        ' month ends on Feb 28 and the March month starts on Mar 1.
        If cycle = esCycleYear Or cycle = esCycleSemiYear Or cycle = esCycleQuarter Or cycle = esCycleMonth Then
            ' A year cycle is shifted as well: with AcctDay=25 and yy=2023, the year runs from Dec
            ' 26, 2022 to Dec 25, 2023.
            If cycleType = 1 Then
                temp = DateAdd("m", -1, startDate)
                startDate = DateSerial(Year(temp), Month(temp), AcctDay + 1)
                endDate = DateSerial(Year(endDate), Month(endDate), AcctDay)
            End If
        End If
        ' Shifts split the day into three eight-hour blocks: ws=1 covers 0:00 to 7:59:59, ws=2
        ' covers 8:00 to 15:59:59 and ws=3 covers 16:00 to 23:59:59. Any other ws leaves StartTime
        ' and EndTime as passed in.
        If cycle = esCycleWorkShift Then
            Select Case ws
                Case 1
                    StartTime = startDate.ToShortDateString & " 0:0:0"
                    EndTime = endDate.ToShortDateString & " 7:59:59"
                Case 2
                    StartTime = startDate.ToShortDateString & " 8:0:0"
                    EndTime = endDate.ToShortDateString & " 15:59:59"
                Case 3
                    StartTime = startDate.ToShortDateString & " 16:0:0"
                    EndTime = endDate.ToShortDateString & " 23:59:59"
            End Select
        Else
            ' The date part follows the current culture's short date format, and the time is
            ' appended as literal text.
            StartTime = startDate.ToShortDateString & " 0:0:0"
            EndTime = endDate.ToShortDateString & " 23:59:59"
        End If
        Return True
    End Function
    ''' <summary>
    ''' 设置Combo的项目
    ''' </summary>
    ''' <param name="strBlank">是否需要添加空行,多空行：逗号分隔,一个空行：text</param>
    ''' <param name="strItemFormat">项目格式描述,值（代码）在前，文本在后，例如：No,Name</param>
    ''' <param name="val">系统指定的默认选择值,如果没有指定,默认选择序列中第一个</param>
    ''' <param name="text">系统指定的默认选择值,如果没有指定,默认选择序列中第一个</param>
    Public Sub setCboByXML(ByRef cbo As System.Web.UI.WebControls.DropDownList, _
                                    ByVal strXML As String, _
                                    Optional ByVal strBlank As String = "", _
                                    Optional strItemFormat As String = "", _
                                    Optional ByVal val As String = "", _
                                    Optional ByVal text As String = "")
        '在combo中填川XML数据,strItemFormat 如“Name,Code”，格式不是固定
        '比如根据环保的要求,增加一个名为 IdName的属性名
        Dim i As Integer, N As Integer, ub As Integer, strArr As Object
        Dim child As XmlElement, aChild As XmlNode, xmlDoc As XmlDocument
        Dim mRm As Resources.ResourceManager
        ' Requires the application to have stored a ResourceManager under "RM"; its strings give
        ' the placeholder item and the format error.
        mRm = cbo.Page.Application("RM")
        Dim l As New Web.UI.WebControls.ListItem

        '缺省设为0
        '要将combo清空,否则会出现重复内容.
        '因为CBO.selectindex=i+ub..所以要将items清空并从第一个开始读.
        ub = 0
        cbo.Items.Clear()
        Dim textTag, valueTag As String
        Dim strTypeArr As Object
        If strBlank <> "" Then
            strArr = Split(strBlank, ",") '多空行，逗号分隔
            ub = strArr.Length
            For i = 0 To ub - 1
                ' Each fixed entry is either "value:text" or plain text; a plain entry becomes an
                ' item whose text and value are both that string.
                strTypeArr = Split(strArr(i), ":")
                If strTypeArr.length = 2 Then
                    l = New Web.UI.WebControls.ListItem(strTypeArr(1), strTypeArr(0))
                    cbo.Items.Add(l)
                ElseIf strTypeArr.length = 1 Then
                    cbo.Items.Add(strTypeArr(0))
                End If

                ' These checks do not require val or text to be non-empty, so an empty val selects
                ' a fixed entry whose value is empty. A later match overrides an earlier one.
                If val = cbo.Items(i).Value Then cbo.SelectedIndex = i
                If text = cbo.Items(i).Text Then cbo.SelectedIndex = i
            Next i
        End If
        ' An empty XML string discards the fixed entries as well and leaves a single placeholder
        ' item with an empty value.
        If strXML = "" Then
            cbo.Items.Clear()
            l = New Web.UI.WebControls.ListItem
            With l
                .Value = ""
                .Text = mRm.GetString("00062")
            End With
            cbo.Items.Add(l)
            Exit Sub
        End If
        xmlDoc = New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities that the text refers
        ' to.
        xmlDoc.XmlResolver = Nothing
        ' "No,Name" reads the value from the No attribute and the text from Name. A single name
        ' supplies both, and three or more names throw. The empty default splits into one empty
        ' name.
        strArr = Split(strItemFormat, ",")
        If strArr.Length = 2 Then
            valueTag = strArr(0)
            textTag = strArr(1)
        ElseIf strArr.Length = 1 Then
            valueTag = strArr(0)
            textTag = strArr(0)
        Else
            Throw New Exception(mRm.GetString("00180"))
        End If
        Try
            xmlDoc.LoadXml(strXML)
            ' Each child of the root element becomes one item, read by attribute name; for example
            ' <r><i No="1" Name="A"/></r> adds an item with text A and value 1.
            child = xmlDoc.DocumentElement
            N = child.ChildNodes.Count

            For i = 0 To N - 1
                aChild = child.ChildNodes(i)
                l = New Web.UI.WebControls.ListItem(aChild.Attributes(textTag).Value, aChild.Attributes(valueTag).Value)
                cbo.Items.Add(l)
                ' The index is offset by the fixed entries: with strBlank "0:All" (ub=1), a match
                ' on the third XML child (i=2) selects index 3. A text match is checked after the
                ' value match, so it wins when the two differ.
                If val <> "" And val = aChild.Attributes(valueTag).Value Then cbo.SelectedIndex = i + ub
                If text <> "" And text = aChild.Attributes(textTag).Value Then cbo.SelectedIndex = i + ub
            Next i
        Catch Exc As XmlException
            errWindow.errDebug(cbo.Page, Exc.LineNumber, Exc.Message, True)
        End Try
    End Sub

End Module
End Namespace
