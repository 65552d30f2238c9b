Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Mono.Data.Sqlite

' A web root laid out as start.sh lays it out, with a few rows in App_Data/cnmspub.db,
' and ASP.NET hosted in-process on it.
Public Class PibSite
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own directory under the temp path, named with a Guid in N form (32 hex
    ''' digits, no dashes), so separate runs don't share a database.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "pib-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly host As PageHost
    Private ReadOnly db As SqliteConnection

    Public Sub New()
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        ' ASP.NET looks for web.config at the root and for assemblies in bin, and the stub's Open
        ' looks for the database in App_Data.
        Directory.CreateDirectory(Path.Combine(Root, "bin"))
        Directory.CreateDirectory(Path.Combine(Root, "App_Data"))
        File.Copy(Path.Combine(here, "web.config"), Path.Combine(Root, "web.config"))
        ' Tests.dll goes to bin as well because PageHost and BytesRequest are defined in it, and
        ' the new application domain has to load PageHost from there.
        For Each assembly As String In {"App.dll", "Tests.dll"}
            File.Copy(Path.Combine(here, assembly), Path.Combine(Root, "bin", assembly))
        Next
        ' Opening without FailIfMissing creates the file, which the stub's Open would refuse to
        ' do; JulianDay stores the DateTime parameters below as Julian day numbers, the same form
        ' the stub's TO_DATE and SYSDATE give.
        db = New SqliteConnection("Data Source=" & Path.Combine(Root, "App_Data", "cnmspub.db") & ";DateTimeFormat=JulianDay")
        db.Open()
        Insert(File.ReadAllText(Path.Combine(here, "schema.sql")))
        AddRows()
        ' The fixture's connection is closed before the host starts, and the page then opens its
        ' own connections to the same file.
        db.Close()
        ' This starts a new application domain rooted at Root with virtual path / and returns a
        ' proxy to the PageHost made there, which is why PageHost derives from MarshalByRefObject.
        host = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", Root), PageHost)
    End Sub

    Private Sub AddRows()
        Insert("INSERT INTO AREA VALUES (@0, 'FIR', @1)", "ZBPE", "北京情报区")
        Insert("INSERT INTO AREA VALUES (@0, 'FIR', @1)", "ZBBB", "全国")
        Insert("INSERT INTO SITE VALUES (@0, 'AERODROME', @1)", "ZBAA", "北京/首都")
        Insert("INSERT INTO SITE VALUES (@0, 'AERODROME', @1)", "ZSSS", "上海/虹桥")
        Insert("INSERT INTO AERO_FIR_LN_V VALUES ('ZBPE', @0, @1, @1, 'BEIJING')", "ZBAA", "北京/首都")
        ' Series A for all users, C for domestic ones, * for SNOWTAMs; NOF 2 is ZBBB.
        For Each access As String In {"1A ALL", "1C DOM", "1* ALL", "2A ALL"}
            ' Each access string is split by position: the first character is NOF_PK, the second
            ' the series, and from the fourth on the user group. For example, "1C DOM" gives (1,
            ' "C", "DOM").
            Insert("INSERT INTO NOF_BZNS_INFO VALUES (@0, @1, @2)", CInt(access.Substring(0, 1)), access.Substring(1, 1), access.Substring(3))
        Next
        ' A single timestamp serves all rows, so the offsets are relative to when the fixture was
        ' built, while Page reads the clock again at each call.
        Dim now As DateTime = DateTime.Now
        Notam(1, "A", "ZBAA", "A", "RWY 18L CLSD N4004E11635", now.AddDays(10), latitude:="4004", longitude:="11635", radius:="005")
        Notam(2, "A", "ZBAA", "E", "UAV ACT", Nothing, aux:="PERM")
        Notam(3, "A", "ZBAA", "A", "EXPIRED C", now.AddHours(-1))
        Notam(4, "A", "ZBAA", "A", "DELETED ONE", now.AddDays(10), deleted:="Y")
        ' Item B falls 40 days on, after the end of the 30-day window that Page asks for.
        Notam(5, "A", "ZBAA", "A", "LATER ONE", now.AddDays(50), itemB:=now.AddDays(40))
        Notam(6, "A", "ZBPE", "E", "FIR ONE", now.AddDays(10), aux:="EST")
        Notam(7, "A", "ZBBB", "E", "NATIONAL ONE", now.AddDays(10), nof:="ZBBB", itemQ:="ZBBB")
        Notam(8, "C", "ZBAA", "A", "DOMESTIC ONE", now.AddDays(10))
        Notam(9, "A", "ZBAA", "A", "MISC ONE", now.AddDays(10), purpose:="M")
        ' Shown before NOTAM 1, which is not to be taken for it.
        Notam(10, "A", "ZBAA", "A", "VFR ONE", now.AddDays(10), traffic:="V")
        Notam(11, "A", "ZBAA", "A", "CANCEL ONE", now.AddDays(10), telex:="NOTAMC")
        Notam(12, "A", "ZBAA", "A", "INVALID ONE", now.AddDays(10), valid:="N")
        Const snowtam As String = "INSERT INTO PRSSD_SNOWTAM VALUES (1, @0, @1, @2, 'RWY 18L', '47', NULL, 'SNOW', @3, 'Y', 'N')"
        ' The observation time is stored twice, as MMddHHmm text and as a date; ZBAA's is three
        ' hours old and ZSSS's two days old.
        Insert(snowtam, "0001", "ZBAA", now.AddHours(-3).ToString("MMddHHmm"), now.AddHours(-3))
        Insert(snowtam, "0002", "ZSSS", now.AddDays(-2).ToString("MMddHHmm"), now.AddDays(-2))
        ' Parameter @2, the start a day ago, fills both the seventh column and the last one. The
        ' sixth argument goes into the twelfth column: LOC on the rows domestic users see, ENG on
        ' the row international users see.
        Const svc As String = "INSERT INTO PRSSD_SVC VALUES (@0, NULL, 'ZBPE', @1, 'B', 'C', @2, @3, @4, 'Y', 'N', @5, @2)"
        Insert(svc, 10, "ZBAA", now.AddDays(-1), now.AddDays(10), "ILS RWY 18L U/S", "LOC")
        Insert(svc, 2, "ZBAA", now.AddDays(-1), now.AddDays(10), "ENGLISH SVC", "ENG")
        Insert(svc, 1, "ZBPE", now.AddDays(-1), now.AddDays(10), "FIR SVC", "LOC")
    End Sub

    ''' <summary>
    ''' The defaults give traffic IV, purpose NBO, telex NOTAMN, valid, not deleted, NOF ZBAA and Q
    ''' line ZBPE, so each row in AddRows changes only what it tests.
    ''' </summary>
    Private Sub Notam(ByVal pk As Integer, ByVal series As String, ByVal itemA As String, ByVal range As String, ByVal itemE As String, ByVal itemC As DateTime?,
                      Optional ByVal aux As String = Nothing, Optional ByVal itemB As DateTime? = Nothing, Optional ByVal nof As String = "ZBAA", Optional ByVal itemQ As String = "ZBPE",
                      Optional ByVal traffic As String = "IV", Optional ByVal purpose As String = "NBO", Optional ByVal telex As String = "NOTAMN", Optional ByVal valid As String = "Y",
                      Optional ByVal deleted As String = "N", Optional ByVal latitude As String = Nothing, Optional ByVal longitude As String = Nothing, Optional ByVal radius As String = Nothing)
        Dim b As DateTime = If(itemB, DateTime.Now.AddDays(-2))
        ' NOF_PK is 2 for NOF ZBBB and 1 otherwise, matching NOF_BZNS_INFO. The number part is pk
        ' in four digits, so pk 1 gives 0001. Items B and C go in both as yyMMddHHmm text and as
        ' dates, and a missing item C leaves both NULL.
        Insert("INSERT INTO PRSSD_NOTAM (PRSSD_NOTAM_PK, NOF_PK, NOF, NOTAM_SERIES, NOTAM_NO_PART1, NOTAM_NO_PART2, TELEX_TYPE, ITEM_Q, Q_CODE, TRAFFIC, PURPOSE, RANGE, LOWER, UPPER," &
               " LATITUDE, N_OR_S, LONGITUDE, E_OR_W, RADIUS, ITEM_A, ITEM_B, ITEM_C, ITEM_C_AUX, ITEM_E, ITEM_B_DATE, ITEM_C_DATE, IS_VALID, IS_DELETED)" &
               " VALUES (@0, @1, @2, @3, @4, '2026', @5, @6, 'QMRLC', @7, @8, @9, '000', '999', @10, 'N', @11, 'E', @12, @13, @14, @15, @16, @17, @18, @19, @20, @21)",
               pk, If(nof = "ZBBB", 2, 1), nof, series, pk.ToString("0000"), telex, itemQ, traffic, purpose, range, latitude, longitude, radius, itemA,
               b.ToString("yyMMddHHmm"), If(itemC.HasValue, itemC.Value.ToString("yyMMddHHmm"), Nothing), aux, itemE, b, itemC, valid, deleted)
    End Sub

    Private Sub Insert(ByVal sql As String, ByVal ParamArray values() As Object)
        Using command As New SqliteCommand(sql, db)
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named by position, so the first value is @0. Nothing becomes
                ' DBNull.Value, so the column is stored as NULL.
                command.Parameters.AddWithValue("@" & i, If(values(i), DBNull.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' The PIB for a query whose window runs from a day ago to 30 days on, read as GB2312.
    Public Function Page(ByVal query As String) As String
        Dim window As String = "&starttime=" & DateTime.Now.AddDays(-1).ToString("yyyyMMddHHmm") & "&endtime=" & DateTime.Now.AddDays(30).ToString("yyyyMMddHHmm")
        ' Only the three Chinese page-type words are URL-encoded; the rest of the query goes
        ' through as written, and the response bytes are decoded as GB2312.
        Return Encoding.GetEncoding("gb2312").GetString(host.Run(query.Replace("机场", HttpUtility.UrlEncode("机场")).Replace("情报区", HttpUtility.UrlEncode("情报区")).Replace("航路", HttpUtility.UrlEncode("航路")) & window))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub
End Class

' Runs inside the hosted application's domain.
Public Class PageHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Run executes in the hosted domain. ProcessRequest can return before the page has finished,
    ''' so Run waits until EndOfRequest sets Done before copying the bytes out.
    ''' </summary>
    Public Function Run(ByVal query As String) As Byte()
        Dim request As New BytesRequest(query)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne()
        Return request.Output.ToArray
    End Function
End Class

' Keeps the bytes that the page sends, and tells when the request has ended.
Public Class BytesRequest
    Inherits SimpleWorkerRequest

    Public ReadOnly Output As New MemoryStream
    Public ReadOnly Done As New ManualResetEvent(False)

    Public Sub New(ByVal query As String)
        ' The page is cnms_pib.aspx under the application root, with the query string as given.
        ' TextWriter.Null discards the base class's writer, since the bytes are captured by the
        ' override below.
        MyBase.New("cnms_pib.aspx", query, TextWriter.Null)
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
