' Builds a nursing station's bed status panel as one HTML fragment and writes it straight to the
' response. NS_GetBedStatus reads the hospital settings and turns an optional category code into
' an SQL condition fragment. It then loads the bed rows and the current inpatient list and walks
' the beds sorted by room type and bed number, writing one div per bed under a header for each
' room type. A second pass over the same bed table builds a summary panel of counts per occupancy
' code, VIP beds and bystander beds. The markup is written only at the end, so any exception
' leaves the caller with no output from this method.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Data
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Reflection


Partial Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page

#Region "Bed Status"

    ''' <summary>
    ''' NSCode selects the nursing station; RcCatCode narrows which beds are fetched, and an empty
    ''' or all-blank code fetches every bed of the station.
    ''' </summary>
    Private Sub NS_GetBedStatus(ByVal NSCode As String, Optional ByVal RcCatCode As String = "")
        ' Created outside the Try so the Catch block can still log through it.
        Dim GF As New GenFunction
        Try
            Dim DtBedStatus As New DataTable
            Dim BedStatusBLL As New IPBedStatusBLL
            Dim IPAdmiss As New IPAdmissionBLL
            Dim SettingsBLL As New SettingsBLL
            Dim HospitalSettingsDto As New HospitalSettingsDto
            Dim DoWork As New StringBuilder
            Dim DtIPLIST As New DataTable
            ' Counts beds classed as Bystander while rendering; it becomes the Bystander figure of
            ' the summary.
            Dim RoomCount As Integer = 0
            ' Incremented for every bed row visited, including rows later skipped by the S filter,
            ' and also used as the unique suffix of each group div id.
            Dim BedCount As Integer
            ' Holds the room type description of the previous bed so a new header is written only
            ' when it changes.
            Dim Group As String = ""
            Dim statusclass As String = ""
            Dim whereCond As String = ""

            ' The settings supply DichargeHours, which both the S filter and the inpatient list
            ' query use.
            HospitalSettingsDto = SettingsBLL.GetHospitalSettings()
            ' Every fragment built below starts with " and", so it can follow a condition that
            ' already exists.
            If RcCatCode.Trim().Length > 0 Then
                If RcCatCode = "O" Then
                    ' O keeps beds flagged O that have at most one rmall row with no release date,
                    ' so a bed with two or more open allocations matches M instead.
                    whereCond = " and BED.BDC_OCCUP='" & RcCatCode & "' and (select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null)<=1"
                ElseIf RcCatCode = "VIP" Then
                    whereCond = " and BED.BDC_VIPBED='" & "Y" & "'"
                ElseIf RcCatCode = "M" Then
                    ' M is not a flag test; it is the count of open rmall allocations for the bed
                    ' being above one.
                    whereCond = " and (select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null)>1"
                ElseIf RcCatCode = "H" Then
                    whereCond = " and REQ_STATUS='" & "H" & "' "
                ElseIf RcCatCode = "N" Then
                    whereCond = " and BDC_OCCUP='" & "N" & "' "
                ElseIf RcCatCode = "S" Then
                    ' S keeps beds held by a bystander allocation (Rmc_Occupby 'B') for the
                    ' hospital code in session. The bracket opened here is closed inside the date
                    ' condition appended below, so both date branches must keep their closing
                    ' bracket.
                    whereCond = " and BED.BD_CODE In (Select Rmall.Bd_Code From Rmall,Ipadmiss Where Rmall.Ip_No = Ipadmiss.Ip_No And Rmall.Rmc_Occupby = 'B' "
                    ' Only admissions whose status resolves to 'N' through this Decode pass, and
                    ' Nvl turns a null status into 'N' first.
                    whereCond += " And  Decode(Nvl(Ipadmiss.Ipc_Status,'N'),'N','N',Trim(Ipadmiss.Ipc_Status),'','N') ='N' "

                    whereCond += " And Ipadmiss.Ipc_Mhcode = '" & HttpContext.Current.Session("hoCode") & "' "
                    ' Example: DichargeHours 6 at 3:00 PM gives a cutoff of 09:00:00 AM today,
                    ' formatted with the invariant culture to match the Oracle 'hh:mi:ss am' mask.
                    ' A null Ipd_Disc becomes Sysdate, so admissions with no discharge always
                    ' pass. With DichargeHours zero, the cutoff is midnight today.
                    If HospitalSettingsDto.DichargeHours <> 0 Then
                        whereCond += " And Nvl(Ipd_Disc,Sysdate) >= To_Date('" & Date.Now.AddHours(-HospitalSettingsDto.DichargeHours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am'))  "
                    Else
                        whereCond += " And Nvl(Ipd_Disc,Sysdate) >= To_Date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  "
                    End If

                Else
                    ' Any other code is compared directly with BED.BDC_OCCUP, with single quotes
                    ' doubled inside the literal.
                    whereCond = " and BED.BDC_OCCUP='" & RcCatCode.Replace("'", "''") & "'"
                End If

                DtBedStatus = BedStatusBLL.GetBedStatus(NSCode, whereCond, "Y")
            Else
                DtBedStatus = BedStatusBLL.GetBedStatus(NSCode, , "Y")
            End If
            ' The list runs up to the last second of today (tomorrow at midnight minus one second,
            ' 23:59:59). Beds are matched to patients and bystanders through BD_CODE.
            DtIPLIST = IPAdmiss.GetIPList(Date.Today.AddDays(1).AddSeconds(-1), NSCode, "", HospitalSettingsDto.DichargeHours, , "BS")

            DoWork.AppendLine("<div style='height:100%' id='DivDashBoardIP' class='LGShadow'>")
            DoWork.AppendLine("<h1>Bed Status</h1>")
            DoWork.AppendLine("<div style='padding-right:10px;' class='DivDashContainer'>")
            DoWork.AppendLine("<input type='text' name='search' class='input_single dispNone' placeholder='Search'>")

            ' An empty filter returns all rows, sorted by RTC_DESC then BDC_NO. The grouping below
            ' depends on this order, because it writes a header each time RTC_DESC changes, so
            ' beds of one type must be next to each other.
            Dim DtBedStatus_Room() As DataRow = DtBedStatus.Select("", "RTC_DESC,BDC_NO")

            For Each DR As DataRow In DtBedStatus_Room
                BedCount = BedCount + 1
                statusclass = ""
                ' A REQ_STATUS of H marks the bed Hold whatever its occupancy code is.
                If DR("REQ_STATUS").ToString = "H" Then
                    statusclass = "Hold"
                Else
                    Select Case DR("BDC_OCCUP")
                        Case "M"
                            statusclass = "Multiple"
                        Case "O"
                            statusclass = "occupied"
                            ' An occupied bed with any bystander row in the inpatient list is
                            ' shown as Bystander and adds one to RoomCount.
                            Dim DR_Bystanders() As DataRow = DtIPLIST.Select("BD_CODE='" & DR("BD_CODE") & "' And Rmc_Occupby = 'B' ")
                            If DR_Bystanders.Count > 0 Then
                                statusclass = "Bystander"
                                RoomCount = RoomCount + 1
                            End If
                            Exit Select
                        Case "A"
                            statusclass = "Available"
                            Exit Select
                        Case "T"
                            statusclass = "Discharged"
                            Exit Select
                        Case "R"
                            statusclass = "Renovation"
                            Exit Select
                        Case "N"
                            statusclass = "NotReady"
                            Exit Select
                        Case "F"
                            statusclass = "Fumigation"
                            Exit Select
                        Case "B"
                            statusclass = "Blocking"
                            Exit Select
                        Case Else
                            ' Codes not listed, such as a blank one, also become Bystander when a
                            ' bystander row exists; otherwise statusclass stays empty.
                            Dim DR_Bystanders() As DataRow = DtIPLIST.Select("BD_CODE='" & DR("BD_CODE") & "' And Rmc_Occupby = 'B' ")
                            If DR_Bystanders.Count > 0 Then
                                statusclass = "Bystander"
                                RoomCount = RoomCount + 1
                            End If
                            Exit Select
                    End Select
                End If
                ' Under the S filter only Bystander-classed beds are written, although BedCount
                ' has already counted the skipped ones.
                If RcCatCode = "S" AndAlso statusclass <> "Bystander" Then
                    Continue For
                End If

                ' A change of room type closes the previous group div, except before the first
                ' group. The header title and the new group id share the BedCount suffix; for
                ' example, a group starting at the 7th bed gets divTableStatus7.
                If Group <> DR("RTC_DESC") Then
                    If Group <> "" Then
                        DoWork.AppendLine("</div>")
                    End If
                    DoWork.AppendLine("<div class='divRoomStatusHeader' title='divTableStatus" & BedCount & "'>" & HttpUtility.HtmlEncode(DR("RTC_DESC").ToString()) & "</div><div class='divRoomStatusGroup' style='display:block' id='divTableStatus" & BedCount & "'>")
                End If
                Group = DR("RTC_DESC")
                Dim Gender As String = ""
                Dim ptno As String = ""
                Dim PTNAME As String = ""
                Dim ipno As String = ""
                Dim docode As String = ""
                Dim history As String = ""
                Dim spcharge As String = ""
                Dim splclick As String = ""

                ' When BDN_OCCNO is "1", the first inpatient row for the bed supplies gender, IDs
                ' and admission date for the data attributes and tooltip. "0" leaves gender blank,
                ' and any other value shows "MP".
                If DR("BDN_OCCNO") = "1" Then
                    Dim DR_Patient() As DataRow = DtIPLIST.Select("BD_CODE='" & DR("BD_CODE") & "'")
                    If DR_Patient.Count > 0 Then
                        Gender = DR_Patient(0)("PTC_SEX") : ptno = DR_Patient(0)("PT_NO") : PTNAME = DR_Patient(0)("PTNAME") : ipno = DR_Patient(0)("IP_NO") : docode = DR_Patient(0)("DOCODE")
                        history = GF.GetDateString(DR_Patient(0)("IPD_DATE"), "dd/MM/yyyy")
                        ' The tooltip uses &#13 to split the ID and the name onto two lines.
                        splclick = "data-ptno='" & HttpUtility.HtmlEncode(ptno) & "' data-ptname='" & HttpUtility.HtmlEncode(PTNAME) & "' " & " data-ipno='" & HttpUtility.HtmlEncode(ipno) & "' data-docode='" & HttpUtility.HtmlEncode(docode) & "' data-admitdate='" & history & "' " & " title='Patient ID: " & HttpUtility.HtmlEncode(ptno) & "&#13Patient Name: " & HttpUtility.HtmlEncode(PTNAME) & "' "
                    End If
                Else
                    If DR("BDN_OCCNO") = "0" Then
                    Else
                        Gender = "MP"
                    End If


                End If

                Dim RoomNumber As String = ""
                ' RoomNumber is BDC_NO, "_" and BDN_OCCNO with spaces removed; for example, "A 12"
                ' and "1" give "A12_1". An empty BDN_OCCNO leaves it empty. It serves as the div
                ' id of beds that are not VIP.
                If DR("BDN_OCCNO").ToString = "" Then
                Else
                    RoomNumber = DR("BDC_NO") + "_" + DR("BDN_OCCNO").ToString
                End If
                RoomNumber = RoomNumber.Replace(" ", "")
                Dim BdCode As String = DR("BD_CODE")
                ' VIP beds build their id from the raw BDC_NO without removing spaces and add a
                ' VIP badge. Both branches add the patient attributes only when BDN_OCCNO is "1",
                ' and both call roomclick with the bed code and bed number passed through JsArg.
                If DR("BDC_VIPBED") = "Y" Then
                    DoWork.AppendLine("<div data-statusclass='" & statusclass & "' data-bedcode='" & HttpUtility.HtmlEncode(BdCode) & "' data-bedname='" & HttpUtility.HtmlEncode(DR("BDC_NO").ToString()) & "'    id='" & HttpUtility.HtmlEncode(DR("BDC_NO").ToString()) & "_" & DR("BDN_OCCNO") & "' " & IIf(DR("BDN_OCCNO") = "1", splclick, "") & "  class='bedno_clm " & statusclass & "'  onclick='roomclick(""" & JsArg(BdCode) & """,""" & JsArg(DR("BDC_NO")) & """);'>")
                    DoWork.AppendLine("<div  class='VIP' style='display:inline-block; color: black; margin-left:-20px; border:1px solid white; margin-right:5px'>VIP</div>" & HttpUtility.HtmlEncode(DR("BDC_NO").ToString()) & " <b style='float:right; color:black'>" & Gender & "</b>")

                Else
                    DoWork.AppendLine("<div data-statusclass='" & statusclass & "' data-bedcode='" & HttpUtility.HtmlEncode(BdCode) & "' data-bedname='" & HttpUtility.HtmlEncode(DR("BDC_NO").ToString()) & "'    id='" & HttpUtility.HtmlEncode(RoomNumber) & "' " & IIf(DR("BDN_OCCNO") = "1", splclick, "") & "  class='bedno_clm " & statusclass & "'  onclick='roomclick(""" & JsArg(BdCode) & """,""" & JsArg(DR("BDC_NO")) & """);' >" & HttpUtility.HtmlEncode(DR("BDC_NO").ToString()) & " <b style='float:right; color:black'>" & Gender & "</b>")

                End If

                Dim dtPT As New DataTable
                ' Every inpatient row on the bed, bystanders included, becomes a hidden PatDetails
                ' div inside the bed div. The bed div is closed in both branches.
                If DtIPLIST.Select("BD_CODE='" & DR("BD_CODE") & "'").Count > 0 Then
                    dtPT = DtIPLIST.Select("BD_CODE='" & DR("BD_CODE") & "'").CopyToDataTable

                    For Each drpt As DataRow In dtPT.Rows
                        DoWork.AppendLine("<div class='PatDetails' style='display:none' >" & HttpUtility.HtmlEncode(drpt("PT_NO").ToString()) & "   " & HttpUtility.HtmlEncode(drpt("PTNAME").ToString()) & "</div>")

                    Next
                    DoWork.AppendLine("</div>")
                Else
                    DoWork.AppendLine("</div>")
                End If
            Next

            ' BedCount counts rows before the S skip, so this message appears only when the query
            ' returned no beds at all.
            If BedCount = 0 Then
                DoWork.AppendLine("<div class='BedStatusEmpty'  style='color:black;margin-bottom:3px;font-size:14px;'>")
                DoWork.AppendLine("Bed Status Not Avaialbe !")
                DoWork.AppendLine("</div>")
            End If
            ' These close the divs opened at the top of the panel before the summary section
            ' begins.
            DoWork.AppendLine("</div>")
            DoWork.AppendLine("</div>")
            DoWork.AppendLine("</div>")
            Dim count As Integer
            DoWork.AppendLine("   <div id='DivRightSummary' class='LGShadow'>                  ")
            DoWork.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            DoWork.AppendLine("      <!-- Summary Values and Notes -->                               ")

            ' The summary counts read every fetched row of DtBedStatus, so they follow the
            ' RcCatCode filter but ignore the Hold class and the S skip. Beds Occupied counts O
            ' and M together, so a bed with multiple occupancy appears in both the first and
            ' second figures.
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('O','M')").Count)
            DoWork.AppendLine("  <div style='height:90%; overflow-y:auto;'>   <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Beds Occupied</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('M')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Multiple Occupancy</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('T')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Discharged</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('N')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Not Ready</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('F')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Fumigation</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('R')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Renovation</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('A')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Available</div>          ")
            DoWork.AppendLine("     </div>")
            count = (DtBedStatus.Select("[BDC_OCCUP]in ('B')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Blocking</div>          ")
            DoWork.AppendLine("     </div>")

            ' VIP is counted from BDC_VIPBED regardless of occupancy, so a VIP bed also counts
            ' under its occupancy figure.
            count = (DtBedStatus.Select("[BDC_VIPBED]in ('Y')").Count)
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>VIP</div>          ")
            DoWork.AppendLine("     </div>")

            ' Unlike the other figures, the bystander count comes from the rendering loop and not
            ' from a filter on the bed table.
            count = RoomCount
            DoWork.AppendLine("     <div class='SummaryMain'>                                        ")
            DoWork.AppendLine("     	<div class='SummaryCount'>" & count & "</div>")
            DoWork.AppendLine("         <div class='SummaryNote'>Bystander</div>          ")
            DoWork.AppendLine("     </div></div>")
            DoWork.AppendLine("     </div>")
            ' All markup goes out in this single write, so nothing reaches the response if an
            ' earlier step throws.
            Response.Write(DoWork.ToString)
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw URL of the request.
            GF.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
