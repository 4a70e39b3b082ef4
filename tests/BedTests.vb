Imports System.Text.RegularExpressions
Imports Xunit

' Bed and room type pickers: IP_GetBed, blocking, bed details and the room type lists.
Public Class BedTests
    Inherits SiteTest
    ''' <summary>
    ''' The shared flag keeps the station's rows from being inserted again by later instances of
    ''' this class.
    ''' </summary>
    Private Shared seeded As Boolean

    ' Station GS1: G-1 a free VIP bed (Queen's Garden Suite), G-2 an occupied bed and G-3 (A) a free shared bed (Green Ward).
    Public Sub New()
        If Not seeded Then
            Sql("INSERT INTO NURSINGSTATION VALUES ('GS1', 'Garden Station', 'GDN', 'MH01')",
                "INSERT INTO ROOMCATEGORY VALUES ('GRC', 'Gold class', 'GLD'), ('GRC2', 'Green class', 'GRN')",
                "INSERT INTO ROOMTYPE VALUES ('GRT1', 'Queen''s Garden Suite', 'GST', 'GRC', 'MH01'), ('GRT2', 'Green Ward', 'GWD', 'GRC2', 'MH01')",
                "INSERT INTO BED (BD_CODE, BDC_NO, BDC_OCCUP, BDC_VIPBED, BDC_SHAREDBED, RT_CODE, NS_CODE, MH_CODE) VALUES ('G1', 'G-1', 'A', 'Y', 'N', 'GRT1', 'GS1', 'MH01')," &
                " ('G2', 'G-2', 'O', 'N', 'N', 'GRT2', 'GS1', 'MH01'), ('G3', 'G-3 (A)', 'A', 'N', 'Y', 'GRT2', 'GS1', 'MH01')",
                "INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_PTTYPE) VALUES ('GPV', 'VIKRAM', 'VI'), ('GPN', 'NAVEEN', 'GN')")
            seeded = True
        End If
        SignIn("TESTER", "MH01")
    End Sub

    Private Function Beds(ptNo As String, selection As String, Optional searchval As String = "G-") As String
        ' Keeps only the first argument of each InsertBed call, the bed number, in page order.
        ' This lets a test compare the offered beds as one string such as "G-2 G-3 (A)".
        Dim reply = Ask("IP_GetBed", "nsCode", "GS1", "MhCode", "MH01", "selectionstatus", selection, "searchval", searchval, "ptno", ptNo)
        Return String.Join(" ", From m In Regex.Matches(reply, "InsertBed\('([^']+)'").Cast(Of Match)() Select m.Groups(1).Value)
    End Function

    <Fact>
    Public Sub VipPatientIsOfferedVipBeds()
        Dim reply = Ask("IP_GetBed", "nsCode", "GS1", "MhCode", "MH01", "searchval", "G-", "ptno", "GPV")
        Assert.Contains("InsertBed('G-1','G1','GS1','Garden Station','GRC','Gold class','GRT1','Queen\u0027s Garden Suite','N','N');"">" &
                        "<td class='trclassUOM' tabindex='0' id=row_0><span style='color:red'>G-</span>1</td>", reply)
        Assert.Contains("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div>  </td></tr>", reply)
        ' GPV has patient type VI, and only the VIP bed G-1 is offered to it.
        Assert.Equal("G-1", Beds("GPV", ""))
    End Sub

    <Fact>
    Public Sub OtherPatientIsOfferedOtherBedsWithOccupiedOnesMarked()
        Dim reply = Ask("IP_GetBed", "nsCode", "GS1", "MhCode", "MH01", "searchval", "G-", "ptno", "GPN")
        ' Occupied beds are still listed but drawn with the #7ebdf3 background.
        Assert.Contains("background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='0' onclick=""javascript:InsertBed('G-2'", reply)
        Assert.Contains("<span>GWD</span> <b style='float:right'>S</b> </td>", reply)
        ' GPN has type GN. Both non-VIP beds are offered, the occupied G-2 among them, and the VIP
        ' bed is left out.
        Assert.Equal("G-2 G-3 (A)", Beds("GPN", ""))
    End Sub

    <Fact>
    Public Sub SelectionOrAnUnknownPatientShowsEveryBed()
        ' A selection status of Y lifts the patient-type rule, and so does an empty patient
        ' number.
        Assert.Equal("G-1 G-2 G-3 (A)", Beds("GPV", "Y"))
        Assert.Equal("G-1 G-2 G-3 (A)", Beds("", ""))
        ' The search text is matched anywhere in the bed number, spaces and brackets included, so
        ' "3 (" finds only G-3 (A).
        Assert.Equal("G-3 (A)", Beds("", "", "3 ("))
        ' With no matching bed, the reply carries the No Data Found text instead of rows.
        Assert.Contains("No Data Found", Ask("IP_GetBed", "nsCode", "GS1", "MhCode", "MH01", "searchval", "ZZ", "ptno", "GPV"))
    End Sub

    <Fact>
    Public Sub BedsForBlocking()
        Dim reply = Ask("IP_GetBedForBlocking", "rtCode", "GRT1", "searchval", "G-")
        Assert.Contains("SelectBed('G-1','G1','Queen\u0027s Garden Suite','GRT1');""><td class='trclassUOM'><span style='color:red'>G-</span>1</td><td class='trclassUOM'><span>GDN</span></td>" &
                        "<td class='trclassUOM'><span>Queen&#39;s Garden Suite</span></td>" & vbLf & "<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>", reply)
        ' G-2 belongs to GRT2, so the rtCode filter keeps it out even though it matches the
        ' search.
        Assert.DoesNotContain("G-2", reply)
        Assert.Contains("<tbody><tr class='bedrow'><td class='trclassUOM'> No data Found </td></tr></tbody>", Ask("IP_GetBedForBlocking", "rtCode", "GRT1", "searchval", "QQ"))
    End Sub

    <Fact>
    Public Sub RoomTypesForBlocking()
        ' Matching ignores case: "garden" finds "Garden" and highlights it with its original
        ' capital.
        Dim reply = Ask("Ip_GetRoomTypeForBlocking", "MhCode", "MH01", "searchval", "garden")
        Assert.Contains("SelectRoomType('Queen\u0027s Garden Suite','GRT1');"">Queen&#39;s <span style='color:red'>Garden</span> Suite</a><i style=""width:50px; float:left"">GST</i>", reply)
        Assert.DoesNotContain("GRT2", reply)
    End Sub

    <Fact>
    Public Sub BedDetailsOfARoomType()
        Dim reply = Ask("IP_BedDetails", "roomTypeCode", "GRT2", "searchval", "G-2")
        Assert.Contains("SelectBedType('G-2','G2');""><span style='color:red'>G-2</span></a><i style=""width:50px; float:left"">GDN</i><i style=""width:40px; float:left"">GWD</i>", reply)
        ' Here the search text only highlights. G-3 (A) does not contain "G-2", yet it is still
        ' listed, unmarked, because it shares room type GRT2.
        Assert.Contains("SelectBedType('G-3 (A)','G3');"">G-3 (A)</a>", reply)
        ' G-1 is of room type GRT1, outside the requested one.
        Assert.DoesNotContain("G-1", reply)
    End Sub

    <Fact>
    Public Sub RoomTypesOfACategory()
        Dim reply = Ask("IP_GetRoomType", "rcCode", "GRC", "MhCode", "MH01", "searchval", "suite")
        Assert.Contains("<li><a href=""javascript:InsertRoomType('Queen\u0027s Garden Suite','GRT1');"">Queen&#39;s Garden <span style='color:red'>Suite</span></a></li>", reply)
        ' GRT2 belongs to category GRC2, not the requested GRC.
        Assert.DoesNotContain("GRT2", reply)
    End Sub

    <Fact>
    Public Sub BedStatusRoomTypesFollowTheMode()
        Dim bystander = Ask("IP_GetRoomTypeBS", "rcCode", "GRC2", "MhCode", "MH01", "Word", "green", "Mode", "ByStandRoomType")
        ' The mode ByStandRoomType switches the script call to InsertByStandRoomType. The short
        ' name follows the highlighted name in brackets.
        Assert.Contains("onclick=""javascript:InsertByStandRoomType('GWD','GRT2');""><span style='color:red'>Green</span> Ward<span style='color:rgb(7, 107, 173);margin-left: 7px;font-weight: bold;'>(GWD)</span>", bystander)
        Assert.DoesNotContain("GRT1", bystander)
        ' With no Mode, and with the empty one on the next line, the plain InsertRoomType call is
        ' produced.
        Assert.Contains("onclick=""javascript:InsertRoomType('GWD','GRT2');""", Ask("IP_GetRoomTypeBS", "rcCode", "GRC2", "MhCode", "MH01", "Word", "green"))
        Assert.Contains("onclick=""javascript:InsertRoomType('GWD','GRT2');""", Ask("IP_GetRoomTypeBS", "rcCode", "GRC2", "MhCode", "MH01", "Word", "green", "Mode", ""))
    End Sub
End Class
