Imports Xunit

Public Class PageTests
    Inherits SiteTest

    <Fact>
    Public Sub WithoutSignInTheSessionHasExpired()
        Assert.Equal("Session Expired.", Ask("IP_RelationsList", "sWord", ""))
    End Sub

    <Fact>
    Public Sub RoomTypesForBookingMarkTheSearchText()
        Sql("DELETE FROM ROOMTYPE WHERE RT_CODE = @p0", {"TRT1"},
            "INSERT INTO ROOMTYPE (RT_CODE, RTC_DESC, RTC_ALIAS, RC_CODE, MH_CODE) VALUES (@p0, @p1, @p2, @p3, @p4)",
            {"TRT1", "Test Deluxe Suite", "TDS", "TRC", "TH1"})
        SignIn("TESTER")
        Ask("IP_SetMHCode", "MH_Code", "TH1")
        Dim reply = Ask("GetRoomTypeIpBooking", "searchval", "Deluxe")
        Assert.Contains("Test <span style='color:red'>Deluxe</span> Suite", reply)
    End Sub
End Class
