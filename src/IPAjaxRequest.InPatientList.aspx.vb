' Builds the in-patient dashboard as one HTML fragment and writes it straight into the response: a
' table with a row for each admission, then a summary panel of counts. GetIp_List reads the
' hospital settings first, because the discharge-hours value shapes the admission query and the
' web image path shapes photo links. It then asks IPAdmissionBLL for admissions up to the end of
' today for the nursing station in the "nscode" request value. Each row carries hidden inputs and
' data- attributes on its action icons, so client script can read visit, patient, doctor, payer
' and age details without another round trip. The fragment is written only after it is complete,
' so an exception leaves it unwritten and only logged.
Imports System
Imports System.Data
Imports System.Data.SqlClient.SqlParameter
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.IO
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Collections.Generic
Imports System.Text
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain


Partial Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page

#Region "GET IP List"

    ''' <summary>
    ''' The result is not returned; it goes to Response.Write, so the caller must be serving a
    ''' request whose body is meant to be this fragment. The list depends on the request values
    ''' "nscode" and "ref".
    ''' </summary>
    Private Sub GetIp_List(ByVal DoCode As String, Optional ByVal SFilter As String = "")

        Dim GFn As New GenFunction
        Dim BllIP As New IPAdmissionBLL
        Dim dtIP As New DataTable
        Dim sbScript As New StringBuilder
        Dim StrPtNo As String = ""
        Dim StrPttypeImg As String
        ' Counts rendered rows. It numbers the Sl# column and, once the loop ends, decides whether
        ' the "No Admission Found" row is written.
        Dim count As Integer = 0
        Dim bllSettings As New SettingsBLL
        Dim hspSettingsDto As New HospitalSettingsDto
        Try

            Dim d1 As Date
            ' The cutoff is the last second of today, so admissions made at any time today are
            ' included. The invariant culture keeps the "/" separators literal, which the
            ' "dd/MM/yyyy HH:mm:ss" pattern passed to ConvertToDate requires.
            Dim currentDate As String = Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59"
            GFn.ConvertToDate(currentDate, d1, "dd/MM/yyyy HH:mm:ss")

            ' Settings must be loaded before the list: DichargeHours is passed into GetIPList, and
            ' WebImagePath is used later to build photo URLs.
            hspSettingsDto = bllSettings.GetHospitalSettings()
            dtIP = BllIP.GetIPList(d1, Request("nscode"), "", hspSettingsDto.DichargeHours, "", "")

            ' Outer container, heading and table header. The 13 header cells set the column count
            ' that each data row and the empty-table row must match.
            sbScript.AppendLine("<div id='DivDashBoardIP' class='LGShadow' style=''>")
            sbScript.AppendLine("   <h1>In-Patients </h1>")
            sbScript.AppendLine("   " & vbTab & "<div id='DivInPatListPending' style='width: 99.5%;'>")
            sbScript.AppendLine("    <table id=""tblIpList"" width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable'>")
            sbScript.AppendLine("    <thead>")
            sbScript.AppendLine("      <tr>")
            sbScript.AppendLine("        <th style='width:1%' align='center'>Sl#</th>")
            sbScript.AppendLine("        <th style='width:10%'>Admit Date</th>")
            sbScript.AppendLine("        <th style='width:10%;text-align: left;'>Patient ID</th>")
            sbScript.AppendLine("        <th style='width:27%;text-align: left;'>Patient Name </th>")
            sbScript.AppendLine("        <th style='width:10%;text-align: left;'>Age/Gender</th>")
            sbScript.AppendLine("        <th style='width:10%;text-align: left;'>Bed</th>")
            sbScript.AppendLine("        <th style='width:10%;text-align: left;'>Nationality</th>")
            sbScript.AppendLine("        <th style='width:10%;text-align: left;'>Doctor</th>")
            sbScript.AppendLine("        <th style='width:5%;'>Info</th>")
            sbScript.AppendLine("        <th style='width:3%;'></th>")
            sbScript.AppendLine("        <th style='width:1%;'>&nbsp;</th>")
            sbScript.AppendLine("        <th style='width:1%;'>&nbsp;</th>")
            sbScript.AppendLine("        <th style='width:1%;'>&nbsp;</th>")
            sbScript.AppendLine("      </tr>")
            sbScript.AppendLine("     </thead>")
            sbScript.AppendLine("     <tbody>")
            count = 0

            For Each row As DataRow In dtIP.Rows

                count += 1
                sbScript.AppendLine("<tr>")
                sbScript.AppendLine("<td style='width:1%' >" & count & "")

                ' These hidden inputs are emitted as plain markup, so runat='server' here is only
                ' text for the browser and creates no server control. Client script reads the
                ' values from the first cell of the row.
                sbScript.AppendLine("<input type='hidden' id='hidAdmDate' runat='server' value='" + Convert.ToDateTime(row("IPD_DATE")).Date.ToString("dd/MM/yyyy") + "' />" +
                                        "<input type='hidden' id='hdNSDesc' runat='server' value='" & HttpUtility.HtmlEncode(row("NSC_DESC").ToString()) & "' />")
                sbScript.AppendLine("<input type='hidden' id='hidDoctorCode' runat='server' value='" & HttpUtility.HtmlEncode(row("Docode").ToString()) & "' />")

                ' The display name strips every dot from the salutation alias and then adds ". ",
                ' so "Mr." with name "Ravi" becomes "Mr. Ravi". The whole string is HTML-encoded
                ' in one piece.
                sbScript.AppendLine("<input type='hidden' id='hidIpNo' runat='server' value='" & HttpUtility.HtmlEncode(row("IP_NO").ToString()) & "' />" &
                                     "<input type='hidden' value='" & HttpUtility.HtmlEncode(row("sac_alias").ToString().Replace(".", "") & ". " & row("PTNAME").ToString()) & "' runat='server' id='hdptname' />")
                ' A null Doc_Name gives "Dr. " here, where the Doctor cell stays empty.
                sbScript.AppendLine("<input type='hidden' id='hidPtNo' runat='server' value='" & HttpUtility.HtmlEncode(row("PT_NO").ToString()) & "' />" &
                                     "<input type='hidden' value='Dr. " & HttpUtility.HtmlEncode(StrConv(row("Doc_Name").ToString(), VbStrConv.ProperCase)) & "' runat='server' id='hddcname' /></td>")


                sbScript.AppendLine("<td  style='width:10%'>" & Convert.ToDateTime(row("IPD_DATE")).Date.ToString("dd/MM/yyyy") & "</td>")

                sbScript.AppendLine("<td  style='width:10%'>" & HttpUtility.HtmlEncode(row("PT_NO").ToString()) & "</td>")

                sbScript.AppendLine("<td style='font-weight:bold;vertical-align:middle;width:27%;' class='PInfoTd' valign='middle'>")

                'Patient Photo Display
                If IsDBNull(row("PATIENTPHOTO")) Then
                    sbScript.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                Else
                    ' The photo URL is WebImagePath + "/PatientPhoto/" + the stored file name.
                    ' Rows with a null photo get the local placeholder image instead.
                    sbScript.AppendLine("<img src='" & hspSettingsDto.WebImagePath & "/PatientPhoto/" & HttpUtility.HtmlEncode(row("PATIENTPHOTO").ToString()) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                End If
                sbScript.AppendLine("<span class='spnPatientName'>" & HttpUtility.HtmlEncode(row("PTNAME").ToString()) & "</span></td>")

                ' Builds an age such as "2Y 15D" for 2 years, 0 months and 15 days. Each part
                ' appears only when it is non-null and positive, so a patient with all parts zero
                ' or null shows an empty age before " / ".
                Dim PatientAge As String = ""
                If Not IsDBNull(row("PTN_YEARAGE")) Then
                    If row("PTN_YEARAGE") > 0 Then
                        PatientAge = "<span style='color:orangered;'>" & row("PTN_YEARAGE") & "</span>" & "Y "
                    End If
                End If

                If Not IsDBNull(row("PTN_MONTHAGE")) Then
                    If row("PTN_MONTHAGE") > 0 Then
                        PatientAge = PatientAge + "<span style='color:orangered;'>" & row("PTN_MONTHAGE") & "</span>" & "M "
                    End If
                End If

                If Not IsDBNull(row("PTN_DAYAGE")) Then
                    If row("PTN_DAYAGE") > 0 Then
                        PatientAge = PatientAge + "<span style='color:orangered;'>" & row("PTN_DAYAGE") & "</span>" & "D"
                    End If
                End If

                Dim genderDesc As String
                ' "O" and any unrecognised or missing sex code both map to "Other".
                Select Case row("PTC_SEX")
                    Case "M"
                        genderDesc = "Male"
                    Case "F"
                        genderDesc = "Female"
                    Case "T"
                        genderDesc = "Transgender"
                    Case "O"
                        genderDesc = "Other"
                    Case Else
                        genderDesc = "Other"
                End Select

                sbScript.AppendLine("<td style='width:10%'>" & PatientAge & " / " & genderDesc & "</td>")

                sbScript.AppendLine("<td style='width:10%'>" & HttpUtility.HtmlEncode(row("BDC_NO").ToString()) & "</td>")
                StrPtNo = ""
                If Not IsDBNull(row("PTC_NATIONALITY")) Then
                    sbScript.AppendLine("<td style='width:10%'>" & HttpUtility.HtmlEncode(row("PTC_NATIONALITY").ToString()) & "</td>")
                Else
                    sbScript.AppendLine("<td style='width:10%'></td>")
                End If
                If Not IsDBNull(row("Doc_Name")) Then
                    sbScript.AppendLine("<td style='width:10%'><span class='spnPatientName'>Dr. " & HttpUtility.HtmlEncode(StrConv(row("Doc_Name"), VbStrConv.ProperCase)) & "</span></td>")
                Else
                    sbScript.AppendLine("<td style='width:10%'></td>")
                End If
                StrPtNo = ""
                ' Insurance takes precedence over a scheme. When INS_SLNO is present, no scheme
                ' icon is shown even if SC_CODE is also set. VIP or VVIP and the other flags are
                ' appended after the payer icon.
                If Not IsDBNull(row("INS_SLNO")) Then
                    StrPtNo = "<img src='../Img/umbrella.png' title='Insured'/>"
                ElseIf Not IsDBNull(row("SC_CODE")) Then
                    StrPtNo = "<img src='../Img/scheme.png' title='Scheme : " & HttpUtility.HtmlEncode(row("SCC_DESC").ToString()) & "' > "
                End If
                If Not IsDBNull(row("pttype")) Then
                    If row("pttype") = "VI" Then
                        StrPtNo = StrPtNo & "<img src='../Img/vip.png' title='VIP patient'/>"
                    ElseIf row("pttype") = "VV" Then
                        StrPtNo = StrPtNo & "<img src='../Img/vvip.png' title='VVIP patient'/>"
                    End If
                End If
                If Not IsDBNull(row("Cu_code")) Then
                    StrPtNo = StrPtNo & "<img src='../Img/user3.png' title='Customer: " & HttpUtility.HtmlEncode(row("CuC_name").ToString()) & "' alt='alert img' style='width:16px'/>"
                End If
                '----MLC
                If Not IsDBNull(row("SurgeryReqcount")) Then
                    ' The count is compared against 0 through late binding, so only a value
                    ' greater than zero adds the surgery-request icon.
                    If row("SurgeryReqcount").ToString > 0 Then
                        StrPtNo = StrPtNo & "<img src='../Img/SurgeryRequest.png' title='Surgery Request' data-SURREQ='Y'>"
                    End If
                End If

                If Not IsDBNull(row("Ipc_Mlc")) Then
                    If row("Ipc_Mlc").ToString = "Y" Then
                        StrPtNo = StrPtNo & "<img src='../Img/MLC.png' title='MLC' data-MLC='Y'>"
                    End If
                End If

                If Not IsDBNull(row("Pkc_Status")) Then
                    If row("Pkc_Status").ToString = "Y" Then
                        StrPtNo = StrPtNo & "<img src='../Img/Package.png' title='Patient under package' data-MLC='Y'>"
                    End If
                End If

                '----End of MLC
                sbScript.AppendLine("<td style='width:5%'>" & StrPtNo & "</td>")

                ' This attribute string is built once per row and placed on both the View
                ' Admission and Print icons, so both clicks carry identical visit, patient,
                ' doctor, payer, date and age data. The payer attribute follows the same
                ' precedence as the icons: InsSlno first, otherwise ScCode.
                StrPtNo = "data-visitno='" & HttpUtility.HtmlEncode(row("IP_NO").ToString()) & "' "
                StrPtNo = StrPtNo & "data-ptno='" & HttpUtility.HtmlEncode(row("PT_NO").ToString()) & "' "
                StrPtNo = StrPtNo & "data-docode='" & HttpUtility.HtmlEncode(row("DoCode").ToString()) & "' "
                If Not IsDBNull(row("INS_SLNO")) Then
                    StrPtNo = StrPtNo & "data-InsSlno='" & HttpUtility.HtmlEncode(row("INS_SLNO").ToString()) & "' "
                ElseIf Not IsDBNull(row("SC_CODE")) Then
                    StrPtNo = StrPtNo & "data-ScCode='" & HttpUtility.HtmlEncode(row("SC_CODE").ToString()) & "' "
                End If
                If Not IsDBNull(row("IPD_DATE")) Then
                    StrPtNo = StrPtNo & "data-Admitdate='" & GFn.GetDateString(row("IPD_DATE"), "dd/MM/yyyy") & "' "
                Else
                    StrPtNo = StrPtNo & "data-Admitdate='' "
                End If

                If Not IsDBNull(row("CV_SLNO")) Then
                    StrPtNo = StrPtNo & "data-CvSlno='" & HttpUtility.HtmlEncode(row("CV_SLNO").ToString()) & "' "
                Else
                    StrPtNo = StrPtNo & "data-CvSlno='' "
                End If

                If Not IsDBNull(row("TR_SLNO")) Then
                    StrPtNo = StrPtNo & "data-TrSlno='" & HttpUtility.HtmlEncode(row("TR_SLNO").ToString()) & "' "
                Else
                    StrPtNo = StrPtNo & "data-TrSlno='' "
                End If
                PatientAge = ""
                ' Age attributes are emitted as "0" when the value is zero or negative, and
                ' omitted entirely when it is null. For example, 2 years with a null month gives
                ' data-Yearage='2' and no data-Monage.
                If Not IsDBNull(row("PTN_YEARAGE")) Then
                    If row("PTN_YEARAGE") > 0 Then
                        StrPtNo = StrPtNo & "data-Yearage='" & row("PTN_YEARAGE") & "' "
                    Else
                        StrPtNo = StrPtNo & "data-Yearage='0' "
                    End If
                End If

                If Not IsDBNull(row("PTN_MONTHAGE")) Then
                    If row("PTN_MONTHAGE") > 0 Then
                        StrPtNo = StrPtNo & "data-Monage='" & row("PTN_MONTHAGE") & "' "
                    Else
                        StrPtNo = StrPtNo & "data-Monage='0'"
                    End If
                End If

                If Not IsDBNull(row("PTN_DAYAGE")) Then
                    If row("PTN_DAYAGE") > 0 Then
                        StrPtNo = StrPtNo & "data-Dayage='" & row("PTN_DAYAGE") & "' "
                    Else
                        StrPtNo = StrPtNo & "data-Dayage='0'"
                    End If
                End If

                StrPttypeImg = ""
                ' "VL" yields an icon with class Vulnerable and "CN" yields Vulnerable plus
                ' Contagious. Any other status leaves the column empty. The data-infdisptno
                ' attribute carries the encoded patient number, or is empty when PT_NO is null.
                If Not IsDBNull(row("InfectStatus")) Then
                    Dim VulDispPt As String
                    VulDispPt = ""
                    If Not IsDBNull(row("PT_NO")) Then
                        VulDispPt = HttpUtility.HtmlEncode(row("PT_NO").ToString())

                    End If
                    If row("InfectStatus") = "VL" Then
                        StrPttypeImg = "<div class='InfectionFlag' data-infdisptno='" + VulDispPt + "'><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' >"
                    End If

                    If row("InfectStatus") = "CN" Then
                        StrPttypeImg = "<div class='InfectionFlag' data-infdisptno='" + VulDispPt + "'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'>"
                    End If

                End If


                sbScript.AppendLine("<td style='width:3%'>" & StrPttypeImg & "</td>")


                ' Shows today's rounds as a bracketed count, for example 3 becomes "(3)". A zero
                ' count leaves the cell blank.
                If row("RoundsCnt") > 0 Then
                    sbScript.AppendLine("<td style='width:1%' title='Todays Rounds'>(" & row("RoundsCnt") & ")</td>")
                Else
                    sbScript.AppendLine("<td style='width:1%'></td>")
                End If


                sbScript.AppendLine("<td style='width:1%' class='btnclass'><img src='../Img/ico-search2.png' class='ClsAdmission PLink NewButton' " & StrPtNo & " title='View Admission' style='margin-top:0px;padding:2px;width:16px;height:16px;' id='btnAdmission' ></td>")
                sbScript.AppendLine("<td style='width:1%' class='btnclass'><img src='../Img/print.png' class='PLink NewButton' " & StrPtNo & " title='Print' id='btnPrint' style='margin-top:0px;padding:2px;width:16px;height:16px;' ></td>")
                ' Cleared so the next row starts with empty icon and attribute strings.
                StrPtNo = ""


                sbScript.AppendLine("</tr>")

            Next

            sbScript.AppendLine("        </tbody>")

            ' The colspan of 13 matches the 13 header columns, so the message spans the full table
            ' width when the query returns no rows.
            If count = 0 Then
                sbScript.AppendLine("<tr>")
                sbScript.AppendLine("<td colspan='13' style='text-align:center'>No Admission Found</td>")
                sbScript.AppendLine("</tr>")
            End If

            sbScript.AppendLine("</table>")
            sbScript.AppendLine("    </div>")
            sbScript.AppendLine(" </div>")



            sbScript.AppendLine("         <div id='DivRightSummary' style='' class='LGShadow'>                  ")
            sbScript.AppendLine(" " & vbTab & "<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sbScript.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sbScript.AppendLine("     <div class='SummaryMain'>                                        ")
            ' The summary counts use DataTable.Select filter expressions over the same rows as the
            ' table. "Admitted" counts only rows whose ipc_status is null, so it can be lower than
            ' the number of table rows. "Insured" counts every row with ins_slno, whether or not
            ' it also has a scheme.
            Dim drCount = dtIP.Select("ipc_status is null").Count
            sbScript.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & drCount & "</div>")
            sbScript.AppendLine("         <div class='SummaryNote'>Admitted Patients</div>          ")

            drCount = dtIP.Select("ins_slno is not null ").Count
            sbScript.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & drCount & "</div>")
            sbScript.AppendLine("         <div class='SummaryNote'>Insured Patients</div>          ")

            drCount = dtIP.Select("[pttype]='VI'").Count
            sbScript.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & drCount & "</div>")
            sbScript.AppendLine("         <div class='SummaryNote'>VIP Patients</div>          ")

            drCount = dtIP.Select("[pttype]='VV'").Count
            sbScript.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & drCount & "</div>")
            sbScript.AppendLine("         <div class='SummaryNote'>VVIP Patients</div>          ")

            ' The reference-patient panel starts hidden. The checkbox is pre-ticked only when the
            ' request value "ref" is exactly "REF", so a reload made with that value keeps the
            ' option on.
            sbScript.AppendLine("  <div id='DivRefPatient' style='z-index: 1;left: 0%;bottom:0;width:95% ; display: none; background: -webkit-linear-gradient(rgb(155, 154, 154),rgb(255, 255, 255));'>")
            If Request("ref") = "REF" Then
                sbScript.AppendLine(" <input type='checkbox' id='chkRefPatient' checked='ckecked' />")
            Else
                sbScript.AppendLine("<input type='checkbox' id='chkRefPatient' />")
            End If

            sbScript.AppendLine("<label for='chkRefPatient' style='cursor: pointer;'>")
            sbScript.AppendLine("Show Reference/Transferred patient</label></div>")
            sbScript.AppendLine("     </div>")
            sbScript.AppendLine(" </div> ")

            ' The fragment is sent in a single write, after every piece has been built without
            ' error.
            Response.Write(sbScript.ToString())

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, and passes the exception object to the logger.
            GFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region


End Class
