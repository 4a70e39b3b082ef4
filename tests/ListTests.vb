Imports System.Text.RegularExpressions
Imports Xunit

' IP_IpList (the station's in-patients), IP_IpListAdm (admission search) and RoomAlot (room bookings).
Public Class ListTests
    Inherits SiteTest
    ''' <summary>
    ''' Shared, so the five admissions are inserted once for the class however many tests construct
    ''' it.
    ''' </summary>
    Private Shared seeded As Boolean

    ' Station LS1: L1 insured and on a scheme, VIP, contagious, two rounds today; L2 on a scheme, VVIP, vulnerable;
    ' L3 discharged 10 hours ago; L4 discharged 30 hours ago (past the 24 discharge hours); L5 under a doctor with no record.
    Public Sub New()
        If Not seeded Then
            ' Admission dates are fixed in November 2026 so exact day-first dates can be checked.
            ' Discharge times are relative to SYSDATE, so LI3 and LI4 stay 10 and 30 hours old on
            ' any run. LI5's doctor LD0 has no DOCTOR row.
            Sql("INSERT INTO SALUTATION VALUES ('LSA', 'Ms.')",
                "INSERT INTO DOCTOR VALUES ('LDR', 'LEELA MENON')",
                "INSERT INTO SCHEME VALUES ('LSC', 'Staff scheme')",
                "INSERT INTO INSURANCE VALUES (77, 'Care Insure')",
                "INSERT INTO BED (BD_CODE, BDC_NO, RT_CODE, NS_CODE) VALUES ('LB1', 'L-101', 'LRT', 'LS1')",
                "INSERT INTO PATIENT (PT_NO, SA_CODE, PTC_PTNAME, PTC_SEX, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, PTC_PTTYPE, PTC_INFECTSTATUS, PTC_PHONE) VALUES" &
                " ('LP1', 'LSA', 'LATHA', 'F', 2, 0, 5, 'VI', 'CN', '5550001'), ('LP2', 'LSA', 'LALU', 'T', 0, 3, 0, 'VV', 'VL', NULL)," &
                " ('LP3', 'LSA', 'LINO', 'X', 0, 0, 0, 'GN', NULL, NULL), ('LP4', 'LSA', 'LONA', 'F', 9, 0, 0, 'GN', NULL, NULL), ('LP5', 'LSA', 'D''SOUZA', 'M', NULL, NULL, NULL, 'GN', NULL, NULL)",
                "INSERT INTO IPADMISS (IP_NO, PT_NO, DO_CODE, NS_CODE, IPD_DATE, IPD_DISC, IPC_STATUS, INS_SLNO, SC_CODE) VALUES" &
                " ('LI1', 'LP1', 'LDR', 'LS1', '2026-11-02 08:00:00', NULL, NULL, 77, 'LSC'), ('LI2', 'LP2', 'LDR', 'LS1', '2026-11-03 08:00:00', NULL, 'N', NULL, 'LSC')," &
                " ('LI3', 'LP3', 'LDR', 'LS1', '2026-11-04 08:00:00', SYSDATE - INTERVAL 10 HOUR, 'R', NULL, NULL), ('LI4', 'LP4', 'LDR', 'LS1', '2026-11-05 08:00:00', SYSDATE - INTERVAL 30 HOUR, 'R', NULL, NULL)," &
                " ('LI5', 'LP5', 'LD0', 'LS1', '2026-11-06 08:00:00', NULL, 'N', NULL, NULL)",
                "INSERT INTO RMALL (BD_CODE, IP_NO, RMC_OCCUPBY) VALUES ('LB1', 'LI1', 'P')",
                "INSERT INTO ROUNDS (IP_NO, RDD_DATE) VALUES ('LI1', SYSDATE), ('LI1', SYSDATE), ('LI1', SYSDATE - INTERVAL 1 DAY)")
            seeded = True
        End If
        SignIn("TESTER", "MH01")
    End Sub

    <Fact>
    Public Sub InPatientListShowsTheStationsPatients()
        Dim reply = Ask("IP_IpList", "nscode", "LS1")
        ' '2026-11-02 08:00:00' is shown as 02/11/2026: day first, no time.
        Assert.Contains("<td  style='width:10%'>02/11/2026</td>" & vbLf & "<td  style='width:10%'>LP1</td>", reply)
        ' The hidden name joins salutation and name with one space and keeps the name's stored
        ' capitals.
        Assert.Contains("<input type='hidden' value='Ms. LATHA' runat='server' id='hdptname' />", reply)
        Assert.Contains("<td style='width:10%'>L-101</td>", reply)
        ' The doctor's name is shown title-cased after "Dr. ", so LEELA MENON becomes Leela Menon.
        Assert.Contains("<span class='spnPatientName'>Dr. Leela Menon</span>", reply)
        Assert.Contains("<td  style='width:10%'>LP3</td>", reply)
        ' LI3 and LI4 are both discharged; only the one still inside the discharge hours stays
        ' listed.
        Assert.DoesNotContain("LP4", reply)
        Assert.DoesNotContain("No Admission Found", reply)
        ' With no doctor row, LI5 shows only "Dr. " as its doctor, and its row carries the
        ' admission date 06/11/2026.
        Assert.Contains("<input type='hidden' value='Dr. ' runat='server' id='hddcname' /></td>" & vbLf & "<td  style='width:10%'>06/11/2026</td>", reply)
    End Sub

    <Fact>
    Public Sub AgeLeavesOutZeroPartsAndGenderIsSpelledOut()
        Dim reply = Ask("IP_IpList", "nscode", "LS1")
        ' Worked ages: LP1 is 2 years, 0 months, 5 days, so the month part is left out. LP2's 0,
        ' 3, 0 leaves only 3M. LP3's all-zero age leaves nothing before " / Other". Sex codes F, T
        ' and X read Female, Transgender and Other.
        Assert.Contains("<span style='color:orangered;'>2</span>Y <span style='color:orangered;'>5</span>D / Female</td>", reply)
        Assert.Contains("<span style='color:orangered;'>3</span>M  / Transgender</td>", reply)
        Assert.Contains("<td style='width:10%'> / Other</td>", reply)
        ' The data attributes keep every age part, zeros included.
        Assert.Contains("data-Yearage='2' data-Monage='0'data-Dayage='5' ", reply)
    End Sub

    <Fact>
    Public Sub InsuranceComesBeforeSchemeAndVipsAreCounted()
        Dim reply = Ask("IP_IpList", "nscode", "LS1")
        ' LP1 has both an insurance serial and a scheme, but only the insured icon shows beside
        ' the VIP icon, so insurance wins over the scheme.
        Assert.Contains("<td style='width:5%'><img src='../Img/umbrella.png' title='Insured'/><img src='../Img/vip.png' title='VIP patient'/></td>", reply)
        Assert.Contains("data-InsSlno='77' data-Admitdate", reply)
        ' LP2, on a scheme only, gets the scheme icon with the scheme's name in its title.
        Assert.Contains("<td style='width:5%'><img src='../Img/scheme.png' title='Scheme : Staff scheme' > <img src='../Img/vvip.png' title='VVIP patient'/></td>", reply)
        Assert.Contains("data-ScCode='LSC' data-Admitdate", reply)
        ' Four admission rows are listed (LP1, LP2, LP3, LP5), yet the admitted count is 1, so
        ' that count is not the number of rows.
        Assert.Contains("<div class='SummaryCount'>1</div>" & vbLf & "         <div class='SummaryNote'>Admitted Patients</div>", reply)
        Assert.Contains("<div class='SummaryCount'>1</div>" & vbLf & "         <div class='SummaryNote'>Insured Patients</div>", reply)
        Assert.Contains("<div class='SummaryCount'>1</div>" & vbLf & "         <div class='SummaryNote'>VIP Patients</div>", reply)
        Assert.Contains("<div class='SummaryCount'>1</div>" & vbLf & "         <div class='SummaryNote'>VVIP Patients</div>", reply)
    End Sub

    <Fact>
    Public Sub InfectionFlagsAndTodaysRounds()
        Dim reply = Ask("IP_IpList", "nscode", "LS1")
        ' Infection status CN gives the icon both the Vulnerable and Contagious classes; VL gives
        ' only Vulnerable.
        Assert.Contains("data-infdisptno='LP1'><img id='imgalert' class='Vulnerable Contagious'", reply)
        Assert.Contains("data-infdisptno='LP2'><img id='imgalert' class='Vulnerable'  src", reply)
        ' LI1 has three rounds, two dated today, so the cell reads (2); yesterday's round is not
        ' counted.
        Assert.Contains("<td style='width:1%' title='Todays Rounds'>(2)</td>", reply)
        ' Only LI1 has rounds today and the cell appears once, so rows without rounds today get no
        ' such cell.
        Assert.Equal(1, Regex.Matches(reply, "Todays Rounds").Count)
    End Sub

    <Fact>
    Public Sub EmptyListAndTheReferenceTick()
        Dim empty = Ask("IP_IpList", "nscode", "LS0", "ref", "REF")
        ' An unknown station gives one placeholder row spanning 13 columns.
        Assert.Contains("<td colspan='13' style='text-align:center'>No Admission Found</td>", empty)
        ' ref=REF ticks the reference checkbox; without it the box is drawn unticked.
        Assert.Contains("<input type='checkbox' id='chkRefPatient' checked='ckecked' />", empty)
        Assert.Contains("<input type='checkbox' id='chkRefPatient' />", Ask("IP_IpList", "nscode", "LS0"))
    End Sub

    <Fact>
    Public Sub AdmissionSearchFindsByTypedPatientNumber()
        ' "lp1" finds LP1, so the patient number is matched without regard to case.
        Dim reply = Ask("IP_IpListAdm", "ptno", "lp1")
        Assert.Contains("value='LI1' /><input type='hidden' runat='server' id='docodesearchhidden' value='LDR' />", reply)
        ' This search shows the admission time as well, in 12-hour form with AM/PM.
        Assert.Contains("<td style='text-align: left;'>02/11/2026 08:00:00 AM</td>", reply)
        ' Here salutation and title-cased name run together as "Ms.Latha", and the insurer's name
        ' is looked up from INS_SLNO 77.
        Assert.Contains("<td class='IpTableField' style='text-align: left; '>Ms.Latha </td>" & vbLf & "<td class='IpTableField' style='text-align: left; '>Dr.Leela Menon</td>" & vbLf & "<td class='IpTableField' style='text-align: left; '>Care Insure</td>", reply)
        Assert.DoesNotContain("LI2", reply)
        ' D'SOUZA becomes D&#39;souza: the letter after the apostrophe stays lower case, and the
        ' apostrophe is HTML-encoded. With no doctor row, the doctor cell is only "Dr.".
        Assert.Contains(">Ms.D&#39;souza </td>" & vbLf & "<td class='IpTableField' style='text-align: left; '>Dr.</td>", Ask("IP_IpListAdm", "ptno", "lp5"))
    End Sub

    <Fact>
    Public Sub AdmissionSearchMarksDischargesAndHonoursTheDates()
        ' The doctor search "leela" finds LDR. The dates keep LI2 (3 Nov) and LI3 (4 Nov), so both
        ' bounds are inclusive, while LI1 (2 Nov) and LI4 (5 Nov) fall outside.
        Dim reply = Ask("IP_IpListAdm", "dcname", "leela", "admfrom", "03/11/2026", "admto", "04/11/2026")
        ' The discharged LI3 is drawn red, and the later admission is numbered first.
        Assert.Contains("<tr class='searchclick' style='color:red'>" & vbLf & "<td style='text-align: left;'>1 <input type='hidden' runat='server' id='ipnosearchhidden' value='LI3' />", reply)
        Assert.Contains("<tr class='searchclick'>" & vbLf & "<td style='text-align: left;'>2 <input type='hidden' runat='server' id='ipnosearchhidden' value='LI2' />", reply)
        Assert.DoesNotContain("LI1", reply)
        Assert.DoesNotContain("LI4", reply)
    End Sub

    <Fact>
    Public Sub AdmissionSearchWithoutCriteriaShowsThePlaceholder()
        Dim reply = Ask("IP_IpListAdm")
        Assert.Contains("<td  >No data available in table</td>", reply)
        ' Without criteria no row is drawn, only the placeholder.
        Assert.DoesNotContain("searchclick", reply)
    End Sub

    <Fact>
    Public Sub RoomBookingsSelectTheirStatus()
        ' 901 is the one match. 903 is cancelled but falls in January, 902 is allotted, and 904
        ' has a patient and doctor with no rows.
        Sql("INSERT INTO ROOMTYPE VALUES ('LRT', 'Lakshmi''s Room', 'LKR', 'LRC', 'MH01')",
            "INSERT INTO ROOMBOOKING (BK_SLNO, PT_NO, RT_CODE, DO_CODE, BKD_DATE, BKD_BOOKING, BKC_CANCEL) VALUES (901, 'LP1', 'LRT', 'LDR', '2026-12-20', '2026-12-10', 'C')," &
            " (902, 'LP2', 'LRT', 'LDR', '2026-12-21', '2026-12-10', 'A'), (903, 'LP2', 'LRT', 'LDR', '2027-01-05', '2026-12-10', 'C'), (904, 'LPX', 'LRT', 'LD9', '2026-12-22', '2026-12-10', 'A')")
        Dim reply = Ask("RoomAlot", "docode", "LDR", "fdate", "01/12/2026", "tdate", "31/12/2026", "stat", "C")
        Assert.Contains("<td style='width: 10%; padding-left:1%'>Lakshmi&#39;s Room</td>" & vbLf & " <td style='width: 20%; padding-left:1%'>LP1</td>" & vbLf & " <td style='width: 20%; padding-left:1%'>Ms. Latha</td>" & vbLf &
                        " <td style='width: 10%; padding-left:1%'>20/12/2026</td>" & vbLf & " <td style='width: 10%; padding-left:1%'>10/12/2026</td>" & vbLf & " <td style='width: 20%; padding-left:1%'>Dr.Leela Menon</td>", reply)
        ' The booking serial is carried in a hidden bkslno field.
        Assert.Contains("class='bkslno' value='901'/>", reply)
        ' The status list preselects the status asked for.
        Assert.Contains("<option value='C' selected='selected'>Cancelled</option>", reply)
        Assert.DoesNotContain("selected='selected'>Allotted", reply)
        Assert.DoesNotContain("902", reply)
        Assert.DoesNotContain("903", reply)
        Dim unknown = Ask("RoomAlot", "docode", "LD9", "fdate", "01/12/2026", "tdate", "31/12/2026")
        ' Without stat, the allotted booking 904 is listed, and its missing patient leaves only ".
        ' " where salutation and name go.
        Assert.Contains("<td style='width: 20%; padding-left:1%'>LPX</td>" & vbLf & " <td style='width: 20%; padding-left:1%'>. </td>", unknown)
        Assert.Contains("<td style='width: 20%; padding-left:1%'>Dr.</td>", unknown)
        Dim none = Ask("RoomAlot", "docode", "LD0")
        ' With no bookings, only the header table is written, with no tbody.
        Assert.Contains("<th width='20%' style='padding-left:1%'>Status</th>" & vbLf & "</tr></thead></table>", none)
        Assert.DoesNotContain("tbody", none)
    End Sub
End Class
