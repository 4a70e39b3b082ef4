Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text

Partial Public Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders the admission search result as an HTML table written straight to the response. When
    ''' every criterion is blank it skips the database and writes an empty table with one
    ''' placeholder row. Otherwise it normalizes the patient number and calls
    ''' IPAdmissionBLL.GetIPListSearch. Exceptions while building or writing the HTML are logged and
    ''' not rethrown. The search query itself runs outside the Try blocks, so its exceptions reach
    ''' the caller.
    ''' </summary>
    Private Sub GetIp_ListForAdmission(ByVal ptno As String, ByVal ChkPList As String, ByVal dcname As String, ByVal cusname As String, ByVal insname As String, ByVal ptname As String, ByVal phn As String, ByVal admfrom As String, ByVal admto As String, ByVal mhcode As String)
        Dim genF As New GenFunction
        Dim ipadtbl As New DataTable
        Dim ip As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim sb As New StringBuilder
        Dim Fromdate As Date
        Dim Todate As Date

        Dim iRow As Integer = 0
        ' Dates must be dd/MM/yyyy. Blank or unreadable text leaves Fromdate and Todate at
        ' Date.MinValue, which GetIPListSearch treats as no bound.
        genF.ConvertToDate(admfrom, Fromdate, "dd/MM/yyyy")
        genF.ConvertToDate(admto, Todate, "dd/MM/yyyy")
        ' The test uses the raw strings, so date text that fails to parse still counts as a
        ' criterion and the search runs without that date bound. In VB, Nothing = "" is True, so a
        ' Nothing argument counts as blank. ChkPList takes no part in this test.
        If ptname = "" And ptno = "" And dcname = "" And cusname = "" And insname = "" And phn = "" And admfrom = "" And admto = "" And mhcode = "" Then
            Try
                sb.AppendLine("<div id='DivDashBoardIP'  style='width:100%;'>")
                sb.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 100%;'>")
                sb.AppendLine("    <table   border='0' cellspacing='0' cellpadding='0' style='padding:0px;width:100%';  class='CommonTable' id='tblIpList1'>")
                sb.AppendLine("    <thead>")
                sb.AppendLine("      <tr>")
                sb.AppendLine("        <th align='center'>Sl#</th>")
                sb.AppendLine("        <th align='center'>Admit Date</th>")
                sb.AppendLine("        <th align='center'>IP#</th>")
                sb.AppendLine("        <th style='text-align: left;'>Patient ID</th>")
                sb.AppendLine("        <th style='text-align: left;'>Patient Name </th>")
                sb.AppendLine("         <th style='text-align: left;'>Doctor</th>")
                sb.AppendLine("        <th style='text-align: left;'>Insurance</th>")
                sb.AppendLine("        <th style='text-align: left;'>Customer</th>")
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody>")

                ' One message cell plus seven empty cells keep the row's width equal to the eight
                ' header columns.
                sb.AppendLine("<tr>")
                sb.AppendLine("<td  >No data available in table</td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("<td></td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("<td ></td>")
                sb.AppendLine("</tr>")
                sb.AppendLine("        </tbody>")
                sb.AppendLine("</table>")
                sb.AppendLine("    </div>")
                sb.AppendLine(" </div>")
                Response.Write(sb.ToString())
            Catch ex As Exception
                genF.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
        Else
            Dim PID As String = ""
            ' PatientNumberConvert returns the stored spelling when one exists. A number typed in
            ' lower case then still meets the exact PT_NO comparison in the search.
            If ptno <> "" Then
                Dim ptbl As New Cylaza.Mediware.CAS.Domain.PatientBLL
                PID = ptbl.PatientNumberConvert(ptno)
            End If
            ipadtbl = ip.GetIPListSearch(PID, ChkPList, dcname, cusname, insname, ptname, phn, Fromdate, Todate, mhcode)
            Try
                sb.AppendLine("<div id='DivDashBoardIP'  style='width:100%; height:450px'>")
                sb.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 100%;'>")
                sb.AppendLine("    <table width='99.5%'  border='0' cellspacing='0' cellpadding='0' style='padding:0px'  class='CommonTable' id='tblIpList'>")
                sb.AppendLine("    <thead>")
                sb.AppendLine("      <tr>")
                sb.AppendLine("        <th style='text-align: left;'>Sl#</th>")
                sb.AppendLine("        <th style='text-align: left;'>Admit Date</th>")
                sb.AppendLine("        <th style='text-align: left;'>IP#</th>")
                sb.AppendLine("        <th style='text-align: left;'>Patient ID</th>")
                sb.AppendLine("        <th style='text-align: left;'>Patient Name </th>")
                sb.AppendLine("         <th style='text-align: left;'>Doctor</th>")
                sb.AppendLine("        <th style='text-align: left;'>Insurance</th>")
                sb.AppendLine("        <th style='text-align: left;'>Customer</th>")
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody>")
                ' iRow is the running serial shown in the first column.
                iRow = 0
                For Each dr As DataRow In ipadtbl.Rows
                    iRow = iRow + 1
                    ' Rows with IPC_STATUS 'R' are drawn red, which the legend after the table
                    ' explains.
                    If dr("IPC_STATUS").ToString() = "R" Then
                        sb.AppendLine("<tr class='searchclick' style='color:red'>")
                    Else
                        sb.AppendLine("<tr class='searchclick'>")
                    End If
                    ' The row's IP number, doctor code, admission date and patient number are kept
                    ' in hidden inputs. They are HTML-encoded because they sit inside quoted
                    ' attributes. IPD_DATE here uses the default ToString, so its text follows the
                    ' server culture, unlike the formatted date cell.
                    sb.AppendLine("<td style='text-align: left;'>" & iRow & " <input type='hidden' runat='server' id='ipnosearchhidden' value='" & HttpUtility.HtmlEncode(dr("IP_NO").ToString()) & "' /><input type='hidden' runat='server' id='docodesearchhidden' value='" & HttpUtility.HtmlEncode(dr("DO_CODE").ToString()) & "' /><input type='hidden' runat='server' id='admdatesearchhidden' value='" & HttpUtility.HtmlEncode(dr("IPD_DATE").ToString()) & "' /><input type='hidden' runat='server' id='ptnosearchhidden' value='" & HttpUtility.HtmlEncode(dr("PT_NO").ToString()) & "' /> </td>")
                    ' CDate throws on a null IPD_DATE, which aborts the table through the Catch.
                    ' GetDateString uses the invariant culture with a 12-hour clock and AM/PM.
                    sb.AppendLine("<td style='text-align: left;'>" & genF.GetDateString(CDate(dr("IPD_DATE")), "dd/MM/yyyy hh:mm:ss tt") & "</td>")
                    sb.AppendLine("<td style='text-align: left;'>" & HttpUtility.HtmlEncode(dr("IP_NO").ToString()) & "</td>")
                    sb.AppendLine("<td style='text-align: left;'>" & HttpUtility.HtmlEncode(dr("PT_NO").ToString()) & "</td>")
                    ' Dots are stripped from the salutation and one is added back, so "Mr." and
                    ' "Mr" both render "Mr.". A patient without a salutation (null from the left
                    ' join) shows as ".Name". The name is put in proper case, each word
                    ' capitalized.
                    sb.AppendLine("<td class='IpTableField' style='text-align: left; '>" & HttpUtility.HtmlEncode(dr("SACALIAS").ToString().Replace(".", "") & "." & StrConv(dr("PTC_PTNAME"), VbStrConv.ProperCase)) & " </td>")
                    ' "Dr." is written even when the admission has no doctor, leaving a bare
                    ' "Dr.".
                    sb.AppendLine("<td class='IpTableField' style='text-align: left; '>" & "Dr." & HttpUtility.HtmlEncode(StrConv(dr("DOC_NAME").ToString(), VbStrConv.ProperCase)) & "</td>")
                    sb.AppendLine("<td class='IpTableField' style='text-align: left; '>" & HttpUtility.HtmlEncode(dr("INC_DESC").ToString()) & "</td>")
                    sb.AppendLine("<td class='IpTableField' style='text-align: left;'>" & HttpUtility.HtmlEncode(dr("CUC_NAME").ToString()) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("        </tbody>")
                sb.AppendLine("</table>")
                sb.AppendLine("    </div>")
                sb.AppendLine(" </div>")
                ' This legend is written only in the result layout, never with the empty
                ' placeholder table.
                sb.AppendLine("<div id='Indication'  style='width:100%;box-sizing:border-box;margin-top:-9px;'>")
                sb.AppendLine("<img style='margin-right: 2px;margin-left: 10px; margin-top: -1px; float: left;' alt='' src='../img/info.png'>")
                sb.AppendLine("<label style=''>")
                sb.AppendLine("<b>Red colour indicates discharge entry.</b>")
                sb.AppendLine("  </label>")
                sb.AppendLine(" </div>")
                Response.Write(sb.ToString())
            Catch ex As Exception
                genF.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads docode, fdate, tdate and stat from the request and queries bookings through
    ''' RoomAllotmentBLL.GetData. It writes one row per booking with a status drop-down, and only
    ''' the header when none match. Every step is inside the Try and the response is written at the
    ''' end, so any failure is logged and nothing is written.
    ''' </summary>
    Public Sub RoomAllotment()
        Dim genF As New GenFunction
        Dim sb As New StringBuilder
        Dim dtRmAlt As New DataTable
        Dim Fromdate As Date
        Dim Todate As Date

        Dim RmAlt As New Cylaza.Mediware.CAS.Domain.RoomAllotmentBLL

        Try
            ' Blank or non-dd/MM/yyyy dates stay Date.MinValue and drop that bound. A missing
            ' docode or stat is Nothing, which Db.Query binds as blank text, so it filters
            ' nothing.
            genF.ConvertToDate(Request("fdate"), Fromdate, "dd/MM/yyyy")
            genF.ConvertToDate(Request("tdate"), Todate, "dd/MM/yyyy")
            dtRmAlt = RmAlt.GetData(Request("docode"), Fromdate, Todate, Request("stat"))

            If dtRmAlt.Rows.Count > 0 Then
                sb.AppendLine("<table class='CommonTable dataTable' id='rptRoomAltTable' align='center' cellpadding='5' cellspacing='0' style='width:100%'><thead>")
                sb.AppendLine(" <tr>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Room Type</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Patient ID</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Name</th>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Booked Date</th>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Booking Date</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Doctor</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Status</th>")
                sb.AppendLine("</tr></thead><tbody>")

                For Each dr As DataRow In dtRmAlt.Rows
                    sb.AppendLine("<tr>")
                    sb.AppendLine(" <td style='width: 10%; padding-left:1%'>" & HttpUtility.HtmlEncode(IIf(IsDBNull(dr("RTC_DESC").ToString()), "", dr("RTC_DESC"))) & "</td>")
                    sb.AppendLine(" <td style='width: 20%; padding-left:1%'>" & HttpUtility.HtmlEncode(IIf(IsDBNull(dr("PT_NO").ToString()), "", dr("PT_NO"))) & "</td>")
                    ' The salutation loses its dots and is followed by ". " and the proper-cased
                    ' name. A null name gives an empty name part.
                    sb.AppendLine(" <td style='width: 20%; padding-left:1%'>" & HttpUtility.HtmlEncode(IIf(IsDBNull(dr("sacalias").ToString()), "", dr("sacalias").ToString().Replace(".", ""))) & ". " & HttpUtility.HtmlEncode(If(IsDBNull(dr("PTC_PTNAME")), "", StrConv(dr("PTC_PTNAME"), VbStrConv.ProperCase))) & "</td>")
                    ' CDate throws on a null BKD_DATE or BKD_BOOKING, discarding the whole table
                    ' through the Catch.
                    sb.AppendLine(" <td style='width: 10%; padding-left:1%'>" & CDate(dr("BKD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                    sb.AppendLine(" <td style='width: 10%; padding-left:1%'>" & CDate(dr("BKD_BOOKING")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                    sb.AppendLine(" <td style='width: 20%; padding-left:1%'>Dr." & HttpUtility.HtmlEncode(If(IsDBNull(dr("DOC_NAME")), "", StrConv(dr("DOC_NAME"), VbStrConv.ProperCase))) & "</td>")
                    ' The booking number shares the cell with the status drop-down, so each
                    ' drop-down can be tied to its booking.
                    sb.AppendLine(" <td style='width: 20%; padding-left:1%'><input type='hidden' runat='server' class='bkslno' value='" & dr("BK_SLNO") & "'/>")
                    If dr("BKC_CANCEL") <> "C" Then
                        sb.AppendLine(" <select id='Rptstatusselect' class='statRpt' runat='server' style='width:110px' >")
                    Else
                        sb.AppendLine(" <select  id='Rptstatusselect' class='statRpt' runat='server' style='width:110px' >")
                    End If


                    ' BKC_CANCEL values F, A and C each preselect their own option. Any other
                    ' value marks none, and the browser then shows the first option, Carry
                    ' Forward.
                    If dr("BKC_CANCEL") = "F" Then
                        sb.AppendLine("  <option value='F' selected='selected'>Carry Forward</option>")
                    Else
                        sb.AppendLine("  <option value='F'>Carry Forward</option>")
                    End If
                    If dr("BKC_CANCEL") = "A" Then
                        sb.AppendLine("  <option value='A' selected='selected'>Allotted</option>")
                    Else
                        sb.AppendLine("  <option value='A'>Allotted</option>")
                    End If
                    If dr("BKC_CANCEL") = "C" Then
                        sb.AppendLine("  <option value='C' selected='selected'>Cancelled</option>")
                    Else
                        sb.AppendLine("  <option value='C'>Cancelled</option>")
                    End If

                    sb.AppendLine("  </select></td>")
                Next
                ' The divstat hidden input with value 0 is written only when rows exist.
                sb.AppendLine("</tbody></table><input type='hidden' runat='server' id='divstat' value='0'/>")
            Else


                ' The header-only table keeps the same id and columns, so rptRoomAltTable exists
                ' in both cases.
                sb.AppendLine("<table class='CommonTable dataTable' id='rptRoomAltTable' align='center' cellpadding='5' cellspacing='0' style='width:100%'><thead>")
                sb.AppendLine(" <tr>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Room Type</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Patient ID</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Name</th>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Booked Date</th>")
                sb.AppendLine("<th width='10%' style='padding-left:1%'>Booking Date</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Doctor</th>")
                sb.AppendLine("<th width='20%' style='padding-left:1%'>Status</th>")
                sb.AppendLine("</tr></thead></table>")

            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            genF.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a currency autocomplete list from a Like condition on Cr_Name, which
    ''' IPAdmissionBLL.GetExchangeRate appends to its query as it is. With no match it writes a red
    ''' "Batch Not Found" message instead of a table. A Nothing seachval throws at ToUpper and is
    ''' only logged.
    ''' </summary>
    Public Sub GetExchangeRate(ByVal seachval As String)
        Dim objip As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dtbType As New DataTable
        Dim sb As New StringBuilder
        Dim iRow As Integer = 0
        Dim iCnt As Integer = 0
        Dim Whr As String
        Try
            ' Single quotes are doubled so the text stays inside the SQL literal, for example O'X
            ' becomes 'O''X'. The text is upper-cased, so lower-case names match only if the
            ' column's collation ignores case.
            Whr = " Cr_Name like '%" + seachval.ToUpper.Replace("'", "''") + "%'"
            dtbType = objip.GetExchangeRate(Whr)
            If dtbType.Rows.Count > 0 Then
                sb.AppendLine("<table class='clsDict'  cellspacing='1' border='1px' style='border-top:none;width:100%' id='TblAutocomplteUOM' tabindex=0 >")
                sb.AppendLine("<thead>")
                sb.AppendLine("<td>" & "Currency")
                sb.AppendLine("</td>")
                sb.AppendLine("<td>" & "Exch. Rate")
                sb.AppendLine("</td>")
                sb.AppendLine("</thead>")


                sb.AppendLine("<tbody>")
                For Each dr As DataRow In dtbType.Rows

                    ' Rows whose name is the literal text "null" are skipped. iRow and iCnt
                    ' advance only for written rows, so row ids stay consecutive.
                    If Not (dr("Cr_Name").ToString().Equals("null")) Then
                        ' Both cells call InsertCurrency with code, rate, name and notation passed
                        ' through JsArg. The visible name and rate go through HighlightMatch with
                        ' the raw search text.
                        sb.AppendLine("<tr tabindex='" & iRow & "'>" & "<td class='trclassUOM' tabindex='" & iRow & "' id=row_" & iCnt & "><a href='javascript:void(0)'  style='text-decoration: none' onclick=""javascript:InsertCurrency('" & JsArg(dr("Cr_Code")) & "','" & JsArg(dr("Cr_Rate")) & "','" & JsArg(dr("Cr_Name")) & "','" & JsArg(dr("Cr_Notation")) & "');"">" + HighlightMatch(dr("Cr_Name").ToString, seachval) & "</a></td>" & "<td class='trclassUOM' tabindex='" & iRow & "' id=row_" & iCnt & "><spab    onclick=""javascript:InsertCurrency('" & JsArg(dr("Cr_Code")) & "','" & JsArg(dr("Cr_Rate")) & "','" & JsArg(dr("Cr_Name")) & "','" & JsArg(dr("Cr_Notation")) & "');"">" + HighlightMatch(dr("Cr_Rate").ToString, seachval) & "</span></td></tr>")
                        iRow = iRow + 1
                        iCnt = iCnt + 1
                    End If
                Next
                sb.AppendLine("</tbody>")
                sb.AppendLine("</table>")

            Else
                sb.Append("<span style='color:red'>Batch Not Found<span>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim gFun As New GenFunction
            gFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Customer autocomplete for the hospital in Session("HoCode"). It filters by name substring,
    ''' and also by exact code when CustCode is present. It writes a list of links that call
    ''' InsertCustomer.
    ''' </summary>
    Private Sub GetCustomermulti(ByVal sWord As String)
        Dim IpAdmission As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dtcustomer As New DataTable
        Dim sb As New StringBuilder
        Dim whrCls As String

        Try
            ' An absent request value is Nothing, and Nothing <> "" is False in VB, so a missing
            ' CustCode acts like a blank one. Quotes in both values are doubled before they go
            ' into the where text.
            If Request("CustCode") <> "" Then
                whrCls = " CUC_NAME like '%" + sWord.ToUpper.Replace("'", "''") + "%' AND CU_CODE='" + Request("CustCode").Trim().Replace("'", "''") + "'"
            Else
                whrCls = " CUC_NAME like '%" + sWord.ToUpper.Replace("'", "''") + "%'"
            End If
            ' If Session("HoCode") is missing, ToString throws and the exception is only logged.
            dtcustomer = IpAdmission.GetCustomermulti(whrCls, Session("HoCode").ToString())
            ' The list tags are written only when rows exist, so no match yields an empty
            ' response.
            If dtcustomer.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            ' With ctrlId present, InsertCustomer gets four arguments: name, control id, code and
            ' CUC_INSURANCE. Otherwise it gets three, without the control id.
            If Request("ctrlId") <> "" Then
                For Each dr As DataRow In dtcustomer.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" & JsArg(dr("CUC_NAME")) & "','" & JsArg(Request("ctrlId")) & "','" & JsArg(dr("CU_CODE")) & "','" & JsArg(dr("CUC_INSURANCE")) & "');"">" + HighlightMatch(dr("CUC_NAME").ToString, sWord) & "</a></li>")
                Next
            Else
                For Each dr As DataRow In dtcustomer.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" & JsArg(dr("CUC_NAME")) & "','" & JsArg(dr("CU_CODE")) & "','" & JsArg(dr("CUC_INSURANCE")) & "');"">" + HighlightMatch(dr("CUC_NAME").ToString, sWord) & "</a></li>")
                Next
            End If
            If dtcustomer.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim gFun As New GenFunction
            gFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    Private Shared Function JsArg(ByVal value As Object) As String
        Return System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(value)).Replace("%", "\u0025"))
    End Function


End Class
