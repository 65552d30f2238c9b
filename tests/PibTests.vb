Imports System.Text.RegularExpressions
Imports Xunit

' One test a job of shared/JOBS.md, through the page as ASP.NET runs it with web/web.config.
Public Class PibTests
    Implements IClassFixture(Of PibSite)

    ''' <summary>
    ''' xUnit builds one PibSite for all tests of this class and disposes it after the last one, so
    ''' every test reads the same rows.
    ''' </summary>
    Private ReadOnly site As PibSite

    Public Sub New(ByVal site As PibSite)
        Me.site = site
    End Sub

    <Fact>
    Public Sub AerodromePibShowsNotamsSnowtamsAndServiceMessagesOfEachCode()
        ' Each airport_code entry is a code, a type and a star, so ZBAAAD* is ZBAA as an
        ' aerodrome. notamtype 01 asks for the domestic view, and notamdesc 01100 is the filter
        ' set that the other tests vary.
        Dim pib As String = site.Page("pagetype=机场&airport_code=ZBAAAD*ZSSSAD*&notamtype=01&notamdesc=01100")
        Assert.Contains("<title>机场和情报区 PIB </title>", pib)
        Assert.Matches("有效时段：\d{4}/\d\d/\d\d/\d{4}--\d{4}/\d\d/\d\d/\d{4}</td>", pib)
        Assert.Contains("选择的机场/情报区：ZBAA/ZSSS", pib)
        Dim zbaa As Integer = pib.IndexOf("<b>ZBAA(北京/首都)</b>")
        Dim zsss As Integer = pib.IndexOf("<b>ZSSS(上海/虹桥)</b>")
        ' Using 0 as the low bound also asserts that the heading was found, and places it before
        ' NOTAM 1's text.
        Assert.InRange(zbaa, 0, pib.IndexOf("E) RWY 18L CLSD"))
        Assert.Matches("B\) \d{4}/\d\d/\d\d/\d{4}\s+C\) \d{4}/\d\d/\d\d/\d{4} </td>", pib)
        ' NOTAM 2 has no item C, so its auxiliary text PERM stands in C).
        Assert.Contains("C) PERM</td>", pib)
        ' SNOWTAM 0001 of ZBAA must lie between the two aerodrome headings.
        Assert.InRange(pib.IndexOf(">SW0001<"), zbaa, zsss)
        ' ZSSS has no NOTAM; its only SNOWTAM was observed two days ago (in the page's SQL,
        ' an observation in December is in the current year).
        Assert.InRange(pib.IndexOf("** 没有 NOTAMS **", zsss), zsss, pib.Length)
        ' The guard skips this check on the first two days of January, when two days ago is in the
        ' year before.
        If DateTime.Now.AddDays(-2).Year = DateTime.Now.Year Then Assert.InRange(pib.IndexOf("** 没有 SNOWTAMS **", zsss), zsss, pib.IndexOf("ILS RWY 18L U/S"))
        Assert.InRange(pib.IndexOf("ILS RWY 18L U/S"), zsss, pib.IndexOf("End of PIB"))
    End Sub

    <Fact>
    Public Sub FirPibShowsItsAerodromesAndMarksWhatIsShownAbove()
        Dim pib As String = site.Page("pagetype=情报区&airport_code=ZBAAAD*&fir_code=ZBPEFIR*&notamtype=01&notamdesc=01100")
        Dim fir As Integer = pib.IndexOf("<b>ZBPE(北京情报区)</b>")
        Assert.InRange(pib.IndexOf("E) RWY 18L CLSD"), 0, fir)
        Assert.InRange(pib.IndexOf("E) FIR ONE"), fir, pib.Length)
        ' ZBAA again as an aerodrome of the FIR: its NOTAMs and service message were shown above.
        Assert.InRange(pib.IndexOf("<b>ZBAA(北京/首都)</b>", pib.IndexOf("E) FIR ONE")), fir, pib.IndexOf("(详情见上面)", fir))
        Assert.DoesNotContain("E) RWY 18L CLSD", pib.Substring(fir))
        ' Split gives two pieces when the text occurs exactly once.
        Assert.Equal(2, Split(pib, "ILS RWY 18L U/S").Length)
        Assert.InRange(pib.LastIndexOf("(详情见上面)"), pib.IndexOf("ILS RWY 18L U/S"), pib.Length)
        Assert.InRange(pib.IndexOf("FIR SVC"), pib.LastIndexOf("(详情见上面)"), pib.Length)
        ' An aerodrome after a FIR: its SNOWTAMs are its own, not those of the FIR's last aerodrome.
        pib = site.Page("pagetype=情报区&fir_code=ZBPEFIR*ZSSSAD*&notamtype=01&notamdesc=01100")
        ' SW0001 belongs to ZBAA, an aerodrome of ZBPE, so it must not show after the ZSSS
        ' heading.
        Assert.DoesNotContain(">SW0001<", pib.Substring(pib.IndexOf("<b>ZSSS(上海/虹桥)</b>")))
    End Sub

    <Fact>
    Public Sub RoutePibKeepsScopeANotamsOfItsAerodromes()
        ' ALT marks ZSSS as an alternate aerodrome, and identifier names the route.
        Dim pib As String = site.Page("pagetype=航路&airport_code=ZBAAAD*ZSSSALT*&fir_code=ZBPEFIR*&identifier=A461&notamtype=01&notamdesc=01100")
        Assert.Contains("<title>情报区航路 PIB </title>", pib)
        Assert.Contains("标识：A461", pib)
        Dim alternate As Integer = pib.IndexOf("<b>备降机场:ZSSS(上海/虹桥)</b>")
        Dim fir As Integer = pib.IndexOf("<b>ZBPE(北京情报区)</b>")
        Assert.InRange(pib.IndexOf("E) RWY 18L CLSD"), pib.IndexOf("<b>ZBAA(北京/首都)</b>"), alternate)
        ' Scope E: on the route only under the FIR.
        Assert.InRange(pib.IndexOf("E) UAV ACT"), fir, pib.Length)
        Assert.InRange(pib.IndexOf("E) FIR ONE"), fir, pib.Length)
        ' The same range E NOTAM does appear on an aerodrome PIB.
        Assert.Contains("E) UAV ACT", site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100"))
    End Sub

    <Fact>
    Public Sub NationalNotamsComeFirstWhenAskedFor()
        ' A last notamdesc digit of 1 adds the national NOTAMs, under a ZBBB heading ahead of the
        ' aerodrome.
        Dim pib As String = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01101")
        Assert.InRange(pib.IndexOf("<b>ZBBB(全国)</b>"), 0, pib.IndexOf("E) NATIONAL ONE"))
        Assert.InRange(pib.IndexOf("E) NATIONAL ONE"), 0, pib.IndexOf("<b>ZBAA(北京/首都)</b>"))
        Assert.DoesNotContain("NATIONAL ONE", site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100"))
    End Sub

    <Fact>
    Public Sub DomesticAndInternationalUsersGetTheirSeriesTimeAndLanguage()
        Dim domestic As String = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100")
        ' notamtype 00 gives the international view: no series C, another time note, and ENG
        ' rather than LOC service messages.
        Dim international As String = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=00&notamdesc=01100")
        Assert.Contains("E) DOMESTIC ONE", domestic)
        Assert.DoesNotContain("DOMESTIC ONE", international)
        Assert.Contains("所有时间为北京时", domestic)
        Assert.Contains("所有时间为国际时", international)
        Dim published As DateTime = DateTime.ParseExact(Regex.Match(international, "公布日期：(\S+)</td>").Groups(1).Value, "yyyy/MM/dd/HH:mm", Nothing)
        ' The international publication time is expected to be the local clock less eight hours.
        ' The two-minute lower slack covers the minute-precision format and the time the request
        ' takes.
        Assert.InRange(published, DateTime.Now.AddHours(-8).AddMinutes(-2), DateTime.Now.AddHours(-8))
        Assert.Contains("ILS RWY 18L U/S", domestic)
        Assert.DoesNotContain("ENGLISH SVC", domestic)
        Assert.Contains("ENGLISH SVC", international)
        Assert.DoesNotContain("ILS RWY 18L U/S", international)
    End Sub

    <Fact>
    Public Sub FiltersLeaveOutWhatIsOutOfWindowExpiredOrNotValid()
        Dim pib As String = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100")
        Assert.Contains("E) VFR ONE", pib)
        ' Each of these rows is made to be dropped: item C already past, deleted, item B after the
        ' window, NOTAMC, not valid, and purpose M under this notamdesc.
        For Each left As String In {"EXPIRED C", "DELETED ONE", "LATER ONE", "CANCEL ONE", "INVALID ONE", "MISC ONE"}
            Assert.DoesNotContain(left, pib)
        Next
        ' IFR only, purpose M too.
        pib = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01010")
        Assert.DoesNotContain("VFR ONE", pib)
        Assert.Contains("E) MISC ONE", pib)
        Assert.Contains("E) RWY 18L CLSD", pib)
    End Sub

    <Fact>
    Public Sub NotamsWithCoordinatesGetSpatialLinks()
        Dim pib As String = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100")
        ' NOTAM 1's latitude 4004 and longitude 11635 appear padded with 00 in the locate call on
        ' its number, and unpadded on the link in its item E.
        Assert.Contains("<a  onclick=locate(400400,1163500,83) href='#0001/26'>0001/26</a></td>", pib)
        Assert.Contains("<a onclick=locate(4004,11635,93713) href='#0001/26'>N4004E11635</a>", pib)
        ' With tapeflag=true the page also writes a buffer test that carries NOTAM 1's radius 005,
        ' and marks the number with a star.
        pib = site.Page("pagetype=机场&airport_code=ZBAAAD*&notamtype=01&notamdesc=01100&tapeflag=true")
        Assert.Contains("parent.right.DGNENGIN1.BufferRelationship (400400,1163500,005,4,83)==true", pib)
        Assert.Contains("0001/26</a>*</td>", pib)
    End Sub

    <Fact>
    Public Sub AShortEntryEndsTheListAndAnUnknownCodeGetsNoHeading()
        ' XX* is too short to hold a code and a type, so the list ends there and ZBAA after it
        ' gets no section. ZZZZ has no SITE row and gets no heading.
        Dim pib As String = site.Page("pagetype=机场&airport_code=ZZZZAD*XX*ZBAAAD*&notamtype=01&notamdesc=01100")
        Assert.DoesNotContain("ZZZZ(", pib)
        Assert.DoesNotContain("ZBAA(", pib)
        Assert.Contains("End of PIB", pib)
    End Sub
End Class
