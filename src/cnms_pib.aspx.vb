Option Explicit On
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace ASP
    ''' <summary>
    ''' Page whose whole response is a pre-flight information bulletin written straight to Response.
    ''' Render calls pib_html, which reads the selection from the query string, queries the NOTAM,
    ''' SNOWTAM and SVC tables over one OLE DB connection, and writes HTML as it goes.
    ''' </summary>
    Public Class cnms_pib_aspx
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Runs before any request processing. The very large ScriptTimeout (in seconds) keeps the
        ''' server from stopping a long bulletin. AspCompatMode runs the page on a single-threaded
        ''' apartment thread.
        ''' </summary>
        Public Sub New()
            Server.ScriptTimeout = 30000000
            AspCompatMode = True
        End Sub

        ''' <summary>
        ''' GB2312 encoding is needed because the headings and labels written by pib_html are
        ''' Chinese text. ValidateInput turns on request validation for the query-string values read
        ''' later, so a value that looks like markup raises an exception when it is read instead of
        ''' reaching the page.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ResponseEncoding = "gb2312"
            EnableViewStateMac = True
            Request.ValidateInput()
        End Sub

        ''' <summary>
        ''' Replaces the normal render step entirely. MyBase.Render is not called, so nothing from
        ''' the page template or controls is output, and the response holds only what pib_html
        ''' writes. Expires = 0 makes the bulletin expire at once, so a browser fetches a fresh
        ''' copy.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Response.Expires = 0
            pib_html()
        End Sub

        ''' <summary>
        ''' Doubles every single quote so a value can sit inside a single-quoted SQL or
        ''' DataTable.Select literal without ending it early; for example, O'K becomes O''K. It
        ''' changes nothing else in the value.
        ''' </summary>
        Private Shared Function SqlQuote(ByVal value As String) As String
            Return Replace(value, "'", "''")
        End Function

        ''' <summary>
        ''' Builds the whole bulletin in one pass: the header block, then each requested location's
        ''' NOTAMs and SNOWTAMs, then the SVC messages, then an end marker. Inside the location
        ''' loop, control moves by GoTo labels. loopfirincludead re-enters a FIR once for each of
        ''' its aerodromes, and loopfirstart is where every pass builds its filters. nextrowget
        ''' skips a location's NOTAM query, nextrowget2 skips one row, and nextlocation ends an
        ''' iteration.
        ''' </summary>
        Public Sub pib_html()
            ' Several strings are reused for unrelated values. tmp_appre_code and telex_serial
            ' hold the printed location list first, then a NOTAM's latitude and longitude, then
            ' its F and G items, and in the SVC part a record key and an SVC number. Check the
            ' latest assignment before relying on one.
            Dim notamtype, location_code, tmp_appre_code As String
            Dim telex_serial, brkno As String
            Dim rownum, i As Integer
            Dim rownum2 As Integer
            Dim export_title As String
            Dim export_tr As String
            Dim export_date As String
            Dim location_str As String  ' location要处理的字符串(机场，fir，sigmet，area，tma，ats，upper空域)(每次处理3或4位)
            Dim current_location As String '当前处理的代码，用于判断机场或FIR
            Dim location_type As String
            Dim row_index As Short
            Dim col_str As String
            Dim col1_str As String
            Dim notam_no As String
            Dim itema As String
            Dim itemc_date As String
            Dim itemc_date_aux As String
            Dim itemb_date As String
            Dim lowcolstr As String
            Dim cell_str As String
            Dim cell_q_str As String
            Dim da As OleDbDataAdapter
            Dim ds As DataSet
            Dim foa As OleDbDataAdapter
            Dim fds As DataSet
            Dim oc As OleDbCommand
            Dim oConn As OleDbConnection
            Dim objReader As OleDbDataReader
            Dim foafir As Integer
            Dim bfirrecord As Boolean
            Dim bsnowtamrecord As Boolean
            Dim i_airodrome_count As Integer
            Dim code_length As Integer
            Dim stra_firloc As String
            Dim fir_title As String
            Dim foa_airode_code As String
            Dim foa_airode_name As String
            Dim bairodrome As Boolean
            Dim bairodrome_check As Boolean
            Dim binclude_ad As Boolean
            Dim bairodrome_cell_show As Boolean
            Dim bqlinerequest As Boolean
            Dim strBZMComment As String
            Dim krecordcount As Integer
            Dim afirrows() As DataRow
            Dim svcrow() As DataRow
            Dim icount As Short
            Dim classofdata As String
            Dim qline_purpose As String
            Dim qline_traffic As String
            Dim qline_safety As String
            Dim qseries_lowerlimit As String
            Dim qseries_upperlimit As String
            Dim qseries_dateupperlimit As String
            Dim svc_strsql As String
            Dim svc_counter As Short
            Dim vtable As DataTable
            Dim qline_str, itemb, itemc, svc_body As String
            Dim bsvc_shown As Boolean
            Dim bnotam_shown As Boolean
            Dim svc_senddata As Boolean
            Dim svc_printstr As String
            Dim svc_senddata_aec As String
            Dim svc_senddata_fir As String
            Dim notam_key As String
            Dim nowtime As String
            Dim nowtime_md As String
            Dim ls_end_limit As String
            Dim stringdate As String
            Dim previous_location As String
            Dim firnational_code As String
            Dim shown_notam_keys As String
            Dim shown_svc_keys As String
            Dim itemc_showall As String
            Dim space_str As String
            Dim user_group_code As String
            Dim svc_location_str As String
            Dim svc_location As String

            ' Only the second character of notamtype matters: '1' selects the domestic group DOM,
            ' and anything else, including a missing parameter, selects INTL. The group decides
            ' the access level matched in nof_bzns_info, the time shown in the header, and later
            ' the SVC language.
            user_group_code = Trim(Request.QueryString("notamtype"))
            If Mid(user_group_code, 2, 1) = "1" Then
                user_group_code = "DOM"
            Else
                user_group_code = "INTL"
            End If
            ' pagetype is compared with two fixed Chinese labels. Either one gives the
            ' aerodrome/FIR bulletin (ADFIR), which also lists the aerodromes inside each FIR. Any
            ' other value gives the route bulletin (ROUTE), which instead filters aerodrome NOTAMs
            ' by Range.
            classofdata = Request.QueryString("pagetype")
            If classofdata = "机场" Or classofdata = "情报区" Then
                notamtype = "ADFIR"
            Else
                notamtype = "ROUTE"
            End If
            ' One connection and one command object serve every query in the method, and the
            ' command text is replaced before each use. The Finally block at the end closes the
            ' connection once it has opened, even when something inside the Try throws.
            oConn = New OleDbConnection
            oc = New OleDbCommand
            oConn.ConnectionString = "Provider=MSDAORA.1;Password=YOUR_PASSWORD;User ID=notam_admin;Data Source=cnmspub"
            oConn.Open()
            Try

            '******************************************************************************************
            location_str = Trim(Request.QueryString("airport_code")) & Trim(Request.QueryString("fir_code"))
            bqlinerequest = False
            location_code = Trim(Request.QueryString("airport_code")) & Trim(Request.QueryString("fir_code"))
            tmp_appre_code = ""
            ' Parses the location list only to build the text shown in the header. airport_code
            ' and fir_code are joined into one string of codes, each ended by '*'. Every pass
            ' takes the text before the first '*' and keeps its first four characters. For
            ' ABCDAD*EFGHFIR* the passes yield ABCD and EFGH, so tmp_appre_code becomes
            ' ABCD/EFGH/. The loop bound only caps the number of passes.
            For i = 0 To location_code.Length
                code_length = InStr(location_str, "*")
                code_length = code_length - 1
                ' InStr returns 0 when no '*' is left, which gives -1 here and ends the loop. The
                ' loop also ends at any entry shorter than four characters, and text after the
                ' last '*' is never processed.
                If code_length < 4 Then
                    Exit For
                End If
                current_location = Left(location_str, code_length)
                ' Mid from code_length + 2 drops the code and its '*', leaving the rest of the
                ' list for the next pass. When nothing follows, Mid returns an empty string and
                ' the next InStr ends the loop.
                location_str = Mid(location_str, code_length + 2)
                '将FIR的后2位'IR'去掉
                If current_location Like "*IR" Then
                    current_location = Left(current_location, 4)
                    tmp_appre_code = tmp_appre_code & current_location & "/"
                Else
                    current_location = Left(current_location, 4)
                    tmp_appre_code = tmp_appre_code & current_location & "/"
                End If
            Next

            Dim printstr As String
            Dim lineseparator As String

            lineseparator = vbCrLf
            If notamtype = "ADFIR" Then
                export_title = "<title>机场和情报区 PIB </title>" & lineseparator
            Else
                export_title = "<title>情报区航路 PIB </title>" & lineseparator
            End If
            Response.Write(export_title)

            printstr = "<body>" & lineseparator
            Response.Write(printstr)
            '导出的页面标题
            '******************************************************************************************
            printstr = "<p align=""center"">" & lineseparator
            Response.Write(printstr)
            printstr = "<img border=""0"" src=""userlogo.jpg"" " & _
                            "width=""254"" height=""50""></p>" & lineseparator
            Response.Write(printstr)
            printstr = "		<table border=""0"" cellpadding=""0""" & _
                       " cellspacing=""0"" style=""BORDER-COLLAPSE: collapse""" & _
                       " width=""100%"" id=""AutoNumber1"" >" & lineseparator
            Response.Write(printstr)
            export_tr = "飞行前资料公告"
            printstr = "			<tr><td width=""100%"" align=""middle""><b>" & Server.HtmlEncode(export_tr) & "</b></td>" & lineseparator
            Response.Write(printstr)
            export_tr = "航空资料服务"
            printstr = "			<tr><td width=""100%"" align=""middle""><b>" & Server.HtmlEncode(export_tr) & "</b></td>" & lineseparator
            Response.Write(printstr)
            export_tr = "航空管理局"
            printstr = "			<tr><td width=""100%"" align=""middle""><b>" & Server.HtmlEncode(export_tr) & "</b></td>" & lineseparator
            Response.Write(printstr)
            export_tr = "空管局通告室"
            printstr = "			<tr><td width=""100%"" align=""middle""><b>" & Server.HtmlEncode(export_tr) & "</b>" & lineseparator
            Response.Write(printstr)
            printstr = "				</td></tr>" & lineseparator
            Response.Write(printstr)
            printstr = "		</table>" & lineseparator
            Response.Write(printstr)
            printstr = "		<hr noshade color=""#000000"" size=""3"">" & lineseparator
            Response.Write(printstr)
            printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" " & _
                "style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber2"">" & lineseparator
            Response.Write(printstr)
            ' DOM prints the server time as it is, while INTL shifts it back eight hours. This
            ' matches the footer written later, which labels DOM times as Beijing time and INTL
            ' times as international time. Either way the text is yyyy/MM/dd/HH:mm.
            If user_group_code = "DOM" Then
                printstr = "			<tr><td width=""50%""  >公布日期：" & Date.Now.ToString("yyyy/MM/dd/HH:mm") & "</td>" & lineseparator
            Else
                printstr = "			<tr><td width=""50%""  >公布日期：" & Date.Now.AddHours(-8).ToString("yyyy/MM/dd/HH:mm") & "</td>" & lineseparator
            End If
            Response.Write(printstr)
            ' starttime is expected as twelve digits, yyyyMMddHHmm. The Mid calls cut it into
            ' yyyy/MM/dd/HHmm, taking up to five characters for the time. endtime below is cut the
            ' same way, and the combined period is HTML-encoded because it comes from the query
            ' string.
            export_date = Mid(Trim(Request.QueryString("starttime")), 1, 4) & "/" & Mid(Trim(Request.QueryString("starttime")), 5, 2) & "/" & Mid(Trim(Request.QueryString("starttime")), 7, 2) & "/" & Mid(Trim(Request.QueryString("starttime")), 9, 5)
            If export_date <> "" Then
                printstr = "			<td width=""50%""  >有效时段：" & Server.HtmlEncode(export_date & "--" & Mid(Trim(Request.QueryString("endtime")), 1, 4) & "/" & Mid(Trim(Request.QueryString("endtime")), 5, 2) & "/" & Mid(Trim(Request.QueryString("endtime")), 7, 2) & "/" & Mid(Trim(Request.QueryString("endtime")), 9, 5)) & "</td>" & lineseparator
                Response.Write(printstr)
            End If
            If notamtype = "ADFIR" Then
                printstr = "			</tr><tr><td width=""50%""  >公告类型：机场/情报区</td>" & lineseparator
            Else
                printstr = "			</tr><tr><td width=""50%""  >公告类型：FIR航路&nbsp&nbsp&nbsp&nbsp&nbsp标识：" & Server.HtmlEncode(Request.QueryString("identifier")) & "</td>" & lineseparator
            End If
            Response.Write(printstr)
            export_tr = ""
            ' notamdesc is a string of 0/1 flags read by 1-based position. Character 2 is IFR, 3
            ' is VFR, 4 includes purpose-M NOTAMs and 5 prints the national section first. Here
            ' the flags only build the label: a value starting 011 gives IFR/VFR, and one starting
            ' 001 gives VFR.
            If Mid(Trim(Request.QueryString("notamdesc")), 2, 1) = "1" Then
                export_tr = "IFR"
            End If
            If Mid(Trim(Request.QueryString("notamdesc")), 3, 1) = "1" Then
                If export_tr = "IFR" Then
                    export_tr = export_tr & "/VFR"
                Else
                    export_tr = "VFR"
                End If
            End If
            ' Drops the trailing slash the parse loop leaves after the last code, so ABCD/EFGH/
            ' becomes ABCD/EFGH; an empty list stays empty.
            If Len(tmp_appre_code) > 0 Then
                tmp_appre_code = Left(tmp_appre_code, Len(tmp_appre_code) - 1)
            End If
            ' The altitude range is fixed at 000/999, the same bounds used later as the lower and
            ' upper limits in the NOTAM query.
            printstr = "				<td width=""15%""  >飞行种类：" & export_tr & _
                "&nbsp&nbsp&nbsp&nbsp高度范围：" & "000" & "/" & "999" & "</td>" & lineseparator
            Response.Write(printstr)
            export_tr = tmp_appre_code
            ' Long location lists are split with line breaks: the first 80 characters, then up to
            ' 100 more, then the remainder in one piece. A 150-character list becomes 80
            ' characters, a break, then 70. A list of 80 characters or fewer is left unchanged.
            ' HtmlEncode keeps the CR LF pairs, so in the page they act as whitespace where the
            ' browser may wrap.
            If export_tr.Length > 80 Then
                tmp_appre_code = export_tr.Substring(0, 80) & lineseparator
                export_tr = export_tr.Substring(80)
                If export_tr.Length > 100 Then
                    tmp_appre_code = tmp_appre_code & export_tr.Substring(0, 100) & lineseparator & export_tr.Substring(100)
                Else
                    tmp_appre_code = tmp_appre_code + export_tr
                End If
            End If
            If notamtype = "ADFIR" Then
                printstr = "			</tr><tr><td width=""50%"" colspan = 2>" & _
                    "选择的机场/情报区：" & Server.HtmlEncode(tmp_appre_code) & "</td>" & lineseparator
            Else
                printstr = "			</tr><tr><td width=""50%"" colspan = 2>" & _
                    "航路相关的机场、情报区：" & Server.HtmlEncode(tmp_appre_code) & "</td>" & lineseparator
            End If
            Response.Write(printstr)

            printstr = "			</tr><tr><td width=""100%"" colspan=""2"" >" & _
                "选择内容：规定公告公布的内容(机场、航路、航行警告)/重要活动(机场、航路、航行警告)" & _
                "</td>" & lineseparator
            Response.Write(printstr)
            printstr = "			</tr><tr><td width=""100%"" colspan=""2"" >" & _
                "相关说明：采用空间分析时，序列号尾含*的电报代表空间区域外的电报" & _
                "</td>" & lineseparator
            Response.Write(printstr)
            If user_group_code = "DOM" Then
                printstr = "			</tr><tr><td width=""100%"" colspan=""2"" align=""middle""><i>所有时间为北京时</i></td></tr>" & lineseparator
            Else
                printstr = "			</tr><tr><td width=""100%"" colspan=""2"" align=""middle""><i>所有时间为国际时</i></td></tr>" & lineseparator
            End If
            Response.Write(printstr)
            printstr = "		</table>" & lineseparator
            Response.Write(printstr)
            printstr = "		<hr noshade color=""#000000"" size=""3"">" & lineseparator
            Response.Write(printstr)
            printstr = "		<table border=""5"" cellpadding=""0"" cellspacing=""0"" " & _
                "style=""BORDER-COLLAPSE: collapse"" width=""95%"" id=""AutoNumber3"" bordercolor=""#ffffff"" height=""42"">" & lineseparator
            Response.Write(printstr)
            printstr = "		</table>" & lineseparator
            Response.Write(printstr)

            'NOTAMs
            '*********************************************************************
            da = New OleDbDataAdapter
            ds = New DataSet
            oc.Connection = oConn
            ' Takes the current time from the database rather than the web server, as twelve
            ' digits yyyyMMddHHmm. nowtime is later compared as text with expanded item C values.
            ' That works because both are fixed-width digit strings in the same field order, so
            ' text order equals time order.
            oc.CommandText = "SELECT TO_CHAR(SYSDATE,'YYYYMMDDHH24MI') FROM DUAL "
            objReader = oc.ExecuteReader
            objReader.Read()
            nowtime = objReader.GetValue(0)
            ' The last eight characters are MMddHHmm, the form in which the SNOWTAM OBSERV_TIME
            ' column is compared further down.
            nowtime_md = Right(nowtime, 8)
            objReader.Close()

            ' The header loop consumed location_str, so it is rebuilt from the query string.
            ' location_code still holds the full text and only bounds the loop count.
            location_str = Trim(Request.QueryString("airport_code")) & Trim(Request.QueryString("fir_code"))
            bfirrecord = False
            bsnowtamrecord = False
            bairodrome_check = True
            binclude_ad = False
            foa = New OleDbDataAdapter
            fds = New DataSet
            bairodrome_cell_show = True
            ' Fixed code for the national section. It is the nof value searched for when notamdesc
            ' character 5 is set. The ORDER BY of the NOTAM query sorts rows from this nof ahead
            ' of all others in every section.
            firnational_code = "ZBBB"
            ' Text printed in place of a NOTAM or SVC body that already appeared earlier in the
            ' bulletin, so a message matching several locations is printed in full only once.
            itemc_showall = "(详情见上面)"
            bnotam_shown = False
            ' Full-width spaces placed between the B) and C) values of each entry.
            space_str = "　　　　　　"
            printstr = "			<p align=""center""><b>" & strBZMComment & "</b></p>" & lineseparator
            Response.Write(printstr)
            ' Character 5 of notamdesc turns on the national section. While bairodrome_cell_show
            ' is True, the next loop pass prints that section instead of a requested code, and
            ' shows its heading only when rows come back.
            If Mid(Trim(Request.QueryString("notamdesc")), 5, 1) = "1" Then
                bairodrome_cell_show = True
            Else
                bairodrome_cell_show = False
            End If

            'bairodrome_cell_show 变量判断是否先输出全国情报区的信息
            'bairodrome_check 变量判断情报区内是否还有机场需要输出
            'binclude_ad 变量判断是否在输出情报区内的机场
            'bfirrecord 变量判断是否有记录，用在最后判断是否要输出（没有NOTAMS）
            '分析页面的第一块，循环location_str
            For rownum = 0 To location_code.Length

                '每一次需要处理的条件字符串
                svc_strsql = ""
                ' Each new code starts as a plain pass. binclude_ad becomes True only through the
                ' jump back to loopfirincludead, which lands past this line.
                binclude_ad = False
                code_length = InStr(location_str, "*")
                code_length = code_length - 1
                ' This test runs before the national section too, so when no code at all is
                ' requested, even the national section is not printed.
                If code_length < 4 Then   '没有机场了 退出循环
                    Exit For
                End If
                If bairodrome_cell_show Then
                    current_location = firnational_code
                    ' National NOTAMs are those from the national nof whose Q code has TT as
                    ' characters 3 and 4, or whose Q and A items both equal the national code.
                    svc_strsql = " nof = '" & firnational_code & "' AND (substr(Q_CODE , 3 , 2) = 'TT' OR (ITEM_Q = '" & firnational_code & "' AND ITEM_A = '" & firnational_code & "'))"
                    location_type = "FIR"
                    bairodrome_check = False
                    binclude_ad = False
                    oc.CommandText = "select NAME_LOC from area where code = '" & firnational_code & "' and AREA_TYPE = 'FIR' AND rownum = 1 "
                    objReader = oc.ExecuteReader
                    If objReader.Read Then
                        stra_firloc = objReader.GetValue(0).ToString
                        objReader.Close()
                        cell_str = "			<p align=""center""><b>" & current_location & "(" & stra_firloc & ")</b></p>" & lineseparator
                    Else
                        objReader.Close()
                        ' If the national area has no name row, control goes to nextrowget. There
                        ' the SNOWTAM query runs for the national code, and the branch after the
                        ' SNOWTAM table closes the section.
                        GoTo nextrowget
                    End If
                    ' location_str is not consumed here. So after the national section resets
                    ' rownum, the first requested code is still at the head of the list.
                    GoTo loopfirstart
                End If
                '开始每一条航路的处理
                current_location = Left(location_str, code_length)
                location_str = Mid(location_str, code_length + 2)

                If current_location Like "*IR" Then
                    ' A code ending in IR is a FIR. Only its first four characters are used, so
                    ' EFGHFIR becomes EFGH.
                    location_type = "FIR"
                    current_location = Left(current_location, 4)
                    ' FIR NOTAMs need an empty Range or one containing E or W. They must also meet
                    ' one of three cases: Item Q equals the FIR; or Item Q ends in XX and Item A
                    ' contains the FIR code; or Item A ends in XX and starts with the FIR code's
                    ' first letter. The parenthesis opened right after the first AND stays open so
                    ' the ADFIR clause can join it.
                    svc_strsql = " (NVL(trim(Range) , '?') = '?' OR instr(Range , 'E') > 0 OR instr(Range , 'W') > 0 ) AND ((( (Item_Q = '" & SqlQuote(current_location) & _
                        "') OR (Substr(Item_Q,-2)='XX' AND INSTR(ITEM_A,'" & SqlQuote(current_location) & _
                        "')<>0 ) OR (Substr(ITEM_A , -2 , 2)='XX' AND Substr(ITEM_A , 1 , 1) = Substr('" & SqlQuote(current_location) & "' , 1 , 1)) )) "
                    ' In ADFIR mode the FIR section is narrowed to NOTAMs whose Q and A items are
                    ' equal, or to the XX case above. NOTAMs whose Item A differs from Item Q are
                    ' picked up by the aerodrome passes instead.
                    If notamtype = "ADFIR" Then
                        svc_strsql = svc_strsql & " AND ( (ITEM_Q = ITEM_A) or (Substr(Item_Q,-2)='XX' AND INSTR(ITEM_A,'" & SqlQuote(current_location) & "')<>0) ) "
                    End If
                    ' Closes the parenthesis left open by the base FIR condition, so the ADFIR
                    ' clause is ANDed inside it.
                    svc_strsql = svc_strsql & ")"
                    ' The FIR's name comes from the area table. With no row, the code goes to
                    ' nextrowget without a NOTAM query being run for it.
                    oc.CommandText = "select NAME_LOC from area where code = '" & SqlQuote(current_location) & "' and AREA_TYPE = 'FIR' AND rownum = 1 "
                    objReader = oc.ExecuteReader
                    If objReader.Read Then
                        stra_firloc = objReader.GetValue(0).ToString
                        objReader.Close()
                        cell_str = "			<p align=""center""><b>" & current_location & "(" & stra_firloc & ")</b></p>" & lineseparator
                    Else
                        objReader.Close()
                        GoTo nextrowget
                    End If

                    ' Loads this FIR's aerodromes, sorted by code, into fds, after Reset clears
                    ' the previous FIR's table. Each later re-entry through loopfirincludead reads
                    ' this table by index, so fds must keep it until the FIR's passes are done.
                    oc.CommandText = " SELECT AERO_CODE , AERO_NAME , AERO_NAME_C , AERO_NAME_E FROM aero_fir_ln_v WHERE FIR_CODE = '" & SqlQuote(current_location) & "' ORDER BY AERO_CODE"
                    foa.SelectCommand = oc
                    fds.Reset()
                    foa.Fill(fds, "FIRIncludeAD")
                    foafir = fds.Tables(0).Rows.Count

                    ' bairodrome_check records whether aerodrome passes remain for this FIR.
                    If foafir > 0 Then
                        bairodrome_check = True
                    Else
                        bairodrome_check = False
                    End If
                    binclude_ad = False
                    ' -1 marks the FIR's own pass. Each re-entry adds one before jumping, so the
                    ' aerodrome passes use rows 0 to foafir - 1.
                    i_airodrome_count = -1

loopfirincludead:   '输出机场列表的NOTAM

                    ' Runs only on re-entry, when the pass covers aerodrome number
                    ' i_airodrome_count of the FIR. location_type stays FIR and current_location
                    ' stays the FIR code. The NOTAM criteria and heading switch to the aerodrome,
                    ' and the SNOWTAM part uses foa_airode_code.
                    If binclude_ad Then
                        foa_airode_code = fds.Tables("FIRIncludeAD").Rows(i_airodrome_count)("AERO_CODE").Trim
                        foa_airode_name = fds.Tables("FIRIncludeAD").Rows(i_airodrome_count)("AERO_NAME").Trim
                        ' Aerodrome NOTAMs: Item A contains the code, Item Q does not end in XX,
                        ' and Item A differs from Item Q. Requested aerodromes below use the same
                        ' rule.
                        svc_strsql = " instr(Item_A , '" & foa_airode_code & "') <> 0  AND Substr(Item_Q,- 2)<> 'XX' and Item_A <> Item_Q "
                        cell_str = "			<p align=""center""><b>" & foa_airode_code & "(" & foa_airode_name & ")</b></p>" & lineseparator
                    End If

                    ' Stops further re-entry once the last aerodrome is reached. With two
                    ' aerodromes, the FIR pass has index -1, index 0 keeps the check on, and index
                    ' 1 equals foafir - 1 and turns it off. With none, foafir is 0 and the check
                    ' is already off.
                    If i_airodrome_count >= foafir - 1 Then
                        bairodrome_check = False
                    End If

                    ' Skips the aerodrome branches and goes to the shared filter building at
                    ' loopfirstart.
                    GoTo loopfirstart
                    '以上是航路的情报区情况
                Else
                    '航路上是机场 另外处理
                    If Right(current_location, 2) = "AD" Then
                        ' A code ending in AD is a requested aerodrome; ABCDAD becomes ABCD.
                        location_type = "AD"
                        current_location = Left(current_location, 4)
                        svc_strsql = " instr(Item_A , '" & SqlQuote(current_location) & "') <> 0  AND Substr(Item_Q,- 2) <> 'XX' and Item_A <> Item_Q "
                        ' In ROUTE mode, aerodrome NOTAMs must also have an empty Range or one
                        ' containing A.
                        If notamtype = "ROUTE" Then
                            svc_strsql = svc_strsql & " AND (NVL(trim(Range) , '?') = '?' OR instr(Range , 'A') > 0) "
                        End If

                        ' The aerodrome name comes from SITE. With no row, the code goes to
                        ' nextrowget without a NOTAM query.
                        oc.CommandText = "select SITE_NAME from SITE where SITE_CODE = '" & SqlQuote(current_location) & "' AND SITE_TYPE = 'AERODROME' AND rownum = 1 "
                        objReader = oc.ExecuteReader
                        If objReader.Read Then
                            stra_firloc = objReader.GetValue(0).ToString
                            objReader.Close()
                            cell_str = "			<p align=""center""><b>" & current_location & "(" & stra_firloc & ")</b></p>" & lineseparator
                        Else
                            objReader.Close()
                            GoTo nextrowget
                        End If
                    Else
                        ' Any other suffix marks an alternate aerodrome. It uses the same criteria
                        ' and name lookup as AD, but its heading is prefixed with the
                        ' alternate-aerodrome label.
                        location_type = "ALTAD"
                        current_location = Left(current_location, 4)
                        svc_strsql = " instr(Item_A , '" & SqlQuote(current_location) & "') <> 0  AND Substr(Item_Q,- 2)<> 'XX' and Item_A <> Item_Q "
                        If notamtype = "ROUTE" Then
                            svc_strsql = svc_strsql & " AND (NVL(trim(Range) , '?') = '?' OR instr(Range , 'A') > 0) "
                        End If

                        oc.CommandText = "select SITE_NAME from SITE where SITE_CODE = '" & SqlQuote(current_location) & "' AND SITE_TYPE = 'AERODROME' AND rownum = 1 "
                        objReader = oc.ExecuteReader
                        If objReader.Read Then
                            stra_firloc = objReader.GetValue(0).ToString
                            objReader.Close()
                            cell_str = "			<p align=""center""><b>备降机场:" & current_location & "(" & stra_firloc & ")</b></p>" & lineseparator
                        Else
                            objReader.Close()
                            GoTo nextrowget
                        End If
                    End If
                End If
                '在每个区之前的字符串串起来的地方
loopfirstart:
                '从这里开始比较时间
                ls_end_limit = Trim(Request.QueryString("starttime"))
                ' Every pass rebuilds the window from starttime and endtime in yyyy/MM/dd/HHmm
                ' form. The SVC query after the loop also reuses these two values.
                ls_end_limit = Mid(ls_end_limit, 1, 4) & "/" & Mid(ls_end_limit, 5, 2) & "/" & Mid(ls_end_limit, 7, 2) & "/" & Mid(ls_end_limit, 9, 5)
                stringdate = Trim(Request.QueryString("endtime"))
                stringdate = Mid(stringdate, 1, 4) & "/" & Mid(stringdate, 5, 2) & "/" & Mid(stringdate, 7, 2) & "/" & Mid(stringdate, 9, 5)

                ' Keeps a NOTAM only if its period overlaps the requested one: it is dropped when
                ' it ends before the window starts or starts after the window ends. An item C aux
                ' found in the text PERM , EST , UFN, or a missing end date, counts as a
                ' far-future end; a missing start counts as a far-past start. So a PERM NOTAM that
                ' began before the window is kept.
                svc_strsql = svc_strsql & " AND ( not (decode(sign(instr('PERM , EST , UFN' , nvl(ITEM_C_AUX,'???'))) , 1 , to_date('9999/12/31/23:59' , 'yyyy/mm/dd/hh24:mi') , 0 , nvl(item_c_date,to_date('9999/12/31/23:59','yyyy/mm/dd/hh24:mi')))  < to_date('" & SqlQuote(ls_end_limit) & "','yyyy/mm/dd/hh24:mi')" & _
               " or nvl(item_b_date,to_date('0001/01/01/01:01','yyyy/mm/dd/hh24:mi')) > to_date('" & SqlQuote(stringdate) & "','yyyy/mm/dd/hh24:mi')))"
                '判断PIB类型为IFR或者VFR
                If Mid(Trim(Request.QueryString("notamdesc")), 2, 1) = "1" Then
                    export_tr = "IFR"
                    qline_traffic = "T"
                Else
                    qline_traffic = "F"
                End If
                If Mid(Trim(Request.QueryString("notamdesc")), 3, 1) = "1" Then
                    qline_purpose = "T"
                Else
                    qline_purpose = "F"
                End If
                If qline_purpose.Trim = "T" And Not (qline_traffic.Trim = "T") Then
                    svc_strsql = svc_strsql & " AND instr(nvl(TRAFFIC,'IV'), 'V') <> 0 "
                ElseIf qline_traffic.Trim = "T" And Not (qline_purpose.Trim = "T") Then
                    svc_strsql = svc_strsql & " AND instr(nvl(TRAFFIC,'IV'), 'I') <> 0 "
                End If

                ' The level limits are compared as three-character text. With the fixed 999 and
                ' 000, every lower value up to 999 and every upper value from 000 passes; null
                ' levels default to 000 and 999.
                qseries_lowerlimit = "999"
                If qseries_lowerlimit.Trim <> "" Then
                    svc_strsql = svc_strsql & " AND nvl(lower , '000') <= '" & qseries_lowerlimit & "'"
                End If

                qseries_upperlimit = "000"
                If qseries_upperlimit.Trim <> "" Then
                    svc_strsql = svc_strsql & " AND nvl(upper , '999') >= '" & qseries_upperlimit & "'"
                End If

                ' With an empty value, no condition on the age of rcv_time is added.
                qseries_dateupperlimit = ""
                If qseries_dateupperlimit.Trim <> "" Then
                    svc_strsql = svc_strsql & " AND sysdate - rcv_time <= " & qseries_dateupperlimit
                End If

                If Mid(Trim(Request.QueryString("notamdesc")), 4, 1) = "1" Then
                    qline_safety = "T"
                Else
                    qline_safety = "F"
                End If

                ' Unless character 4 of notamdesc is 1, NOTAMs whose trimmed, upper-cased PURPOSE
                ' is exactly M are excluded. A null PURPOSE becomes a question mark and is kept.
                If qline_safety.Trim = "T" Then
                Else
                    svc_strsql = svc_strsql & " AND nvl(upper(trim(PURPOSE)),'?') <> 'M'"
                End If


                ' Main NOTAM query. notam_no joins NOTAM_NO_PART1, a slash and characters 3-4 of
                ' NOTAM_NO_PART2, and Q_LINE is the slash-joined Q fields. Null D, F and G items
                ' come back as the text NULL, and null C items as a space; the rendering tests for
                ' both. Rows must be valid, not deleted, not NOTAMC and not Q code KKKK. Their nof
                ' and series need a nof_bzns_info row with access level ALL or the user group.
                ' National rows sort first, then series ascending and number descending.
                oc.CommandText = " SELECT PRSSD_NOTAM_PK , NOF , NOTAM_SERIES , NOTAM_NO_PART1||'/'||substr(NOTAM_NO_PART2 , 3 , 2) notam_no , " & _
                   "   TELEX_TYPE , 'Q) '||ITEM_Q||'/'||Q_CODE||'/'||TRAFFIC||'/'||PURPOSE||'/'||RANGE||'/'||LOWER||'/'||UPPER||'/'||LATITUDE||N_OR_S||LONGITUDE||E_OR_W||RADIUS Q_LINE , " & _
                   "   ITEM_A , ITEM_B , NVL(trim(ITEM_C) , ' ') ITEM_C , NVL(trim(ITEM_C_AUX) , ' ') ITEM_C_AUX , " & _
                   "   NVL(trim(ITEM_D) , 'NULL') ITEM_D , ITEM_E , " & _
                   "   NVL(trim(ITEM_F_LOWER) , 'NULL') ITEM_F_LOWER , NVL(trim(ITEM_G_UPPER) , 'NULL') ITEM_G_UPPER , LATITUDE , LONGITUDE , RADIUS FROM PRSSD_NOTAM " & _
                   "WHERE " & svc_strsql & _
                   "   AND IS_VALID = 'Y' " & _
                   "   AND nvl(is_deleted,'N') <> 'Y'" & _
                   "   AND telex_type <> 'NOTAMC'" & _
                   "   AND Q_CODE <> 'KKKK'" & _
                   "   AND to_char(nof_pk)||NOTAM_SERIES = " & _
                   "     (SELECT to_char(nof_pk)||SERIE_CODE " & _
                   "      FROM nof_bzns_info " & _
                   "      WHERE nof_pk = prssd_notam.nof_pk " & _
                   "        AND SERIE_CODE = prssd_notam.NOTAM_SERIES " & _
                   "        AND (ACCESS_LEVEL = 'ALL' OR ACCESS_LEVEL = '" & user_group_code & "'))" & _
                   "ORDER BY decode(nof , '" & firnational_code & "' , 0 , 1) , NOTAM_SERIES ASC , NOTAM_NO_PART2 DESC , NOTAM_NO_PART1 DESC"

                da.SelectCommand = oc
                previous_location = current_location
                ' Reset drops the previous pass's table, so Tables(0) and the name PIB refer only
                ' to this result. The SNOWTAM and SVC queries reuse ds the same way.
                ds.Reset()
                da.Fill(ds, "PIB")
                bfirrecord = False
                ' The table was filled as PIB but is read as pib. DataSet table lookup falls back
                ' to a case-insensitive match, so both names find it. The count includes rows that
                ' the expiry check below may still skip.
                rownum2 = ds.Tables("pib").Rows.Count
                ' Heading rules. An aerodrome pass inside a FIR, and the national section, show
                ' their heading only when rows came back. A FIR's own pass and any requested
                ' aerodrome always show it, so the no-NOTAMs line has a title above it.
                If location_type = "FIR" Then
                    If binclude_ad Then
                        If rownum2 > 0 Then

                            Response.Write(cell_str)

                        End If
                    Else
                        If bairodrome_cell_show = True Then

                            If rownum2 > 0 Then
                                Response.Write(cell_str)
                            End If
                        Else
                            Response.Write(cell_str)
                        End If
                    End If
                Else
                    If bairodrome_cell_show = True Then

                        If rownum2 > 0 Then
                            Response.Write(cell_str)
                        End If
                    Else
                        Response.Write(cell_str)
                    End If
                End If

                ' The table start is written on the first row only, so no table is opened when the
                ' query returns nothing.
                For row_index = 0 To ds.Tables("pib").Rows.Count - 1
                    If row_index = 0 Then
                        printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber4"" height=""62"">" & lineseparator
                        Response.Write(printstr)

                    End If
                    ' Item C is a date when it holds ten digits, YYMMDDHHmm. A leading pair above
                    ' 80 gets the century 19 and anything else 20, so a value starting 85 becomes
                    ' 1985 and one starting 07 becomes 2007.
                    If IsNumeric(ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim) Then
                        itemc_date_aux = Left(ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim, 2)
                        If Val(itemc_date_aux) > 80 Then
                            itemc_date = "19" & ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim
                        Else
                            itemc_date = "20" & ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim
                        End If
                        If Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "PERM") And Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "UFN") And Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "EST") Then
                            ' Rows that have already ended by the database clock are skipped, with
                            ' no output and without setting bfirrecord, unless their aux is PERM,
                            ' UFN or EST. The first twelve characters of the expanded value are
                            ' yyyyMMddHHmm, the same form as nowtime, so the text comparison
                            ' orders them as times.
                            If Left(itemc_date, 12) < nowtime Then
                                GoTo nextrowget2
                            End If
                        End If
                    End If

                    ' Reached only by a row that will be printed, so the no-NOTAMs line after the
                    ' loop is suppressed only when at least one row got this far.
                    bfirrecord = True

                    printstr = "			<tr><td width=""9%"" height=""16""><p align=""center""></p></td>" & lineseparator
                    Response.Write(printstr)
                    brkno = ds.Tables(0).Rows(row_index).Item("NOF").Trim
                    col_str = ds.Tables(0).Rows(row_index).Item("NOTAM_SERIES").Trim
                    brkno = brkno & col_str
                    printstr = "				<td width=""3%"" height=""16""><p align=""center"">" & col_str & "</p></td>" & lineseparator
                    Response.Write(printstr)
                    col_str = ds.Tables(0).Rows(row_index).Item("notam_no").Trim
                    notam_no = col_str
                    brkno = brkno & col_str & "..."
                    ' Latitude, longitude and radius are each optional, and two zeros are appended
                    ' to each coordinate. The serial becomes a link that calls the client-side
                    ' locate function only when all three are present.
                    If Not ds.Tables(0).Rows(row_index).Item("latitude") Is DBNull.Value Then
                        tmp_appre_code = ds.Tables(0).Rows(row_index).Item("latitude").Trim & "00"
                    Else
                        tmp_appre_code = ""
                    End If
                    If Not ds.Tables(0).Rows(row_index).Item("longitude") Is DBNull.Value Then
                        telex_serial = ds.Tables(0).Rows(row_index).Item("longitude").Trim & "00"
                    Else
                        telex_serial = ""
                    End If
                    If Not ds.Tables(0).Rows(row_index).Item("radius") Is DBNull.Value Then
                        col1_str = ds.Tables(0).Rows(row_index).Item("radius").Trim
                    Else
                        col1_str = ""
                    End If
                    If tmp_appre_code <> "" And telex_serial <> "" And col1_str <> "" Then
                        cell_q_str = "<a  onclick=locate(" & tmp_appre_code & "," & telex_serial & ",83) href='#" & col_str & "'>"
                    Else
                        cell_q_str = ""
                    End If
                    If cell_q_str = "" Then

                        ' The anchor is named after notam_no, which the coordinate links built
                        ' from item E point back to. Attributes use single quotes because this
                        ' markup may be placed inside a double-quoted JavaScript string below.
                        printstr = "				<td width='14%' height='16'><a name='" & col_str & "'>" & col_str
                    Else
                        printstr = "				<td width='14%' height='16'><a name='" & col_str & "'>" & cell_q_str & col_str & "</a>"
                    End If
                    Response.Write(lineseparator)
                    If tmp_appre_code <> "" And telex_serial <> "" And col1_str <> "" Then
                        ' With tapeflag=true and full coordinates, the cell is written by client
                        ' script. It calls BufferRelationship on DGNENGIN1 in the parent's right
                        ' frame with the coordinates and radius. A true result writes the cell as
                        ' it is; any other result appends an asterisk, which the header legend
                        ' describes as marking messages outside the spatial area.
                        If Request.QueryString("tapeflag") = "true" Then
                            Response.Write("<script language=javascript>" & lineseparator)
                            Response.Write("if ( parent.right.DGNENGIN1.BufferRelationship (" & tmp_appre_code & "," & telex_serial & "," & col1_str & ",4,83)==true)" & lineseparator)
                            Response.Write("{" & lineseparator)
                            Response.Write("document.write(""" & printstr & "</td>" & """" & ");" & lineseparator)
                            Response.Write("}" & lineseparator)
                            Response.Write("else {" & lineseparator)
                            Response.Write("document.write(""" & printstr & "*" & "</td>" & """" & ");" & lineseparator)
                            Response.Write("}" & lineseparator)
                            Response.Write("</script>" & lineseparator)
                        Else
                            Response.Write(printstr & "</td>" & lineseparator)
                        End If
                    Else
                        Response.Write(printstr & "</td>" & lineseparator)
                    End If

                    notam_key = ds.Tables(0).Rows(row_index).Item("PRSSD_NOTAM_PK").ToString
                    bnotam_shown = False
                    ' Printed NOTAM keys are kept as a string like //12//345. Appending // and
                    ' searching for //key// matches whole keys only: key 34 looks for //34// in
                    ' //12//345// and is not found. The first sighting records the key; later ones
                    ' print only the placeholder and item A.
                    If InStr(1, shown_notam_keys & "//", "//" & notam_key & "//") > 0 Then
                        bnotam_shown = True
                    Else
                        shown_notam_keys = shown_notam_keys & "//" & notam_key
                    End If
                    If bnotam_shown Then
                        printstr = "				<td width=""76%"" height=""16""> " & itemc_showall & "</td>" & lineseparator
                        Response.Write(printstr)
                        printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & _
                            "<td width=""3%"" height=""15""></td>" & lineseparator
                        Response.Write(printstr)
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_A").Trim
                        printstr = "				<td width=""14%"" height=""15"" align=""left"" valign=""top"" >" & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                    Else
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_B").Trim
                        lowcolstr = Left(col_str, 2)
                        itemb_date = col_str
                        ' A numeric item B gets the same 19/20 century rule as item C. It is shown
                        ' as yyyy/MM/dd/ followed by its last four characters; any other text is
                        ' shown unchanged.
                        If Left(col_str, 1) >= "0" And Left(col_str, 1) <= "9" Then
                            If Val(lowcolstr) > 80 Then
                                itemb_date = "19" & col_str
                            Else
                                itemb_date = "20" & col_str
                            End If
                            itemb_date = Left(itemb_date, 4) & _
                                "/" & Mid(itemb_date, 5, 2) & "/" & Mid(itemb_date, 7, 2) & "/" & Right(itemb_date, 4)
                        End If
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim
                        lowcolstr = Left(col_str, 2)
                        itemc_date = col_str
                        itemc_date_aux = ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim
                        ' The expiry check repeats for rows in the full-output branch. A numeric
                        ' item C is then shown as yyyy/MM/dd/HHmm followed by the aux text, such
                        ' as EST.
                        If IsNumeric(ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim) Then
                            If Val(lowcolstr) > 80 Then
                                itemc_date = "19" & ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim
                            Else
                                itemc_date = "20" & ds.Tables(0).Rows(row_index).Item("ITEM_C").Trim
                            End If
                            If Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "PERM") And Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "UFN") And Not (ds.Tables(0).Rows(row_index).Item("ITEM_C_AUX").Trim = "EST") Then
                                If Left(itemc_date, 12) < nowtime Then
                                    GoTo nextrowget2
                                End If
                            End If
                            itemc_date = Left(itemc_date, 4) & _
                                "/" & Mid(itemc_date, 5, 2) & "/" & Mid(itemc_date, 7, 2) & "/" & Mid(itemc_date, 9, 4) & _
                                " " & itemc_date_aux
                        Else
                            ' A blank item C with a non-blank aux shows the aux alone, for example
                            ' PERM. A null C comes back as a space, which trims to empty.
                            If itemc_date.Trim = "" And Not (itemc_date_aux.Trim = "") Then
                                itemc_date = itemc_date_aux
                            End If
                        End If
                        printstr = "				<td width=""26%"" height=""16"">B) " & itemb_date & space_str & " C) " & itemc_date & "</td>" & lineseparator
                        Response.Write(printstr)
                        printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & _
                            "<td width=""3%"" height=""15""></td>" & lineseparator
                        Response.Write(printstr)
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_A").Trim
                        printstr = "				<td width=""14%"" height=""15"" align=""left"" valign=""top"" >" & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                        If bqlinerequest Then
                            col_str = ds.Tables(0).Rows(row_index).Item("Q_LINE")
                            printstr = "				<td width=""78%"" colspan=""2"" height=""15"">" & col_str & "</td>" & lineseparator
                            Response.Write(printstr)

                            printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & _
                            "<td width=""3%"" height=""15""></td>" & _
                            "<td width=""14%"" height=""15""></td>" & lineseparator
                            Response.Write(printstr)
                        End If

                        ' The query returns the text NULL for a missing item D, so the D) row is
                        ' written only when there is a real value.
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_D").Trim
                        If Not (col_str = "NULL") Then
                            printstr = "				<td width=""78%"" colspan=""2"" height=""15"">D) " & col_str & "</td>" & lineseparator
                            Response.Write(printstr)
                            printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & _
                            "<td width=""3%"" height=""15""></td>" & _
                            "<td width=""14%"" height=""15""></td>" & lineseparator
                            Response.Write(printstr)
                        End If
                        '输出E ITEMS
                        col_str = ds.Tables(0).Rows(row_index).Item("ITEM_E").Trim
                        ' CR LF pairs are replaced first so each becomes a single line-break tag.
                        ' The second replacement catches a bare LF.
                        col_str = col_str.Replace(vbCrLf, "<br>")
                        col_str = col_str.Replace(vbLf, "<br>")

                        ' Coordinates written as N digits E digits become links that call locate
                        ' with latitude then longitude and point at this NOTAM's anchor. Spaces
                        ' between the parts are optional.
                        col_str = Regex.Replace(col_str, "N\s?(\d+)\s?E\s?(\d+)", "<a onclick=locate(${1},${2},93713) href='#" & notam_no & "'>N${1}E${2}</a>")

                        ' E before N is matched separately, and the groups are swapped so locate
                        ' still receives latitude first.
                        col_str = Regex.Replace(col_str, "E\s?(\d+)\s?N\s?(\d+)", "<a onclick=locate(${2},${1},93713) href='#" & notam_no & "'>E${1}N${2}</a>")

                        ' Handles digits placed before each letter, as in 12N34E.
                        col_str = Regex.Replace(col_str, "(\d+)\s?N\s?(\d+)\s?E", "<a onclick=locate(${1},${2},93713) href='#" & notam_no & "'>${1}N${2}E</a>")

                        ' Decimal forms such as N12.5E34.5 reach this last pattern unchanged,
                        ' because the earlier patterns need the letter right after the digit run
                        ' and the dot breaks it. Only the whole-number parts are passed to locate.
                        col_str = Regex.Replace(col_str, "N(\d+)\.(\d+)\s?E(\d+)\.(\d+)", "<a onclick=locate(${1},${3},93713) href='#" & notam_no & "'>N${1}.${2}E${3}.${4}</a>")

                        printstr = "				<td width=""78%"" colspan=""2"" height=""15"">E) " & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                        printstr = "			</tr><tr><td width=""9%"" height=""9""></td>" & _
                        "<td width=""3%"" height=""9""></td>" & _
                        "<td width=""14%"" height=""9""></td>" & lineseparator
                        Response.Write(printstr)
                        '输出E ITEMS 完毕


                        tmp_appre_code = ds.Tables(0).Rows(row_index).Item("ITEM_F_LOWER").Trim
                        telex_serial = ds.Tables(0).Rows(row_index).Item("ITEM_G_UPPER").Trim
                        ' F and G are printed together, and only when both are present.
                        If Not (tmp_appre_code = "NULL") And Not (telex_serial = "NULL") Then
                            printstr = "				<td width=""26%"" height=""16"">F) " & tmp_appre_code & space_str & " G) " & telex_serial & "</td>" & lineseparator
                            Response.Write(printstr)
                            printstr = "			</tr><tr><td width=""9%"" height=""9""></td>" & _
                            "<td width=""3%"" height=""9""></td>" & _
                            "<td width=""14%"" height=""9""></td>" & lineseparator
                            Response.Write(printstr)
                        End If
                    End If
' Rows skipped by the expiry check jump here, straight to the next row.
nextrowget2:
                Next
                printstr = "		</table>" & lineseparator
                Response.Write(printstr)
                ' End of the national section. The flag is cleared and rownum set to -1, so Next
                ' brings it back to 0, and the jump skips the no-NOTAMs line and the SNOWTAMs for
                ' the national code. Because location_str was not consumed, the next pass takes
                ' the first requested code.
                If bairodrome_cell_show Then
                    bairodrome_cell_show = False
                    rownum = -1
                    GoTo nextlocation
                End If
nextrowget:
                If Not bfirrecord Then
                    ' Printed for a requested code or a FIR's own pass when nothing was printed.
                    ' Aerodrome passes inside a FIR stay silent, matching their heading, which
                    ' appears only when they have rows.
                    If Not (location_type = "FIR") Or Not binclude_ad Then
                        printstr = "			<p align=""center""><b><i>** 没有 NOTAMS **</i></b></p>" & lineseparator
                        Response.Write(printstr)
                    End If
                End If
                'SNOWTAMS 部分

                bsnowtamrecord = False
                ' SNOWTAMs are matched on exact item A. On an aerodrome pass that is the
                ' aerodrome; otherwise it is the requested code, which for a FIR's own pass is the
                ' FIR code.
                If binclude_ad Then
                    svc_strsql = " Item_A = '" & foa_airode_code & "' "
                Else
                    svc_strsql = " Item_A = '" & SqlQuote(current_location) & "' "
                End If
                '如果是最新的记录，需要在同一个serial中取最新的一条
                svc_strsql &= " and RCV_TIME in (select max(nvl(a.RCV_TIME,TO_DATE('190001010100','YYYYMMDDHH24MI'))) from prssd_snowtam a where a.item_a = prssd_snowtam.item_a and nvl(a.is_deleted,'N') <> 'Y' and NVL(a.is_valid,'Y') <> 'N') "
                ' SNOWTAM access uses the nof_bzns_info row whose SERIE_CODE is an asterisk, with
                ' access level ALL or the user group.
                svc_strsql &= " and to_char(nof_pk)||'*' = (select to_char(nof_pk)||'*' from nof_bzns_info where nof_pk = prssd_snowtam.nof_pk and SERIE_CODE = '*' and (ACCESS_LEVEL = 'ALL' or ACCESS_LEVEL = '" & user_group_code & "'))"
                ' Keeps SNOWTAMs observed within 24 hours of the database time. Both values are
                ' read as MMddHHmm in the same year, and the difference in days is multiplied by
                ' 24. An observation 22 hours earlier gives 22 and is kept; one 30 hours earlier
                ' gives 30 and is dropped.
                svc_strsql &= " and (to_number(to_date('" & nowtime_md & "','mmddhh24mi') - to_date(OBSERV_TIME,'mmddhh24mi')) * 24 <= 24 "
                svc_strsql &= "        or (substr('mmddhh24mi',1,4) = '0101' and substr(OBSERV_TIME,1,4) = '1231' and "
                svc_strsql &= "           (to_number(to_date('" & nowtime_md & "','mmddhh24mi') - to_date('01010000','mmddhh24mi')) * 24) + "
                svc_strsql &= "           (to_number(to_date('12312359','mmddhh24mi') - to_date(OBSERV_TIME,'mmddhh24mi')) * 24) <= 24))"

                ' The SNOWTAM number gets the SW prefix, and null R, S and T items come back as
                ' the text NULL.
                oc.CommandText = "Select 'SW'||SNOWTAM_NO SNOWTAM_NO ,OBSERV_TIME,RWY_DESC,NVL(trim(ITEM_R),'NULL') ITEM_R ,NVL(trim(ITEM_S),'NULL') ITEM_S ,NVL(trim(ITEM_T),'NULL') ITEM_T FROM PRSSD_SNOWTAM  WHERE " & svc_strsql & " AND nvl(is_deleted,'N') <> 'Y' AND  IS_VALID = 'Y' "
                da.SelectCommand = oc
                previous_location = current_location
                ds.Reset()
                da.Fill(ds, "PIB")
                krecordcount = ds.Tables(0).Rows.Count
                ' A FIR's own pass prints no SNOWTAM heading, and an aerodrome pass inside a FIR
                ' prints one only when it has rows. A requested aerodrome prints its heading
                ' again, so the SNOWTAM block has its own title.
                If location_type = "FIR" Then
                    If binclude_ad Then
                        If krecordcount > 0 Then
                            Response.Write(cell_str)
                        End If
                    End If
                Else
                    If bairodrome_cell_show = True Then

                        If krecordcount > 0 Then
                            Response.Write(cell_str)
                        End If
                    Else
                        Response.Write(cell_str)
                    End If
                End If

                For row_index = 0 To ds.Tables(0).Rows.Count - 1
                    bsnowtamrecord = True
                    If row_index = 0 Then
                        printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber4"" height=""62"">" & lineseparator
                        Response.Write(printstr)

                    End If
                    printstr = "			<tr><td width=""11%"" height=""16""><p align=""center""></p></td>" & lineseparator
                    Response.Write(printstr)
                    col_str = ds.Tables(0).Rows(row_index).Item("Snowtam_no")
                    printstr = "				<td width=""14%"" height=""16"">" & col_str & "</td>" & lineseparator
                    Response.Write(printstr)
                    col_str = ds.Tables(0).Rows(row_index).Item("OBSERV_TIME")
                    printstr = "				<td width=""70%"" height=""16"">B) " & col_str & "</td>" & lineseparator
                    Response.Write(printstr)
                    col_str = ds.Tables(0).Rows(row_index).Item("RWY_DESC")
                    col_str = col_str.Replace(vbCrLf, "<br>")
                    col_str = col_str.Replace(vbLf, "<br>")
                    printstr = "				<tr><td" & " width=""11%"" height=""16""></td>" & _
                            "<td width=""14%"" height=""16""></td>" & _
                            "<td width=""70%"" height=""16""> " & col_str & "</td>" & lineseparator
                    Response.Write(printstr)

                    col_str = ds.Tables(0).Rows(row_index).Item("ITEM_R")
                    If Not (col_str = "NULL") Then
                        printstr = "				<tr><td width=""11%"" height=""16""></td>" & _
                            "<td width=""14%"" height=""16""></td>" & _
                            "<td width=""70%"" height=""16"">R) " & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                    End If
                    col_str = ds.Tables(0).Rows(row_index).Item("ITEM_S")
                    If Not (col_str = "NULL") Then
                        printstr = "				<tr><td width=""11%"" height=""16""></td>" & _
                            "<td width=""14%"" height=""16""></td>" & _
                            "<td width=""70%"" height=""16"">S) " & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                    End If
                    col_str = ds.Tables(0).Rows(row_index).Item("ITEM_T")
                    If Not (col_str = "NULL") Then
                        col_str = col_str.Replace(vbCrLf, "<br>")
                        col_str = col_str.Replace(vbLf, "<br>")
                        printstr = "				<tr><td width=""11%"" height=""16""></td>" & _
                        "<td width=""14%"" height=""16""></td>" & _
                        "<td width=""70%"" height=""16"">T) " & col_str & "</td>" & lineseparator
                        Response.Write(printstr)
                    End If

                    printstr = "			</tr>" & lineseparator
                    Response.Write(printstr)
                    ' 空一行
                    printstr = "            <tr><td width=""907"" height=""10%"" colspan=""5""><FONT face=""宋体"">&nbsp;</FONT></td></tr>" & lineseparator
                    Response.Write(printstr)

                Next
                printstr = "		</table>" & lineseparator
                Response.Write(printstr)
                ' The national section normally leaves through nextlocation before this point. It
                ' arrives here only when its area name was missing, and is closed the same way, by
                ' clearing the flag and resetting rownum.
                If bairodrome_cell_show Then
                    bairodrome_cell_show = False
                    rownum = -1
                Else
                    ' The no-SNOWTAMs line is written only for requested aerodromes and
                    ' alternates, never for a FIR pass.
                    If Not bsnowtamrecord Then
                        If Not (location_type = "FIR") Then
                            printstr = "			<p align=""center""><b><i>** 没有 SNOWTAMS **</i></b></td></tr> </p>" & lineseparator
                            Response.Write(printstr)
                        End If
                    End If
                    ' In ADFIR mode, while bairodrome_check is on, the next aerodrome of the FIR
                    ' is taken and control jumps back into the FIR branch. rownum is not advanced,
                    ' so these passes do not count toward the loop bound. In ROUTE mode a FIR's
                    ' aerodromes never get their own passes.
                    If notamtype = "ADFIR" Then
                        If location_type = "FIR" Then
                            If bairodrome_check Then
                                i_airodrome_count += 1
                                binclude_ad = True
                                GoTo loopfirincludead
                            End If
                        End If
                    End If
                End If
nextlocation:
            Next

            Dim strOutputTime As String

            svc_senddata = False
            shown_svc_keys = ""
            svc_senddata_aec = ""
            ' SVC messages: only those flagged for the PIB and not deleted. The empty
            ' strOutputTime adds no age limit.
            svc_strsql = " nvl(IS_PIB , 'N') = 'Y' and nvl(is_deleted,'N') <> 'Y'"
            strOutputTime = ""
            If strOutputTime.Trim <> "" Then
                svc_strsql = svc_strsql & " and (sysdate - rcv_time <= " & strOutputTime & ")"
            End If
            ' The user group is worked out again from notamtype and mapped to the language column:
            ' DOM reads LOC messages, and INTL reads ENG.
            user_group_code = Trim(Request.QueryString("notamtype"))
            If Mid(user_group_code, 2, 1) = "1" Then
                user_group_code = "DOM"
            Else
                user_group_code = "INTL"
            End If
            If user_group_code = "DOM" Then
                user_group_code = "LOC"
            Else
                user_group_code = "ENG"
            End If
            svc_strsql = svc_strsql & " and language = '" & user_group_code & "'"
            ' Same overlap test as the NOTAM query, but without the PERM/EST/UFN rule.
            ' ls_end_limit and stringdate are set only inside the location loop, at loopfirstart.
            svc_strsql = svc_strsql & " AND ( not (nvl(item_c_date,to_date('9999/12/31/23:59','yyyy/mm/dd/hh24:mi')) < to_date('" & SqlQuote(ls_end_limit) & "','yyyy/mm/dd/hh24:mi')" & _
                " or nvl(item_b_date,to_date('0001/01/01/01:01','yyyy/mm/dd/hh24:mi')) > to_date('" & SqlQuote(stringdate) & "','yyyy/mm/dd/hh24:mi')))"
            ' All matching SVC rows are loaded once into vtable and then filtered in memory per
            ' location with DataTable.Select. Inside the loop, only the name and aerodrome lookups
            ' go to the database.
            oc.CommandText = " select PRSSD_SVC_PK , nvl(trim(SVC_NO) , 'SVC') as svc_no , item_q , item_a , item_b , item_c , item_b_date , item_c_date , SVC_BODY from prssd_svc  WHERE " & svc_strsql
            da.SelectCommand = oc
            ds.Reset()
            da.Fill(ds, "PIB")
            vtable = ds.Tables(0)
            svc_counter = vtable.Rows.Count
            If svc_counter > 0 Then
                svc_senddata = False
                svc_location_str = Trim(Request.QueryString("airport_code")) & Trim(Request.QueryString("fir_code"))
                ' The location list is parsed again from a fresh copy, exactly as before: one code
                ' per pass, ending at the first entry shorter than four characters.
                For rownum = 0 To svc_location_str.Length
                    svc_strsql = ""
                    code_length = InStr(svc_location_str, "*")
                    code_length = code_length - 1
                    If code_length < 4 Then   '没有机场了 退出循环
                        Exit For
                    End If
                    svc_location = Left(svc_location_str, code_length)
                    svc_location_str = Mid(svc_location_str, code_length + 2)

                    ' For a FIR, SVCs are listed per aerodrome of the FIR first, then for the FIR
                    ' itself by item Q. Unlike the NOTAM part, a missing FIR name does not skip
                    ' the code; the bare code becomes the title.
                    If svc_location Like "*IR" Then
                        bairodrome = False
                        svc_location = Left(svc_location, 4)
                        oc.CommandText = "select NAME_LOC from area where code = '" & SqlQuote(svc_location) & "' and AREA_TYPE = 'FIR' AND rownum = 1 "
                        objReader = oc.ExecuteReader
                        If objReader.Read Then
                            stra_firloc = objReader.GetValue(0).ToString
                            objReader.Close()
                            fir_title = svc_location & "(" & stra_firloc & ")"
                        Else
                            objReader.Close()
                            fir_title = svc_location
                        End If

                        oc.CommandText = " SELECT AERO_CODE , AERO_NAME , AERO_NAME_C , AERO_NAME_E FROM aero_fir_ln_v WHERE FIR_CODE = '" & SqlQuote(svc_location) & "' ORDER BY AERO_CODE"
                        foa.SelectCommand = oc
                        fds.Reset()
                        foa.Fill(fds, "FIRIncludeAD")
                        foafir = fds.Tables(0).Rows.Count
                        bairodrome = False
                        If foafir > 0 Then
                            bairodrome_check = True
                            svc_printstr = ""
                            bairodrome = False
                            For icount = 0 To foafir - 1
                                foa_airode_code = fds.Tables("FIRIncludeAD").Rows(icount)("AERO_CODE").Trim
                                foa_airode_name = fds.Tables("FIRIncludeAD").Rows(icount)("AERO_NAME").Trim
                                ' Aerodrome SVC rows must match item A exactly.
                                afirrows = vtable.Select("item_a = '" & foa_airode_code & "'")
                                krecordcount = afirrows.Length
                                If krecordcount > 0 Then
                                    ' bairodrome makes the FIR title print once, before the first
                                    ' aerodrome that has SVCs. A FIR whose aerodromes have no SVCs
                                    ' prints no title in this loop.
                                    If bairodrome = False Then
                                        bairodrome = True
                                        svc_printstr = svc_printstr & Space(24) & fir_title & lineseparator
                                        cell_str = "			<p align=""center""><b>" & fir_title & "</b></p>" & lineseparator
                                        Response.Write(cell_str)
                                    End If
                                    cell_str = foa_airode_code & "(" & foa_airode_name & ")"
                                    svc_printstr = svc_printstr & Space(24) & cell_str & lineseparator
                                    cell_str = "			<p align=""center""><b>" & cell_str & "</b></p>" & lineseparator
                                    Response.Write(cell_str)
                                    printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber44"" height=""62"">" & lineseparator
                                    Response.Write(printstr)
                                    For rownum2 = 0 To krecordcount - 1
                                        printstr = "			<tr><td width=""9%"" height=""16""><p align=""center""></p></td>" & lineseparator
                                        Response.Write(printstr)
                                        tmp_appre_code = afirrows(rownum2)("PRSSD_SVC_PK").ToString
                                        telex_serial = afirrows(rownum2)("svc_no")
                                        qline_str = afirrows(rownum2)("item_q")
                                        itema = afirrows(rownum2)("item_a")
                                        ' svc_printstr builds a plain-text copy of the same
                                        ' entries, with titles indented by 24 spaces and CR LF
                                        ' line ends. It is later joined into svc_senddata_aec.
                                        svc_printstr = svc_printstr & telex_serial & " " & itema & lineseparator
                                        printstr = "				<td width=""10%"" height=""16""><p align=""center"">" & telex_serial & "</p></td>" & lineseparator
                                        Response.Write(printstr)

                                        printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                        Response.Write(printstr)
                                        bsvc_shown = False
                                        ' Same whole-key test as for NOTAMs, but over SVC keys. A
                                        ' repeated SVC shows the placeholder instead of B, C and
                                        ' its body.
                                        If InStr(1, shown_svc_keys & "//", "//" & tmp_appre_code & "//") > 0 Then
                                            bsvc_shown = True
                                        Else
                                            shown_svc_keys = shown_svc_keys & "//" & tmp_appre_code
                                        End If
                                        If bsvc_shown Then
                                            svc_printstr = svc_printstr & itemc_showall & lineseparator & lineseparator
                                            printstr = "				<td width=""76%"" height=""16""> " & itemc_showall & "</td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                            Response.Write(printstr)

                                        Else
                                            itemb = afirrows(rownum2)("item_b")
                                            svc_printstr = svc_printstr & "B) " & itemb & Space(3)
                                            itemc = afirrows(rownum2)("item_c")
                                            svc_printstr = svc_printstr & "C) " & itemc & Space(3)

                                            printstr = "				<td width=""36%"" height=""16"">B) " & itemb & space_str & " C) " & itemc & "</td>" & lineseparator
                                            Response.Write(printstr)

                                            printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                            Response.Write(printstr)
                                            svc_body = afirrows(rownum2)("svc_body")

                                            ' The plain-text copy gets a CR LF before the body
                                            ' unless the body already starts with one, so the body
                                            ' always begins on its own line.
                                            If Left(svc_body, 2) <> lineseparator Then
                                                svc_printstr = svc_printstr & lineseparator
                                            End If
                                            svc_printstr = svc_printstr & svc_body & lineseparator & lineseparator

                                            ' Line breaks are converted for the HTML cell only
                                            ' after the plain-text copy has been taken.
                                            svc_body = svc_body.Replace(vbCrLf, "<br>")
                                            svc_body = svc_body.Replace(vbLf, "<br>")

                                            printstr = "				<td width=""76%"" height=""15""> " & svc_body & "</td>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "			</tr><tr><td></td><td></td></tr>" & lineseparator
                                            Response.Write(printstr)
                                            printstr = "            <tr><td width=""907"" height=""10%"" colspan=""5""><FONT face=""宋体"">&nbsp;</FONT></td></tr>" & lineseparator
                                            Response.Write(printstr)


                                        End If
                                    Next
                                    printstr = "		</table>" & lineseparator
                                    Response.Write(printstr)
                                End If

                            Next
                            svc_senddata_fir = ""
                            ' FIR-level SVCs are those whose item Q is the FIR code. Unlike the
                            ' aerodrome rows, an SVC already shown is left out here entirely
                            ' rather than shown as the placeholder.
                            svcrow = vtable.Select("item_q = '" & SqlQuote(svc_location) & "'")
                            krecordcount = svcrow.Length
                            bairodrome = False
                            For rownum2 = 0 To krecordcount - 1
                                tmp_appre_code = svcrow(rownum2)("PRSSD_SVC_PK").ToString
                                telex_serial = svcrow(rownum2)("svc_no")
                                qline_str = svcrow(rownum2)("item_q")
                                itema = svcrow(rownum2)("item_a")
                                bsvc_shown = False
                                If InStr(1, shown_svc_keys & "//", "//" & tmp_appre_code & "//") > 0 Then
                                    bsvc_shown = True
                                End If
                                If bsvc_shown = False Then
                                    shown_svc_keys = shown_svc_keys & "//" & tmp_appre_code
                                    ' bairodrome was reset above, so the FIR title is printed
                                    ' again before the first FIR-level row, and the table is
                                    ' opened only then.
                                    If bairodrome = False Then
                                        cell_str = "			<p align=""center""><b>" & fir_title & "</b></p>" & lineseparator
                                        Response.Write(cell_str)
                                        printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber44"" height=""62"">" & lineseparator
                                        Response.Write(printstr)
                                        bairodrome = True
                                    End If
                                    printstr = "			<tr><td width=""9%"" height=""16""><p align=""center""></p></td>" & lineseparator
                                    Response.Write(printstr)
                                    svc_senddata_fir = svc_senddata_fir & telex_serial & " " & itema & lineseparator
                                    printstr = "				<td width=""10%"" height=""16""><p align=""center"">" & telex_serial & "</p></td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                    Response.Write(printstr)
                                    itemb = svcrow(rownum2)("item_b")
                                    svc_senddata_fir = svc_senddata_fir & "B) " & itemb & Space(3)
                                    itemc = svcrow(rownum2)("item_c")
                                    svc_senddata_fir = svc_senddata_fir & "C) " & itemc & Space(3)
                                    printstr = "				<td width=""36%"" height=""16"">B) " & itemb & space_str & " C) " & itemc & "</td>" & lineseparator
                                    Response.Write(printstr)

                                    printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                    Response.Write(printstr)
                                    svc_body = svcrow(rownum2)("svc_body")
                                    If Left(svc_body, 2) <> lineseparator Then
                                        svc_senddata_fir = svc_senddata_fir & lineseparator
                                    End If

                                    svc_body = svc_body.Replace(vbCrLf, "<br>")
                                    svc_body = svc_body.Replace(vbLf, "<br>")

                                    printstr = "				<td width=""76%"" height=""15""> " & svc_body & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			</tr><tr><td></td><td></td></tr>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "            <tr><td width=""907"" height=""10%"" colspan=""5""><FONT face=""宋体"">&nbsp;</FONT></td></tr>" & lineseparator
                                    Response.Write(printstr)

                                    svc_senddata_fir = svc_senddata_fir & svc_body & lineseparator & lineseparator

                                End If

                            Next
                            printstr = "		</table>" & lineseparator
                            Response.Write(printstr)
                            ' When either part has content, the FIR's plain text is joined with
                            ' its title: FIR-level entries first, then the aerodrome entries.
                            If svc_senddata_fir.Length > 0 Or svc_printstr.Length > 0 Then
                                svc_senddata_aec = svc_senddata_aec & lineseparator & Space(24) & fir_title & lineseparator & svc_senddata_fir & lineseparator & svc_printstr
                            End If
                        Else
                            ' A FIR without aerodromes shows only its item Q rows, with the
                            ' placeholder for repeats. The title and table appear only when there
                            ' are rows.
                            bairodrome_check = False
                            svcrow = vtable.Select("item_q = '" & SqlQuote(svc_location) & "'")
                            krecordcount = svcrow.Length
                            If krecordcount > 0 Then

                                svc_senddata_aec = svc_senddata_aec & Space(24) & fir_title & lineseparator
                                cell_str = "			<p align=""center""><b>" & fir_title & "</b></p>" & lineseparator
                                Response.Write(cell_str)
                                printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber44"" height=""62"">" & lineseparator
                                Response.Write(printstr)
                                For rownum2 = 0 To krecordcount - 1
                                    printstr = "			<tr><td width=""9%"" height=""16""><p align=""center""></p></td>" & lineseparator
                                    Response.Write(printstr)
                                    tmp_appre_code = svcrow(rownum2)("PRSSD_SVC_PK").ToString
                                    telex_serial = svcrow(rownum2)("svc_no")
                                    qline_str = svcrow(rownum2)("item_q")
                                    itema = svcrow(rownum2)("item_a")
                                    svc_senddata_aec = svc_senddata_aec & telex_serial & " " & itema & lineseparator
                                    printstr = "				<td width=""10%"" height=""16""><p align=""center"">" & telex_serial & "</p></td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                    Response.Write(printstr)

                                    bsvc_shown = False
                                    If InStr(1, shown_svc_keys & "//", "//" & tmp_appre_code & "//") > 0 Then
                                        bsvc_shown = True
                                    Else
                                        shown_svc_keys = shown_svc_keys & "//" & tmp_appre_code
                                    End If
                                    If bsvc_shown Then
                                        svc_senddata_aec = svc_senddata_aec & itemc_showall & lineseparator & lineseparator

                                        printstr = "				<td width=""76%"" height=""16""> " & itemc_showall & "</td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                        Response.Write(printstr)

                                    Else
                                        itemb = svcrow(rownum2)("item_b")
                                        svc_senddata_aec = svc_senddata_aec & "B) " & itemb & Space(3)
                                        itemc = svcrow(rownum2)("item_c")
                                        svc_senddata_aec = svc_senddata_aec & "C) " & itemc & Space(3)
                                        printstr = "				<td width=""36%"" height=""16"">B) " & itemb & space_str & " C) " & itemc & "</td>" & lineseparator
                                        Response.Write(printstr)

                                        printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                        Response.Write(printstr)
                                        svc_body = svcrow(rownum2)("svc_body")

                                        If Left(svc_body, 2) <> lineseparator Then
                                            svc_senddata_aec = svc_senddata_aec & lineseparator
                                        End If
                                        svc_senddata_aec = svc_senddata_aec & svc_body & lineseparator & lineseparator
                                        svc_body = svc_body.Replace(vbCrLf, "<br>")
                                        svc_body = svc_body.Replace(vbLf, "<br>")

                                        printstr = "				<td width=""76%"" height=""15""> " & svc_body & "</td>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "			</tr><tr><td></td><td></td></tr>" & lineseparator
                                        Response.Write(printstr)
                                        printstr = "            <tr><td width=""907"" height=""10%"" colspan=""5""><FONT face=""宋体"">&nbsp;</FONT></td></tr>" & lineseparator
                                        Response.Write(printstr)
                                    End If

                                Next
                                printstr = "		</table>" & lineseparator
                                Response.Write(printstr)
                            End If
                        End If
                    Else
                        ' svc_printstr is reused to hold the last three characters of the code.
                        ' ALT marks an alternate aerodrome, so a code like ABCDALT gets the
                        ' alternate label while ABCDAD does not.
                        svc_printstr = Right(svc_location, 3)
                        location_type = "AD"
                        svc_location = Left(svc_location, 4)
                        ' Aerodrome SVCs match item A exactly, unlike aerodrome NOTAMs, which
                        ' match when item A contains the code. The name lookup and heading happen
                        ' only when rows exist, and a missing name leaves the bare code.
                        svcrow = vtable.Select("item_a = '" & SqlQuote(svc_location) & "'")
                        krecordcount = svcrow.Length
                        If krecordcount > 0 Then

                            oc.CommandText = "select SITE_NAME from SITE where SITE_CODE = '" & SqlQuote(svc_location) & "' AND SITE_TYPE = 'AERODROME' AND rownum = 1 "
                            objReader = oc.ExecuteReader
                            If objReader.Read Then
                                stra_firloc = objReader.GetValue(0).ToString
                                objReader.Close()
                                cell_str = svc_location & "(" & stra_firloc & ")"
                            Else
                                objReader.Close()
                                cell_str = svc_location
                            End If
                            If svc_printstr = "ALT" Then
                                cell_str = "备降机场:" & cell_str
                            End If
                            svc_senddata_aec = svc_senddata_aec & Space(24) & cell_str & lineseparator
                            cell_str = "			<p align=""center""><b>" & cell_str & "</b></p>" & lineseparator
                            Response.Write(cell_str)
                            printstr = "		<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""BORDER-COLLAPSE: collapse"" bordercolor=""#111111"" width=""100%"" id=""AutoNumber44"" height=""62"">" & lineseparator
                            Response.Write(printstr)
                            For rownum2 = 0 To krecordcount - 1
                                printstr = "			<tr><td width=""9%"" height=""16""><p align=""center""></p></td>" & lineseparator
                                Response.Write(printstr)
                                tmp_appre_code = svcrow(rownum2)("PRSSD_SVC_PK").ToString
                                telex_serial = svcrow(rownum2)("svc_no")
                                qline_str = svcrow(rownum2)("item_q")
                                itema = svcrow(rownum2)("item_a")
                                svc_senddata_aec = svc_senddata_aec & telex_serial & " " & itema & lineseparator
                                printstr = "				<td width=""10%"" height=""16""><p align=""center"">" & telex_serial & "</p></td>" & lineseparator
                                Response.Write(printstr)
                                printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                Response.Write(printstr)
                                bsvc_shown = False
                                If InStr(1, shown_svc_keys & "//", "//" & tmp_appre_code & "//") > 0 Then
                                    bsvc_shown = True
                                Else
                                    shown_svc_keys = shown_svc_keys & "//" & tmp_appre_code
                                End If
                                If bsvc_shown Then
                                    svc_senddata_aec = svc_senddata_aec & itemc_showall & lineseparator & lineseparator

                                    printstr = "				<td width=""76%"" height=""16""> " & itemc_showall & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                    Response.Write(printstr)
                                Else
                                    itemb = svcrow(rownum2)("item_b")
                                    svc_senddata_aec = svc_senddata_aec & "B) " & itemb & Space(3)
                                    itemc = svcrow(rownum2)("item_c")
                                    svc_senddata_aec = svc_senddata_aec & "C) " & itemc & Space(3)

                                    printstr = "				<td width=""36%"" height=""16"">B) " & itemb & space_str & " C) " & itemc & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			</tr><tr><td width=""9%"" height=""15""></td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "				<td width=""10%"" height=""16"" align=""center"" valign=""top"" >" & itema & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			    <td width=""7%"" height=""16""></td>" & lineseparator
                                    Response.Write(printstr)
                                    svc_body = svcrow(rownum2)("svc_body")

                                    If Left(svc_body, 2) <> lineseparator Then
                                        svc_senddata_aec = svc_senddata_aec & lineseparator
                                    End If
                                    svc_senddata_aec = svc_senddata_aec & svc_body & lineseparator & lineseparator

                                    svc_body = svc_body.Replace(vbCrLf, "<br>")
                                    svc_body = svc_body.Replace(vbLf, "<br>")

                                    printstr = "				<td width=""76%"" height=""15""> " & svc_body & "</td>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "			</tr><tr><td></td><td></td></tr>" & lineseparator
                                    Response.Write(printstr)
                                    printstr = "            <tr><td width=""907"" height=""10%"" colspan=""5""><FONT face=""宋体"">&nbsp;</FONT></td></tr>" & lineseparator
                                    Response.Write(printstr)

                                End If
                            Next
                            printstr = "		</table>" & lineseparator
                            Response.Write(printstr)
                        End If
                    End If
                Next

                vtable.Reset()
            End If
            ' Written after all locations, whether or not anything was found.
            printstr = "			<p align=""center""><b><i><font face=""MS Sans Serif"" size=""4"">End of PIB</font></i></b></p>" & lineseparator
            Response.Write(printstr)
            Finally
                ' Closes the connection even when a query or write above throws.
                oConn.Close()
            End Try

        End Sub
    End Class
End Namespace
