Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Two dialysis machines and a scanner of hospital TH, scheduled from today for 60 days, with bookings and blocks on TestDate, 30 days on.</summary>
Public Class TestData
    Implements IDisposable
    ''' <summary>
    ''' Matches the seeded CURRENT_DATE + 30 rows and stays inside the 60-day schedules on any run.
    ''' </summary>
    Public Shared ReadOnly TestDate As String = Date.Today.AddDays(30).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

    ''' <summary>
    ''' Deletes bookings first, and through RETURNING the visits they point at; it then removes
    ''' blocks, schedules, TH machines and TH menu rights.
    ''' </summary>
    Private Const Clear As String =
        "WITH b AS (DELETE FROM bookings WHERE eq_code IN ('TD01','TD02') RETURNING dv_slno) DELETE FROM dialysis_visits WHERE dv_slno IN (SELECT dv_slno FROM b);" &
        "DELETE FROM slot_blocks WHERE eq_code IN ('TD01','TD02'); DELETE FROM machine_schedules WHERE eq_code IN ('TD01','TD02');" &
        "DELETE FROM machines WHERE ho_code = 'TH'; DELETE FROM user_menu_rights WHERE ho_code = 'TH';"

    Public Sub New()
        ' Clear runs first, so leftovers from an aborted run cannot collide. All bookings share
        ' the visit just inserted via currval. TD01's 12:00 booking and TD02's block are
        ' cancelled.
        Sql(Clear &
            "INSERT INTO machines VALUES ('TD01','TEST MACHINE ONE','D','TH'), ('TD02','TEST MACHINE TWO','D','TH'), ('TX01','TEST SCANNER','X','TH');" &
            "INSERT INTO machine_schedules (eq_code, from_date, to_date, from_time, to_time, break_start, break_end, slot_minutes) VALUES" &
            " ('TD01', CURRENT_DATE, CURRENT_DATE + 60, '08:00', '13:00', '11:00', '12:00', 30), ('TD02', CURRENT_DATE, CURRENT_DATE + 60, '09:00', '12:00', '11:00', '12:00', 60);" &
            "INSERT INTO dialysis_visits (pt_no, dvc_pendtest) VALUES ('TP1', 'Y');" &
            "INSERT INTO bookings (eq_code, dv_slno, book_date, from_time, to_time, pt_no, ip_no, dbc_ptname, dbc_confirm, dbc_mark, dbc_bookcancel) VALUES" &
            " ('TD01', currval('dialysis_visits_dv_slno_seq'), CURRENT_DATE + 30, '08:30', '09:00', 'TP1', 'IP9', 'ANN LEE', 'Y', 'Y', 'N')," &
            " ('TD01', currval('dialysis_visits_dv_slno_seq'), CURRENT_DATE + 30, '12:00', '12:30', 'TP1', NULL, 'ANN LEE', 'N', NULL, 'Y')," &
            " ('TD02', currval('dialysis_visits_dv_slno_seq'), CURRENT_DATE + 30, '09:00', '10:00', NULL, NULL, 'BOB RAY', 'N', NULL, 'N');" &
            "INSERT INTO slot_blocks (eq_code, block_date, from_time, to_time, remarks, block_cancel) VALUES" &
            " ('TD01', CURRENT_DATE + 30, '10:00', '10:30', 'PUMP SERVICE', 'N'), ('TD02', CURRENT_DATE + 30, '10:00', '11:00', 'CANCELLED BLOCK', 'Y');" &
            "INSERT INTO user_menu_rights VALUES ('TH', 'TU', 'DL', 'CREATEAPP'), ('TH', 'TU', 'DL', 'VIEWAPP'), ('TH', 'TU', 'XX', 'CANCELAPP'), ('TH', 'OTHER', 'DL', 'EDITAPP');")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes a class fixture once, after the class's last test.
        Sql(Clear)
    End Sub
End Class

''' <summary>
''' The constructor does nothing itself; taking TestData only makes xUnit build the fixture before
''' these tests.
''' </summary>
Public Class AppointmentPageTests
    Implements IClassFixture(Of TestData)

    ''' <summary>
    ''' xUnit creates an instance per test, so the cookies and session are not shared between tests.
    ''' </summary>
    Private ReadOnly Client As HttpClient = NewClient()

    Public Sub New(ByVal Data As TestData)
    End Sub

    Private Function SignedIn() As HttpClient
        SignIn(Client, "TU")
        Return Client
    End Function

    Private Shared Function Slot(ByVal Html As String, ByVal Machine As String, ByVal Time As String) As String
        ' Finds the machine's div whose data-slot starts with Time and "-", and takes the rest of
        ' that line; an empty result means no slot starts then.
        Return Regex.Match(Html, "<div id='\w+_" & Machine & "'[^>]*data-slot='" & Time & "-[^>]*>.*").Value
    End Function

    Private Shared Function Summary(ByVal Html As String) As String
        ' Pairs each Label heading with the number in the next Values heading and joins them as
        ' "Label=Number" in page order.
        Return String.Join(",", Regex.Matches(Html, "class='Label[^']*'>([^<]+)</h1>\s*<h1 class='Values'[^>]*>(\d+)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value))
    End Function

    <Fact>
    Public Sub OpeningThePage_WithoutSession_SignsInThenListsDialysisMachines()
        Dim first As HttpResponseMessage = Client.GetAsync(PagePath).Result
        ' The redirect is followed, so the final URI is the sign-in stub carrying the encoded page
        ' path.
        Assert.Equal(("/stubs/Login.aspx?ReturnUrl=" & Uri.EscapeDataString(PagePath)).ToLower, first.RequestMessage.RequestUri.PathAndQuery.ToLower)

        Dim page As String = SignIn(Client, "TU").Content.ReadAsStringAsync().Result
        Assert.Contains("value='TD01'", page)
        Assert.Contains("TEST MACHINE TWO", page)
        ' TX01 is of type X, so only type D machines are listed.
        Assert.DoesNotContain("TX01", page)
        Assert.Contains("$('#chkSelectAllMachines').click();", page)
        Assert.Contains("LoadView();", page)
    End Sub

    <Fact>
    Public Sub Schedule_ShowsFreeBookedBlockedAndBreakSlots_UserRights_AndSummary()
        Dim answer As Dictionary(Of String, Object) = Schedule(SignedIn(), TestData.TestDate, "TD01,TD02")
        Dim html As String = answer("MainData")

        Assert.Contains("class='AppNewSlot gray WCPer NewEvent'  >08:00", Slot(html, "TD01", "08:00"))
        ' This booking has dbc_confirm, dbc_mark and dvc_pendtest all 'Y' plus an ip_no, which the
        ' next assertions check against the icons, PrReq and the IP badge.
        Dim booked As String = Slot(html, "TD01", "08:30")
        Assert.Contains("data-mode='AS'", booked)
        Assert.Contains("confirm.png", booked)
        Assert.Contains("Arrived.png", booked)
        Assert.Contains("data-PrReq='Y'", booked)
        Assert.Contains("</span> - Ann Lee---- <div class='IOButtonLeft'>IP</div>", booked)
        Assert.Contains("class='appblock WCPer  UnBlockEvent'  ><span class='AppTime'>10:00</span> - Pump Service", Slot(html, "TD01", "10:00"))
        Assert.Contains("<div class='blue WCPer'  style='height:42px;'>11:00 - Break</div>", html)
        ' TU holds CREATEAPP and VIEWAPP in module DL. Its CANCELAPP is in XX and EDITAPP belongs
        ' to OTHER, so two rights are expected.
        Assert.Contains("data-rights='A,V,'", booked)
        ' Total 3 counts all seeded bookings, Cancelled 1 is TD01's 12:00 and Confirmed 1 is the
        ' 08:30. Appointments 2 is three minus the cancelled one.
        Assert.Equal("Appointments=2,Total=3,New Patients=1,Confirmed=1,Cancelled=1", Summary(answer("RightData")))
    End Sub

    <Fact>
    Public Sub Schedule_CancelledBookingsAndBlocks_LeaveTheSlotFree_AndBookingsSpanTheirSlots()
        Dim html As String = Schedule(SignedIn(), TestData.TestDate, "TD01,TD02")("MainData")
        ' TD01's cancelled 12:00 booking and TD02's cancelled 10:00 block leave those slots free.
        Assert.Contains("data-mode='F'", Slot(html, "TD01", "12:00"))
        Assert.Contains("data-mode='F'", Slot(html, "TD02", "10:00"))
        Assert.Contains("- Bob Ray", Slot(html, "TD02", "09:00"))
        ' TD01's 30-minute slots start at 08:00, 08:30 and 09:00, so none starts at 08:45. The
        ' 08:30 booking ends at 09:00, leaving that slot free.
        Assert.Equal("", Slot(html, "TD01", "08:45"))
        Assert.Contains("data-mode='F'", Slot(html, "TD01", "09:00"))
    End Sub

    <Fact>
    Public Sub Schedule_PageAndDisplayCount_SelectTheMachineColumns()
        ' With one machine per page, page 1 shows only the second machine, at full width.
        Dim html As String = Schedule(SignedIn(), TestData.TestDate, "TD01,TD02", "1", "1")("MainData")
        Assert.Contains("class='DoctorHead'>Test Machine Two</div>", html)
        Assert.DoesNotContain("TD01", html)
        Assert.Contains("<div class='divDocOuter' style='width:100%'>", html)
        Assert.Contains("id='txtCurPage' value='1'", html)
        Assert.Contains("id='txtPageCount' value='1'", html)
    End Sub

    <Fact>
    Public Sub Schedule_EmptyOrUnreadableDate_MeansToday()
        Dim today As String = "id='txtCurDate' value='" & Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"
        Assert.Contains(today, Schedule(SignedIn(), "", "TD01")("MainData"))
        ' The impossible 31 February falls back to today, like the empty date; this call reuses
        ' the signed-in client.
        Assert.Contains(today, Schedule(Client, "31/02/2030", "TD01")("MainData"))
    End Sub

    <Fact>
    Public Sub Schedule_DateWithNoSchedule_AnswersNull()
        ' Ninety days on is past both 60-day schedules, so the method answers null.
        Assert.Null(Schedule(SignedIn(), Date.Today.AddDays(90).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), "TD01,TD02"))
    End Sub

    <Fact>
    Public Sub Schedule_UnreadablePage_AnswersFailure_AndLogsIt()
        Dim logFile As String = Path.Combine(Root, "App_Data", "ErrorLog.txt")
        Dim before As Integer = If(File.Exists(logFile), File.ReadAllLines(logFile).Length, 0)
        ' A Page of "next" is not a number; both panes get the failure text, and the first new log
        ' line names the method.
        Dim answer As Dictionary(Of String, Object) = Schedule(SignedIn(), TestData.TestDate, "TD01", "next")
        Assert.Equal("Failed To Display Data", answer("MainData"))
        Assert.Equal("Failed To Display Data", answer("RightData"))
        Dim added As String() = File.ReadAllLines(logFile).Skip(before).ToArray
        Assert.Contains("Method : FillMachineSchedule", added(0))
    End Sub
End Class
