Imports Xunit

' The session check, the hospital setting and the simple lookups.
Public Class PageTests
    Inherits SiteTest

    <Fact>
    Public Sub WithoutSignInTheSessionHasExpired()
        ' This class has no constructor and this test never signs in, so the whole reply is the
        ' expiry text.
        Assert.Equal("Session Expired.", Ask("IP_RelationsList", "sWord", ""))
    End Sub

    <Fact>
    Public Sub RoomTypesOfTheChosenHospitalMarkTheSearchText()
        ' The two room types differ only in hospital, TH1 and TH2, and both contain "Deluxe".
        Sql("INSERT INTO ROOMTYPE VALUES ('TRT1', 'King''s Deluxe Suite', 'TDS', 'TRC', 'TH1'), ('TRT2', 'Other Deluxe', 'ODX', 'TRC', 'TH2')")
        ' No hospital code is passed in the requests below, so the TH1 chosen at sign-in is what
        ' keeps TRT2 out of both lists.
        SignIn("TESTER", "TH1")
        Dim booking = Ask("GetRoomTypeIpBooking", "searchval", "Deluxe")
        ' The booking list passes code, name and short name; the admission list below passes name,
        ' code and category code.
        Assert.Contains("InsertRoomType('TRT1','King\u0027s Deluxe Suite','TDS');", booking)
        Assert.Contains("King&#39;s <span style='color:red'>Deluxe</span> Suite", booking)
        Assert.DoesNotContain("TRT2", booking)
        Dim admission = Ask("IP_AdmGetRoomType", "searchval", "Deluxe")
        Assert.Contains("SelectRoomType('King\u0027s Deluxe Suite','TRT1','TRC');"">King&#39;s <span style='color:red'>Deluxe</span> Suite", admission)
        Assert.DoesNotContain("TRT2", admission)
    End Sub

    <Fact>
    Public Sub WithoutAHospitalRowNothingIsAnswered()
        Sql("INSERT INTO SALUTATION VALUES ('TS9', 'Dr.')")
        SignIn("TESTER", "MH01")
        ' The salutation row stays and only the hospital rows go, which alone empties the reply.
        Sql("DELETE FROM HOSPITAL")
        Try
            Assert.Equal("", Ask("IP_GetSalutation", "searchval", "dr"))
        Finally
            ' In the Finally so it runs even if the assertion fails; the next request shows the
            ' hospital is answered again.
            LoadSchema()
        End Try
        ' After LoadSchema the same request answers with TS9, so the salutation inserted above is
        ' still found.
        Assert.Contains("InsertSalutation('Dr.','TS9')", Ask("IP_GetSalutation", "searchval", "dr"))
    End Sub

    <Theory>
    <InlineData("IP_GetSalutation", "searchval=mx", "INSERT INTO SALUTATION VALUES ('TS1', 'Mx.')", "InsertSalutation('Mx.','TS1');""><span style='color:red'>Mx</span>.")>
    <InlineData("IP_GetDelivery", "searchval=breech", "INSERT INTO DELIVERY VALUES ('TD1', 'Breech delivery')", "InsertDelivery('Breech delivery','TD1');""><span style='color:red'>Breech</span> delivery")>
    <InlineData("IP_GetDeliveryType", "searchval=cep", "INSERT INTO DELIVERYTYPE VALUES ('TT1', 'Forceps')", "InsertDeliveryType('Forceps','TT1');"">For<span style='color:red'>cep</span>s")>
    <InlineData("IP_GetGravida", "searchval=multi", "INSERT INTO GRAVIDA VALUES ('TG1', 'Multigravida')", "InsertGravida('Multigravida','TG1');""><span style='color:red'>Multi</span>gravida")>
    <InlineData("IP_GetPara", "searchval=two", "INSERT INTO PARA VALUES ('TP1', 'Para two')", "InsertPara('Para two','TP1');"">Para <span style='color:red'>two</span>")>
    <InlineData("IP_GetReasonForAdmissionType", "searchval=crohn", "INSERT INTO REASONADMISSION VALUES ('TR1', 'Crohn''s flare', 2)", "InsertReasonForAdmission('Crohn\u0027s flare','TR1','2');""><span style='color:red'>Crohn</span>&#39;s flare")>
    <InlineData("IP_GetReasonForAdmissionType2", "searchval=fever", "INSERT INTO REASONADMISSION VALUES ('TR2', 'Child''s fever', 4)", "InsertReasonForAdmission2('Child\u0027s fever','TR2','4');"">Child&#39;s <span style='color:red'>fever</span>")>
    <InlineData("IP_GetAdmissionType", "searchval=plan", "INSERT INTO ADMISSIONTYPE VALUES ('TA1', 'Planned stay')", "InsertAdmissionType('Planned stay','TA1');""><span style='color:red'>Plan</span>ned stay")>
    <InlineData("IP_GetAdmissionCategory", "sWord=king", "INSERT INTO ROOMCATEGORY VALUES ('TC1', 'King''s class', 'STE')", "InsertAdmissionCategory('King\u0027s class','TC1','STE');""><span style='color:red'>King</span>&#39;s class")>
    <InlineData("IP_GetState", "sWord=hawke&nccode=IN", "INSERT INTO STATES VALUES ('TS1', 'Hawke''s Bay', 'IN'), ('TS2', 'Hawke Rock', 'MN')", "InsertState('Hawke\u0027s Bay','TS1');""><span style='color:red'>Hawke</span>&#39;s Bay</a></li>" & vbLf & "</Ul>")>
    <InlineData("GetScheme", "sWord=senior", "INSERT INTO SCHEME VALUES ('TSC', 'Senior scheme')", "InsertPtScheme('TSC','Senior scheme');""><span style='color:red'>Senior</span> scheme")>
    <InlineData("IP_GetPackage", "sWord=knee", "INSERT INTO IPPACKAGE VALUES ('TPK', 'Kid''s knee package', 2500)", "InsertPackage('Kid\u0027s knee package','TPK','2500.00');"">Kid&#39;s <span style='color:red'>knee</span> package")>
    <InlineData("Getidproof", "searchval=voter", "INSERT INTO IDPROOF VALUES ('TID', 'Voter card')", "InsertID('TID','Voter card');""><span style='color:red'>Voter</span> card")>
    <InlineData("IP_RelationsList", "sWord=moth", "INSERT INTO RELATION VALUES ('TRL', 'Mother''s sister')", "InsertSpouceRelation('TRL','Mother\u0027s sister');""><span style='color:red'>Moth</span>er&#39;s sister")>
    <InlineData("IP_Description", "searchval=courier", "INSERT INTO PETTYCASHHEAD VALUES ('TPC', 'Courier charge')", "InsertDescription('Courier charge','TPC');""><span style='color:red'>Courier</span> charge")>
    <InlineData("getprocategory", "MhCode=MH01&searchval=renal", "INSERT INTO PROCATEGORY VALUES ('TPR', 'Renal procedures')", "Insertcategory('Renal procedures','TPR');""><span style='color:red'>Renal</span> procedures")>
    <InlineData("IP_ICDSCategory", "searchval=n's", "INSERT INTO ICDSCATEGORY VALUES ('TIT', 'Crohn''s disease')", "IcdsCategory('Crohn\u0027s disease','TIT');"">Croh<span style='color:red'>n&#39;s</span> disease")>
    <InlineData("IP_GetNursingStation", "MhCode=MH01&searchval=east", "INSERT INTO NURSINGSTATION VALUES ('TN1', 'St. Mary''s East', 'EWG', 'MH01'), ('TN2', 'East Annex', 'EAX', 'MH02')", "InsertNursingStation('St. Mary\u0027s East','TN1','EWG');"">St. Mary&#39;s <span style='color:red'>East</span></a></li>" & vbLf & "</Ul>")>
    <InlineData("GetNursingStation", "usCode=TU1&Word='s wing (", "INSERT INTO NURSINGSTATION VALUES ('TN3', 'St. Mary''s Wing (B)', 'WWG', 'MH01'), ('TN4', 'St. Ann''s Wing (B)', 'SWG', 'MH01'); INSERT INTO USER_NURSINGSTATION VALUES ('TU1', 'TN3')", "SetNSValues('St. Mary\u0027s Wing (B)','TN3');"">St. Mary<span style='color:red'>&#39;s Wing (</span>B)</a></li>" & vbLf & "</Ul>")>
    <InlineData("IP_GetEncounterEndStartType", "Type=START&searchval=referral", "INSERT INTO ENCOUNTERTYPE VALUES ('TEC', 'Doctor''s referral', 'START', 'N')", "InsertEncounterType('Doctor\u0027s referral','TEC','START');"">Doctor&#39;s <span style='color:red'>referral</span>")>
    <InlineData("IP_SetBLCounter", "MHCODE=MH01", "INSERT INTO COUNTER VALUES ('TCN', 'Night & day counter', 'MH01'), ('TCX', 'Other counter', 'MH02')", "<Option value=0>----Select------</Option>" & vbLf & "<Option value=TCN>Night &amp; day counter</Option>" & vbLf)>
    Public Sub LookupListsTheRowAndMarksTheSearchText(reqType As String, query As String, rows As String, expected As String)
        ' The rows string may hold two statements separated by a semicolon, as in the
        ' GetNursingStation case.
        Sql(rows)
        ' Signing in after the insert gives every case the MH01 hospital, whichever test ran
        ' before.
        SignIn("TESTER", "MH01")
        ' Splitting on both & and = yields alternating names and values, the pairs Ask takes:
        ' "sWord=hawke&nccode=IN" becomes sWord, hawke, nccode, IN. A value holding & or = would
        ' split wrongly; "'s wing (" passes through whole.
        Dim args = query.Split("&"c, "="c)
        ' The expected text also pins formats: the package price 2500 is written as 2500.00, and
        ' the counter list starts with a value-0 placeholder and encodes & as &amp;.
        Assert.Contains(expected, Ask(reqType, args))
    End Sub

    <Theory>
    <InlineData("IP_DoctorList", "onclick=""javascript:InsertDoctor('MEERA O\u0027NAIR','TDR');"">MEERA O&#39;<span style='color:red'>NAIR</span>")>
    <InlineData("IP_DoctorList2", "onclick=""javascript:InsertDoctor2('MEERA O\u0027NAIR','TDR');"">MEERA O&#39;<span style='color:red'>NAIR</span>")>
    <InlineData("IP_StillBirthDoctorList", "onclick=""javascript:SBInsertDoctor('MEERA O\u0027NAIR','TDR');"">MEERA O&#39;<span style='color:red'>NAIR</span>")>
    <InlineData("IP_GetDoctor", "href=""javascript:InsertDoctor('MEERA O\u0027NAIR','TDR');"">MEERA O&#39;<span style='color:red'>NAIR</span>")>
    <InlineData("IP_GetSearchDoctor", "href=""javascript:InsertSearchDoctor('MEERA O\u0027NAIR','TDR');"">MEERA O&#39;<span style='color:red'>NAIR</span>")>
    Public Sub DoctorListsShowTheHospitalsDoctors(reqType As String, expected As String)
        ' INSERT IGNORE, and the DELETE before the DOCTOR_MULTI insert, let each of the five cases
        ' run the same setup again without duplicate rows.
        Sql("INSERT IGNORE INTO DOCTOR VALUES ('TDR', 'MEERA O''NAIR'), ('TDX', 'RAJ NAIR')",
            "DELETE FROM DOCTOR_MULTI WHERE DO_CODE IN ('TDR', 'TDX')",
            "INSERT INTO DOCTOR_MULTI VALUES ('TDR', 'MH01'), ('TDX', 'MH02')")
        SignIn("TESTER", "MH01")
        ' The match falls after the apostrophe: only NAIR is marked, and the O' before it is
        ' encoded.
        Dim reply = Ask(reqType, "MhCode", "MH01", "searchval", "nair")
        Assert.Contains(expected, reply)
        Assert.DoesNotContain("TDX", reply)
    End Sub

    <Theory>
    <InlineData("rptChildDetails_txtGender", "InsertGender('Female','F');"">Fe<span style='color:red'>ma</span>le")>
    <InlineData("rptStillBirth_txtSBGender", "InsertGender2('Female','F');"">Fe<span style='color:red'>ma</span>le")>
    <InlineData("txtOther", "")>
    Public Sub GenderListFollowsTheField(id As String, expected As String)
        ' Signs in with the user alone; these cases pass without a hospital code.
        SignIn("TESTER")
        Dim reply = Ask("IP_GetGender", "Id", id, "searchval", "ma")
        ' The Id decides the script call: the child-details field gets InsertGender, the
        ' still-birth field InsertGender2, and any other field an empty reply.
        If expected = "" Then Assert.Equal("", reply) Else Assert.Contains(expected, reply)
    End Sub

    <Fact>
    Public Sub DiagnosisDescriptionMarksEveryWord()
        ' T00.3 belongs to category TX, so IcCode TI2 keeps it out.
        Sql("INSERT INTO ICDSCATEGORY VALUES ('TI2', 'Infections')",
            "INSERT INTO ICDS VALUES ('T00.1', 'Cholera (Koch''s vibrio)', 'TI2'), ('T00.2', 'Cholera unspecified', 'TI2'), ('T00.3', 'Vibrio other', 'TX')")
        SignIn("TESTER")
        ' Each word of "chol vib" must be found: T00.2 has cholera but no "vib" and is left out.
        ' Both words are marked in T00.1, whose code is padded with spaces before the description.
        Dim reply = Ask("IP_ICDSDescription", "IcCode", "TI2", "searchval", "chol vib")
        Assert.Contains("IcdsDesc('Cholera (Koch\u0027s vibrio)','Infections','TI2','T00.1');"">T00.1        <span style='color:red'>Chol</span>era (Koch&#39;s <span style='color:red'>vib</span>rio)</a>", reply)
        Assert.DoesNotContain("T00.2", reply)
        Assert.DoesNotContain("T00.3", reply)
    End Sub

    <Fact>
    Public Sub ExchangeRateMarksTheTypedText()
        ' The rate 83.25 comes back with four decimals, 83.2500.
        Sql("INSERT INTO CURRENCY VALUES ('TUS', 'US DOLLAR', 83.25, '$')")
        SignIn("TESTER")
        Assert.Contains("InsertCurrency('TUS','83.2500','US DOLLAR','$');"">US <span style='color:red'>DOL</span>LAR</a>", Ask("GetExchangeRate", "searchval", "dol"))
        ' With no match, the whole reply is the not-found text.
        Assert.Equal("<span style='color:red'>Batch Not Found<span>", Ask("GetExchangeRate", "searchval", "yen"))
    End Sub

    <Fact>
    Public Sub CustomersOfTheHospitalAndTheChosenCode()
        Sql("INSERT INTO CUSTOMER VALUES ('TCU1', 'ACME CORP', 'Y', 'MH01'), ('TCU2', 'ACME OTHER', 'N', 'MH01'), ('TCU3', 'ACME AWAY', 'N', 'MH02')")
        SignIn("TESTER", "MH01")
        ' Without a customer code, every MH01 customer matching "acme" is listed whatever its Y/N
        ' flag, and the MH02 one is not.
        Dim all = Ask("GetCustomermulti", "Word", "acme")
        Assert.Contains("InsertCustomer('ACME CORP','TCU1','Y');""><span style='color:red'>ACME</span> CORP", all)
        Assert.Contains("InsertCustomer('ACME OTHER','TCU2','N');", all)
        Assert.DoesNotContain("TCU3", all)
        ' With CustCode only that customer is listed, and ctrlId becomes the second script
        ' argument.
        Dim chosen = Ask("GetCustomermulti", "Word", "acme", "CustCode", "TCU2", "ctrlId", "txtCust")
        Assert.Contains("InsertCustomer('ACME OTHER','txtCust','TCU2','N');""><span style='color:red'>ACME</span> OTHER", chosen)
        Assert.DoesNotContain("TCU1", chosen)
    End Sub

    <Fact>
    Public Sub EmergencyMedicationsShowTheUsersShortNames()
        ' TZZ has no USERPROFILE row, and the second medication has NULL dosage, doctor, checker
        ' and given time, so its empty cells are tested.
        Sql("INSERT INTO USERPROFILE VALUES ('TNA', 'Nurse Ann'), ('TNB', 'Nurse Bo')",
            "INSERT INTO ERMEDICATION (OPN_KEY, EMD_EDITTIME, EMC_MEDICINE, EMC_DOSAGE, EMC_ROUTE, EMC_ORDEREDDOC, EMC_CHECKEDBY, EMC_GIVENBY, EMD_GIVENTIME) VALUES " &
            "(9001, '2026-12-01 09:05:00', 'PARACETAMOL 500MG', '1 tab', 'Oral', 'Dr. D''Souza', 'TNA', 'TNB', '2026-12-01 21:15:00'), (9001, '2026-12-01 10:00:00', 'SALINE', NULL, 'IV', NULL, NULL, 'TZZ', NULL)")
        ' The data layer reads its settings before System.Web, once started by the page, takes them over.
        Assert.Equal(2, New Cylaza.Mediware.CAS.Domain.PrescriptionBLL().LoadERMedications(9001).Rows.Count)
        ' The page class is built directly, not through Ask; the checked-by and given-by user
        ' codes come back as profile names.
        Dim table = New IP_IPAjaxRequest().GetERMedicationsTable(9001)
        ' Times come in 12-hour form (21:15 as 09:15:00 PM), and the apostrophe in the doctor's
        ' name is HTML-encoded.
        Assert.Contains("<tr><td>01/12/2026 09:05:00 AM</td><td>PARACETAMOL 500MG</td><td align='center'>1 tab</td><td>Oral</td><td>Dr. D&#39;Souza</td><td>Nurse Ann</td><td>Nurse Bo</td><td>01/12/2026 09:15:00 PM</td></tr>", table)
        ' Every NULL field, and the given-by code TZZ with no profile row, becomes &nbsp;. The
        ' dosage cell loses its centering when empty.
        Assert.Contains("<tr><td>01/12/2026 10:00:00 AM</td><td>SALINE</td><td>&nbsp;</td><td>IV</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table>", table)
        ' A key with no medications gives an empty string, not an empty table.
        Assert.Equal("", New IP_IPAjaxRequest().GetERMedicationsTable(0))
    End Sub
End Class
