Imports System.Text.RegularExpressions
Imports Xunit

' NS-BedStatus: the bed board of one nursing station, its filters and its summary.
Public Class BedStatusTests
    Inherits SiteTest
    ''' <summary>
    ''' Shared by every instance of this class, so station SB1's rows are inserted on the first
    ''' construction only. If that insert throws, the flag stays False and the next test tries
    ''' again.
    ''' </summary>
    Private Shared seeded As Boolean

    ' Station SB1: W1 one patient, W2 free VIP, W3 two patients, W4 not ready, W5 the bystander of W1's patient,
    ' W6 free but held, W7 occupied but held, W2A in a state of no class.
    Public Sub New()
        If Not seeded Then
            Sql("INSERT INTO ROOMTYPE VALUES ('SRT', 'Board Room', 'BRD', 'SRC', 'MH01')",
                "INSERT INTO BED (BD_CODE, BDC_NO, BDN_OCCNO, BDC_OCCUP, BDC_VIPBED, RT_CODE, NS_CODE, MH_CODE) VALUES ('SB1', 'W 1', 1, 'O', 'N', 'SRT', 'SB1', 'MH01')," &
                " ('SB2', 'W2', 0, 'A', 'Y', 'SRT', 'SB1', 'MH01'), ('SB3', 'W3', 2, 'M', 'N', 'SRT', 'SB1', 'MH01'), ('SB4', 'W4', 0, 'N', 'N', 'SRT', 'SB1', 'MH01')," &
                " ('SB5', 'W5', 1, 'O', 'N', 'SRT', 'SB1', 'MH01'), ('SB6', 'W6', 0, 'A', 'N', 'SRT', 'SB1', 'MH01'), ('SB7', 'W7', 1, 'O', 'N', 'SRT', 'SB1', 'MH01'), ('SB9', 'W2A', 0, 'X', 'N', 'SRT', 'SB1', 'MH01')",
                "INSERT INTO BEDREQUEST VALUES ('SB6', 'H'), ('SB7', 'H')",
                "INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES ('SP1', 'ANN O''NEIL', 'F'), ('SP2', 'BINU', 'M'), ('SP3', 'CHANDRAN', 'M')",
                "INSERT INTO IPADMISS (IP_NO, PT_NO, DO_CODE, NS_CODE, IPD_DATE, IPC_MHCODE) VALUES ('SI1', 'SP1', 'SD', 'SB1', SYSDATE - INTERVAL 1 DAY, 'MH01')," &
                " ('SI2', 'SP2', 'SD', 'SB1', SYSDATE - INTERVAL 1 DAY, 'MH01'), ('SI3', 'SP3', 'SD', 'SB1', SYSDATE - INTERVAL 1 DAY, 'MH01')",
                "INSERT INTO RMALL (BD_CODE, IP_NO, RMC_OCCUPBY) VALUES ('SB1', 'SI1', 'P'), ('SB3', 'SI2', 'P'), ('SB3', 'SI3', 'P'), ('SB5', 'SI1', 'B')")
            seeded = True
        End If
        ' Runs for every test, outside the seeding guard, so each test starts signed in as TESTER
        ' at MH01 whichever test ran before it.
        SignIn("TESTER", "MH01")
    End Sub

    Private Function Board(nsCode As String, rcCode As String) As String
        ' An empty rcCode asks for the whole board. Each filter code in the theory below narrows
        ' it to one group of beds.
        Return Ask("NS-BedStatus", "NSCode", nsCode, "Rc_Code", rcCode)
    End Function

    Private Shared Function Drawn(board As String) As String
        ' Yields "bedcode:statusclass" pairs in page order, joined by spaces. The class must be
        ' one or more word characters, so a bed drawn with an empty class, such as SB9, never
        ' appears here and is checked on its own.
        Return String.Join(" ", From m In Regex.Matches(board, "data-statusclass='(\w+)' data-bedcode='(\w+)'").Cast(Of Match)() Select m.Groups(2).Value & ":" & m.Groups(1).Value)
    End Function

    <Fact>
    Public Sub BoardDrawsEachBedInItsState()
        Dim reply = Board("SB1", "")
        ' SB6 is free and SB7 occupied, yet their BEDREQUEST 'H' rows draw both as Hold. SB5 is
        ' marked 'O' but holds only SI1's bystander row, so it draws as Bystander.
        Assert.Equal("SB1:occupied SB2:Available SB3:Multiple SB4:NotReady SB5:Bystander SB6:Hold SB7:Hold", Drawn(reply))
        ' As the expected ids show, the element id joins the bed number without its space to the
        ' occupant count: 'W 1' with 1 gives W1_1, and W2 with 0 gives W2_0. The apostrophe in the
        ' name arrives HTML-encoded.
        Assert.Contains("id='W1_1' data-ptno='SP1' data-ptname='ANN O&#39;NEIL'  data-ipno='SI1' data-docode='SD'", reply)
        ' The label keeps the space of 'W 1' and shows the single patient's sex on the right.
        Assert.Contains(">W 1 <b style='float:right; color:black'>F</b>", reply)
        Assert.Contains("data-statusclass='' data-bedcode='SB9'", reply)
        Assert.Contains("id='W2_0'   class='bedno_clm Available'", reply)
        Assert.Contains("<div  class='VIP' style='display:inline-block; color: black; margin-left:-20px; border:1px solid white; margin-right:5px'>VIP</div>W2 <b style='float:right; color:black'></b>", reply)
        ' With two patients the right-hand mark reads MP instead of a sex.
        Assert.Contains(">W3 <b style='float:right; color:black'>MP</b>", reply)
        ' Each patient of a shared bed gets its own hidden PatDetails div, separated by a line
        ' feed.
        Assert.Contains("<div class='PatDetails' style='display:none' >SP2   BINU</div>" & vbLf & "<div class='PatDetails' style='display:none' >SP3   CHANDRAN</div>", reply)
        Dim counts = From m In Regex.Matches(reply, "SummaryCount'>(\d+)</div>\s*<div class='SummaryNote'>([\w ]+)<").Cast(Of Match)() Select m.Groups(2).Value & "=" & m.Groups(1).Value
        ' Worked counts: occupied takes SB1, SB3, SB5 and SB7 (4), although SB5 is also the one
        ' bystander. SB2 and SB6 make Available 2. Blocking stays 0 despite the two holds, and
        ' SB9's state X adds to no count.
        Assert.Equal("Beds Occupied=4 Multiple Occupancy=1 Discharged=0 Not Ready=1 Fumigation=0 Renovation=0 Available=2 Blocking=0 VIP=1 Bystander=1", String.Join(" ", counts))
    End Sub

    ''' <summary>
    ''' O takes every 'O' bed, held or bystander, but not SB3's 'M'. A keeps the held SB6. H takes
    ''' both holds whatever their occupancy. S takes only the bed whose occupant is a bystander.
    ''' </summary>
    <Theory>
    <InlineData("O", "SB1:occupied SB5:Bystander SB7:Hold")>
    <InlineData("VIP", "SB2:Available")>
    <InlineData("M", "SB3:Multiple")>
    <InlineData("H", "SB6:Hold SB7:Hold")>
    <InlineData("N", "SB4:NotReady")>
    <InlineData("S", "SB5:Bystander")>
    <InlineData("A", "SB2:Available SB6:Hold")>
    Public Sub FilterPicksItsBeds(rcCode As String, expected As String)
        Assert.Equal(expected, Drawn(Board("SB1", rcCode)))
    End Sub

    <Fact>
    Public Sub EmptyStationSaysSo()
        Assert.Contains("Bed Status Not Avaialbe !", Board("SB0", ""))
    End Sub

    ' A bystander whose admission is still open but was given a discharge time 30 hours ago stays within 48 discharge hours.
    <Fact>
    Public Sub BystanderFilterUsesTheDischargeHours()
        ' The bed goes into its own station SB2, so the seeded SB1 board and its counts stay as
        ' asserted above.
        Sql("UPDATE HOSPITAL SET MHN_DISCHARGEHOURS = 48",
            "INSERT INTO BED (BD_CODE, BDC_NO, BDN_OCCNO, BDC_OCCUP, RT_CODE, NS_CODE, MH_CODE) VALUES ('SB8', 'Y1', 1, 'O', 'SRT', 'SB2', 'MH01')",
            "INSERT INTO PATIENT (PT_NO, PTC_PTNAME) VALUES ('SP4', 'DEVI')",
            "INSERT INTO IPADMISS (IP_NO, PT_NO, DO_CODE, NS_CODE, IPD_DATE, IPD_DISC, IPC_STATUS, IPC_MHCODE) VALUES ('SI4', 'SP4', 'SD', 'SB2', SYSDATE - INTERVAL 3 DAY, SYSDATE - INTERVAL 30 HOUR, 'N', 'MH01')",
            "INSERT INTO RMALL (BD_CODE, IP_NO, RMC_OCCUPBY) VALUES ('SB8', 'SI4', 'B')")
        ' The Finally puts the hours back to 24 even when an assertion fails. ListTests relies on
        ' 24 hours to leave out a patient discharged 30 hours ago.
        Try
            Assert.Equal("SB8:Bystander", Drawn(Board("SB2", "")))
            Assert.Equal("SB8:Bystander", Drawn(Board("SB2", "S")))
        Finally
            Sql("UPDATE HOSPITAL SET MHN_DISCHARGEHOURS = 24")
        End Try
    End Sub
End Class
