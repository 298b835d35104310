Imports System.Web
Imports System.Web.UI
Imports System.Web.Services
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Class DL_DialysisAppoinmentHome
    Inherits System.Web.UI.Page

#Region "Page Load"

    ''' <summary>
    ''' Runs only on the first request, not on postbacks. It checks the session, binds the machine
    ''' grid and then queues client script. The schedule markup is not built here; the page gets it
    ''' later from the FillMachineSchedule web method.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim objGen As New GenFunction
            objGen.CheckSession()
            FillMachines()

            ' The two scripts are registered in this order, so the select-all checkbox click is
            ' queued ahead of the LoadView call.
            objGen.RunScript(Me, "$('#chkSelectAllMachines').click();", True)
            objGen.RunScript(Me, "LoadView();$('#ui-tooltip-0').hide();", True)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Whatever table GetMachines returns for these arguments is bound to grdMachines as it is, so
    ''' the grid columns must match that table's column names.
    ''' </summary>
    Private Sub FillMachines()
        Dim objCAC As New CssdBLL
        Dim dtEQ As New DataTable
        dtEQ = objCAC.GetMachines("D", "")
        grdMachines.DataSource = dtEQ
        grdMachines.DataBind()
    End Sub

    ''' <summary>
    ''' Because it is Shared, this web method has no page instance or controls and reads the user
    ''' from HttpContext.Current.Session. It expects the keys Date, Machines, Page and DisplayCount.
    ''' A missing key throws inside the Try, which returns the failure dictionary. It returns
    ''' Nothing when there are no schedules, and otherwise returns MainData (the slot columns) and
    ''' RightData (the summary panel).
    ''' </summary>
    <WebMethod()> _
    Public Shared Function FillMachineSchedule(ByVal paramData As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim objDiaBLL As New DialysisBLL
        Dim objGen As New GenFunction
        Dim dtSchedules As New DataTable, dtApp As New DataTable, dtAppBlock As New DataTable
        Dim sbHtml As New StringBuilder, sbRightHtml As New StringBuilder
        Dim dDate As DateTime
        Dim dt As DateTime, dtMCFrom As DateTime, dtMCTo As DateTime, dtBlkTo As DateTime, dtAppTo As DateTime
        Dim dr As DataRow()
        Dim drAppBlk As DataRow()
        Dim rtnDictionary As Dictionary(Of String, String)
        Dim intcount As Integer = 0, TMMinutes As Integer = 0, TMUnit As Integer = 0
        Dim nCurrentPage As Integer = 0, nDisplayCount As Integer = 0
        Dim SchCount As Integer = 0, EndPointer As Integer = 0
        Dim strAttributes As String = ""
        Dim Appidx As Integer = 0
        Dim sFilter As String = ""
        Dim objMnu As New MenuBLL
        Dim dtMenuData As New DataTable
        Dim sMachineCodes As String = ""
        ' This is the pixel height of one slot. An entry that spans N slots gets an inline height
        ' of slotheight * N minus a margin, for example 27 * 3 - 14 = 67px.
        Dim slotheight As Integer = 27
        ' This is how many slot durations dt moves forward on the next pass. Blocks, breaks and
        ' appointments set it to their span so the covered slots are skipped, and only a free slot
        ' sets it back to 1.
        Dim BreakSlotcount As Integer = 1
        Dim bBlocked As Boolean = False
        ' The en-GB format provider parses the "dd/MM/yyyy HH:mm" string built in the slot loop
        ' day-first, whatever the server culture is.
        Dim GBDateFormat As IFormatProvider = CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat
        Dim ival As Integer
        Dim FormatDate As String
        Dim sBlockRemarks As String
        Dim sPatientName As String
        Dim EditActions As String, intAddNewApp As Integer, intEditApp As Integer, intViewApp As Integer, intCancelApp As Integer, intPrint As Integer, intAppArrival As Integer, _
            intAppBlock As Integer, intAppUnblock As Integer, intAppCCP As Integer
        Dim blkclass As String, strLblRsn As String, IoLable As String
        Dim CheckSchstDate As DateTime

        Try
            ' An empty Date, or one that ConvertToDate reports it cannot read as dd/MM/yyyy, falls
            ' back to today.
            If paramData("Date") = "" Then
                dDate = Date.Today
            ElseIf Not objGen.ConvertToDate(paramData("Date"), dDate, "dd/MM/yyyy") Then
                dDate = Date.Today
            End If

            ' All three queries pass the same date as both the from and the to bound, so only one
            ' day is loaded. The Machines string is passed through unchanged.
            dtSchedules = objDiaBLL.GetScheduleForMachine(paramData("Machines"), dDate, dDate)
            dtApp = objDiaBLL.GetAppointmentForMachine(paramData("Machines"), dDate, dDate)
            dtAppBlock = objDiaBLL.GetAppSlotBlockingForMachine(paramData("Machines"), dDate, dDate)
            ' Each menu ID found exactly once adds its code to EditActions, a comma-terminated
            ' list sent to the client as data-rights. For example, CREATEAPP plus VIEWAPP gives
            ' "A,V,". A count of 0 or of 2 or more leaves the code out.
            dtMenuData = objMnu.GetUserMenuData(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("UserCode"), HttpContext.Current.Session("UserName"), "DL", "S", "")
            EditActions = ""
            intAddNewApp = dtMenuData.Select("[CMENU_UNIQUEID]='CREATEAPP'").Count
            If intAddNewApp = 1 Then EditActions &= "A,"
            intEditApp = dtMenuData.Select("[CMENU_UNIQUEID]='EDITAPP'").Count
            If intEditApp = 1 Then EditActions &= "E,"
            intViewApp = dtMenuData.Select("[CMENU_UNIQUEID]='VIEWAPP'").Count
            If intViewApp = 1 Then EditActions &= "V,"
            intCancelApp = dtMenuData.Select("[CMENU_UNIQUEID]='CANCELAPP'").Count
            If intCancelApp = 1 Then EditActions &= "C,"
            intPrint = dtMenuData.Select("[CMENU_UNIQUEID]='PRINTAPPSLIP'").Count
            If intPrint = 1 Then EditActions &= "P,"
            intAppArrival = dtMenuData.Select("[CMENU_UNIQUEID]='APPARRIVAL'").Count
            If intAppArrival = 1 Then EditActions &= "AR,"
            intAppCCP = dtMenuData.Select("[CMENU_UNIQUEID]='APPCCP'").Count
            If intAppCCP = 1 Then EditActions &= "CCP,"
            intAppBlock = dtMenuData.Select("[CMENU_UNIQUEID]='BLOCKAPP'").Count
            If intAppBlock = 1 Then EditActions &= "B,"
            intAppUnblock = dtMenuData.Select("[CMENU_UNIQUEID]='UNBLOCKAPP'").Count
            If intAppUnblock = 1 Then EditActions &= "U,"
            ' The rights lookup runs before this check, but a day with no schedule rows returns
            ' Nothing rather than an empty dictionary.
            If dtSchedules.Rows.Count = 0 Then
                Return Nothing
            End If

            SchCount = dtSchedules.Rows.Count
            ' Page is zero-based. With DisplayCount 7, page 0 shows schedule rows 1 to 7 and page
            ' 1 shows rows 8 to 14. A value that is not numeric throws here and ends in the catch.
            nCurrentPage = CType(paramData("Page"), Integer)
            nDisplayCount = CType(paramData("DisplayCount"), Integer)

            ' Every schedule row is visited so that its machine code can be collected for the
            ' summary, but markup is produced only for rows inside the current page window.
            For Each dv As Object In dtSchedules.Rows
                intcount = intcount + 1
                ' Worked example: Page 1 with DisplayCount 7 accepts intcount from 8 up to 14.
                If intcount >= ((nCurrentPage * nDisplayCount) + 1) And intcount < ((nCurrentPage * nDisplayCount) + 1 + nDisplayCount) Then
                    EndPointer = CType(IIf(SchCount < nDisplayCount, SchCount, nDisplayCount), Integer)
                    dt = dv("FromTime")
                    ' Each column's width is 100 divided by the smaller of SchCount and
                    ' nDisplayCount, truncated to a whole percent. Three schedules give 33%, and
                    ' ten schedules shown seven at a time give 14%.
                    sbHtml.Append("<div class='divDocOuter' style='width:" & IIf(SchCount < nDisplayCount, Int(100 / (SchCount)), Int(100 / (nDisplayCount))) & "%'>")
                    sbHtml.AppendLine("<div title='" & HttpUtility.HtmlEncode(StrConv(dv("MachineName"), VbStrConv.ProperCase)) & "' class='DoctorHead'>" & HttpUtility.HtmlEncode(StrConv(dv("MachineName"), VbStrConv.ProperCase)) & "</div>")
                    sbHtml.AppendLine("    <div class='DocDiv' id='DocDiv" & intcount & "'>")
                    ' The slot count is the schedule span in minutes divided by SlotDuation,
                    ' rounded by CInt. For example, 08:00 to 12:00 with 30-minute slots gives 240
                    ' / 30 = 8.
                    TMMinutes = CInt(DateDiff(DateInterval.Minute, CDate(dv("FromTime")), CDate(dv("ToTime"))))
                    TMUnit = CInt(TMMinutes / dv("SlotDuation"))
                    ' VB evaluates the For upper bound once, so later changes to TMUnit inside the
                    ' body (from blocks, breaks and appointments) do not change how many passes
                    ' run. The dt check below ends the loop instead.
                    For ival = 0 To TMUnit - 1
                        ' The first pass keeps FromTime. Later passes add SlotDuation *
                        ' BreakSlotcount. For example, a 90-minute appointment at 09:00 with
                        ' 30-minute slots sets the count to 3, so the next slot drawn is 10:30.
                        If Not ival = 0 Then dt = dt.AddMinutes(dv("SlotDuation") * BreakSlotcount)
                        ' Skipping multi-slot entries can move dt to or past ToTime before the
                        ' fixed pass count runs out, so the loop stops here.
                        If dt >= dv("ToTime") Then Exit For
                        ' Appidx is not reset per machine. It keeps counting across every column
                        ' on the page and is emitted as data-token.
                        Appidx = Appidx + 1
                        ' This joins the selected date with the schedule row's time of day, so the
                        ' slot bounds below fall on dDate rather than on whatever date FromTime
                        ' carries.
                        FormatDate = String.Format("{0} {1}", Format(dDate, "dd/MM/yyyy"), dt.ToString("HH:mm", CultureInfo.InvariantCulture))

                        dtMCFrom = Convert.ToDateTime(FormatDate, GBDateFormat)
                        dtMCTo = dtMCFrom.AddMinutes(dv("SlotDuation"))

                        ' The slot bounds become HHmm integers, for example 09:30-10:00 becomes
                        ' 930 and 1000. A block matches only when it starts at or before 930 and
                        ' ends at or after 1000, so the slot must lie wholly inside it. Cancelled
                        ' blocks are excluded.
                        sFilter = "[EQ_CODE]='" & dv("MachineCode").ToString & "' and "
                        sFilter &= Val(dtMCFrom.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                        sFilter &= Val(dtMCTo.ToString("HHmm", CultureInfo.InvariantCulture)) & " <= [ApBk_AppNTo] and "
                        sFilter &= "[BLOCK_CANCEL]='N'"
                        drAppBlk = dtAppBlock.Select(sFilter)

                        ' A block takes priority over a break or an appointment in the same slot,
                        ' and only the first matching block row is used.
                        If drAppBlk.Count > 0 Then
                            bBlocked = True
                            ' The block's own length sets both the skip and the drawn height. For
                            ' example, a 10:00 to 11:00 block with 30-minute slots gives TMUnit 2.
                            TMMinutes = CInt(DateDiff(DateInterval.Minute, CDate(drAppBlk(0)("EQ_BLOCKFROMTIME")), CDate(drAppBlk(0)("EQ_BLOCKTOTIME"))))
                            TMUnit = CInt(TMMinutes / dv("SlotDuation"))
                            BreakSlotcount = TMUnit
                            strLblRsn = ""
                            sBlockRemarks = drAppBlk(0)("REMARKS").ToString
                            ' strAttributes gathers the data-* attributes that the client reads
                            ' for this slot. It is emptied after the div is written and again at
                            ' the end of every pass.
                            strAttributes += " data-mode='B'"
                            strAttributes += " data-date='" & objGen.GetDateString(dDate, "dd/MM/yyyy") & "'"
                            strAttributes += " data-ecod='" & dv("MachineCode").ToString & "'"
                            strAttributes += " data-doc='" & HttpUtility.HtmlEncode(StrConv(dv("MachineName"), VbStrConv.ProperCase)) & "'"
                            strAttributes += " data-app='" & drAppBlk(0)("EQ_BLOCK_NO").ToString & "'"
                            strAttributes += (" data-slot='" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & dv("SlotDuation").ToString & "'")
                            strAttributes += " data-token='" & Appidx & "'"
                            strAttributes += " data-rights='" & EditActions & "'"
                            ' Today and any past date are marked T, and a future date is marked N.
                            If dDate <= Date.Now.Date Then
                                strAttributes &= " data-Today='T'"
                            Else
                                strAttributes &= " data-Today='N'"
                            End If
                            If TMUnit > 1 Then strAttributes += " style='height:" & (slotheight * TMUnit - 14) & "px;'"
                            blkclass = "appblock WCPer "
                            ' The block end time is joined to dDate and parsed back, then one slot
                            ' duration is added. While that moment has not yet passed, the block
                            ' gets UnBlockEvent. For example, a block ending at 11:00 with
                            ' 30-minute slots stays unblockable until 11:30.
                            If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & CType(drAppBlk(0)("EQ_BLOCKTOTIME"), Date).ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dtBlkTo) Then
                                dtBlkTo = dtBlkTo.AddMinutes(dv("SlotDuation"))
                                If dtBlkTo >= DateTime.Now Then
                                    blkclass += " UnBlockEvent"
                                End If
                            End If
                            sbHtml.AppendLine("<div id='Blk" & ival & "_" & dv("MachineCode").ToString & "' " & strAttributes & " class='" & blkclass & "'  >" & strLblRsn & "<span class='AppTime'>" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "</span> - " & HttpUtility.HtmlEncode(StrConv(sBlockRemarks, VbStrConv.ProperCase)) & " ")
                            sbHtml.AppendLine("</div>")
                            ' Multi-slot blocks push the token counter past the slots they cover,
                            ' which keeps later data-token values in step with slot positions.
                            If TMUnit > 1 Then
                                Appidx = Appidx + TMUnit
                            End If
                            strAttributes = ""
                        ElseIf dt >= dv("BreakStartTime") And dt < dv("BreakEndTime") Then
                            bBlocked = True
                            TMMinutes = CInt(DateDiff(DateInterval.Minute, CDate(dv("BreakStartTime")), CDate(dv("BreakEndTime"))))
                            TMUnit = CInt(TMMinutes / dv("SlotDuation"))
                            BreakSlotcount = TMUnit
                            ' The token counter moves past a multi-slot break before the div is
                            ' written, although the break div itself carries no token.
                            If TMUnit > 1 Then Appidx = Appidx + TMUnit
                            strAttributes = ""
                            If TMUnit > 1 Then
                                strAttributes = " style='height:" & (slotheight * TMUnit - 12) & "px;'"
                            End If
                            sbHtml.AppendLine("<div class='blue WCPer' " & strAttributes & ">" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & " - Break</div>")
                        Else
                            ' Appointments use the same containment test as blocks, checked
                            ' against dtApp, and cancelled bookings are excluded.
                            sFilter = "[EQ_CODE]='" & dv("MachineCode").ToString & "' and "
                            sFilter &= Val(dtMCFrom.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                            sFilter &= Val(dtMCTo.ToString("HHmm", CultureInfo.InvariantCulture)) & " <= [ApBk_AppNTo]  "
                            sFilter &= " and [DBC_BOOKCANCEL]='N'"
                            dr = dtApp.Select(sFilter)
                            If dr.Count > 0 Then
                                bBlocked = True
                                ' The span of the booking, from its from and to times, sets both
                                ' the skip and the height, just as for blocks.
                                TMMinutes = CInt(DateDiff(DateInterval.Minute, CDate(dr(0)("DBD_BOOKFRMTIME")), CDate(dr(0)("DBD_BOOKTOTIME"))))
                                TMUnit = CInt(TMMinutes / dv("SlotDuation"))
                                BreakSlotcount = TMUnit
                                strLblRsn = ""
                                ' strLblRsn was emptied just above, so icons from an earlier slot
                                ' never carry over. Confirmed bookings start with the confirm
                                ' icon, and the arrived and emergency icons are appended after it.
                                If dr(0)("DBC_CONFIRM") = "Y" Then
                                    strLblRsn = "<img src='../img/confirm.png' border='0'  class='Confirmed' />"
                                End If
                                sPatientName = dr(0)("DBC_PTNAME").ToString
                                strAttributes &= (" data-mode='AS'")
                                strAttributes += " data-date='" & objGen.GetDateString(dDate, "dd/MM/yyyy") & "'"
                                strAttributes += " data-ecod='" & dv("MachineCode").ToString & "'"
                                strAttributes += " data-doc='" & HttpUtility.HtmlEncode(StrConv(dv("MachineName"), VbStrConv.ProperCase)) & "'"
                                strAttributes += " data-app='" & dr(0)("DBN_SLNO").ToString & "'"
                                strAttributes += (" data-slot='" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & dv("SlotDuation").ToString & "'")
                                strAttributes += " data-token='" & Appidx & "'"
                                strAttributes &= " data-arrived='" & dr(0)("DBC_MARK") & "'"
                                strAttributes += " data-rights='" & EditActions & "'"

                                If dDate <= Date.Now.Date Then
                                    strAttributes &= " data-Today='T'"
                                Else
                                    strAttributes &= " data-Today='N'"
                                End If
                                ' This runs one visit lookup per booked slot. If it returns no
                                ' rows, Rows(0) throws and the whole call returns the failure
                                ' text.
                                Dim dtDialysisInfo As New DataTable
                                dtDialysisInfo = objDiaBLL.GetDialysisVisits(CStr(dr(0)("DV_SLNO")), "")
                                strAttributes &= " data-Dvslno='" & dr(0)("DV_SLNO") & "'"
                                strAttributes &= " data-PtNo='" & dr(0)("PT_NO") & "'"
                                strAttributes &= " data-PrReq='" & dtDialysisInfo.Rows(0)("DVC_PENDTEST") & "'"

                                ' DBC_MARK is tested for DBNull before it is compared with "Y", so
                                ' a missing mark shows neither the arrived icon nor the Arrvd
                                ' class.
                                If Not IsDBNull(dr(0)("DBC_MARK")) Then
                                    If dr(0)("DBC_MARK") = "Y" Then
                                        strLblRsn &= "<img src='../img/Arrived.png' border='0' class='Arrived' title='Patient Arrived' >"
                                    End If
                                End If
                                If dr(0)("DBC_EMERGENCYMARK") = "Y" Then
                                    strLblRsn &= "<img src='../img/emergency.png' border='0'   />"
                                End If
                                If TMUnit > 1 Then strAttributes += " style='height:" & (slotheight * TMUnit - 14) & "px;'"
                                blkclass = "AppEditSlot app WCPer "
                                ' Unlike blocks, the edit window is measured from the slot start
                                ' plus one slot duration, not from the booking end. For example, a
                                ' booking at 09:00 with 30-minute slots is editable until 09:30.
                                If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & dt.ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dtAppTo) Then
                                    dtAppTo = dtAppTo.AddMinutes(dv("SlotDuation"))
                                    If dtAppTo >= DateTime.Now Then
                                        blkclass += " EditEvent"
                                    End If
                                End If
                                If Not IsDBNull(dr(0)("DBC_MARK")) Then
                                    If dr(0)("DBC_MARK") = "Y" Then
                                        blkclass &= " Arrvd"
                                    End If
                                End If
                                IoLable = ""
                                ' When IP_NO has a value, an IP label is appended after the
                                ' patient name.
                                If Not IsDBNull(dr(0)("IP_NO")) Then IoLable = "---- <div class='IOButtonLeft'>IP</div>"
                                sbHtml.AppendLine("<div id='AppNewSlot" & ival & "_" & dv("MachineCode").ToString & "' " & strAttributes & " class='" & blkclass & "'  >" & strLblRsn & "<span class='AppTime'>" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "</span> - " & HttpUtility.HtmlEncode(StrConv(sPatientName, VbStrConv.ProperCase)) & IoLable & " ")
                                sbHtml.AppendLine("</div>")
                                If TMUnit > 1 Then
                                    Appidx = Appidx + TMUnit
                                End If
                                strAttributes = ""

                            Else
                                ' A slot with no block, break or booking renders as a free slot
                                ' carrying data-mode F.
                                bBlocked = False
                                blkclass = "AppNewSlot gray WCPer"
                                strAttributes &= " data-mode='F'"
                                strAttributes += " data-date='" & objGen.GetDateString(dDate, "dd/MM/yyyy") & "'"
                                strAttributes += " data-ecod='" & dv("MachineCode").ToString & "'"
                                strAttributes += " data-doc='" & HttpUtility.HtmlEncode(StrConv(dv("MachineName"), VbStrConv.ProperCase)) & "'"
                                strAttributes += (" data-slot='" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & dv("SlotDuation").ToString & "'")
                                strAttributes += " data-token='" & Appidx & "'"
                                strAttributes += " data-rights='" & EditActions & "'"
                                If dDate <= Date.Now.Date Then
                                    strAttributes &= " data-Today='T'"
                                Else
                                    strAttributes &= " data-Today='N'"
                                End If
                                ' Only free slots whose start time has not yet passed get
                                ' NewEvent, so past free slots show but offer no booking action.
                                If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & dt.ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, CheckSchstDate) Then
                                    If CheckSchstDate >= DateTime.Now Then blkclass += " NewEvent"
                                End If
                                sbHtml.AppendLine("<div id='AppNewSlot" & ival & "_" & dv("MachineCode").ToString & "' " & strAttributes & " class='" & blkclass & "'  >" & dt.ToString("HH:mm", CultureInfo.InvariantCulture))
                                sbHtml.AppendLine("</div>")
                                ' Resetting the count here makes the next pass move forward by a
                                ' single slot after any multi-slot entry.
                                BreakSlotcount = 1 'reset break slot
                            End If
                        End If
                        strAttributes = ""
                    Next
                    sbHtml.AppendLine("<div class='WCPer'></div>")
                    sbHtml.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
                    ' The page count is the last zero-based page index. For example, 10 schedules
                    ' at 7 per page give ceiling(10 / 7) - 1 = 1.
                    sbHtml.AppendLine("<input type='hidden' id='txtPageCount' value='" & ((Math.Ceiling(SchCount / nDisplayCount)) - 1) & "'/>")
                    sbHtml.AppendLine("<input type='hidden' id='txtCurDate' value='" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "'/>")
                    sbHtml.AppendLine(" </div>") 'div docdiv

                    sbHtml.AppendLine(" </div>")
                End If
                ' Codes are collected for every schedule row, including rows off the current page,
                ' so the summary's hidden list covers all loaded machines.
                sMachineCodes &= dv("MachineCode").ToString & ","

            Next

            ' The trailing comma is removed. The string is not empty because a day with no
            ' schedule rows has already returned.
            sMachineCodes = sMachineCodes.Remove(sMachineCodes.Length - 1)
            ' The summary is counted over the whole day's appointment table, not only the machines
            ' on the current page.
            sbRightHtml.AppendLine(FillAppSummary(dtApp, dDate, dDate, sMachineCodes))

            rtnDictionary = New Dictionary(Of String, String)
            rtnDictionary.Add("MainData", sbHtml.ToString())
            rtnDictionary.Add("RightData", sbRightHtml.ToString())

            Return rtnDictionary

        Catch ex As Exception
            ' Any failure is logged, and both keys carry the same placeholder text in place of
            ' markup.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim rtnDictionary1 As New Dictionary(Of String, String)
            rtnDictionary1.Add("MainData", "Failed To Display Data")
            rtnDictionary1.Add("RightData", "Failed To Display Data")
            Return rtnDictionary1
        End Try

    End Function

    ''' <summary>
    ''' When addScriptTag is set, the script is wrapped in a document-ready handler. The key
    ''' combines a seconds timestamp with Rnd, whose positive argument only returns the next value
    ''' in [0,1), so two scripts registered in the same second still get separate keys.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & CStr(Rnd(1500)), Script, True)
    End Sub

    ''' <summary>
    ''' This builds one column per doctor and writes the markup straight into the response. Inside a
    ''' schedule, it emits only schedule titles, blocked slots and a spacer, so unblocked times
    ''' produce no div at all.
    ''' </summary>
    Private Sub FillMachineSchedule(ByVal Hospital As String, ByVal sDate As String, ByVal sMachines As String, Optional ByVal nCurrentPage As Integer = 0, Optional ByVal nDisplayCount As Integer = 7, Optional ByVal bShowScheduledDoctors As Boolean = True)
        Dim objGen As New GenFunction
        Dim objCAC As New CssdBLL
        Dim objAppBLL As New AppointmentBLL
        Dim dtSchedules As New DataTable
        Dim dtApp As New DataTable
        Dim dt As DateTime
        Dim dtBlkTo As DateTime
        Dim dDate As DateTime
        Dim sClmVal As String = ""
        Dim lDoctors As List(Of DoctorDto) = New List(Of DoctorDto)
        Dim objDocBLL As New DoctorBLL
        Dim objAppBlockBLL As New AppBlockBLL
        Dim dtAppBlock As New DataTable
        Dim sbHtml As New StringBuilder
        Dim nRows As Integer = 0
        Dim nATime As Integer = 1
        Dim nCols As Integer = 0
        Dim nSlotHeight As Integer = 27
        Dim bSchFound As Boolean = False
        Dim lSchSTime As Long = 0
        Dim lSchETime As Long = 0
        Dim orderFilter As String = ""
        Dim nEnd As Integer = 0
        Dim objUserRights As New UserRightsDto
        Dim objUserProfileBLL As New UserProfileBLL
        Dim UserMenuAccessRight As New UserRightsDto
        Dim nPageSize As Integer
        Dim nRowPointer As Integer
        Dim nSlotTimeDuration As Integer
        Dim sAttributes As String
        Dim sClass As String
        Dim sFilter As String
        Dim drAppBlk As DataRow()
        Try
            nPageSize = nDisplayCount
            If sDate = "" Then
                dDate = Date.Today
            ElseIf Not objGen.ConvertToDate(sDate, dDate, "dd/MM/yyyy") Then
                dDate = Date.Today
            End If

            ' The Hospital argument is always replaced by the session's HoCode before any query
            ' runs.
            Hospital = Session("HoCode")
            dtSchedules = objCAC.GetScheduleForMachine(sMachines, dDate, dDate, Session("HoCode"))
            dtApp = objAppBLL.GetAppointmentAsDt(sMachines, dDate, dDate, Hospital)
            dtAppBlock = objAppBlockBLL.GetAppSlotBlockingForDoctor(Hospital, sMachines, dDate, dDate)
            ' Schedule rows are sorted by DocCode so that comparing each code with the previous
            ' one keeps one DoctorDto per doctor. Without the sort, a doctor could be added more
            ' than once.
            If bShowScheduledDoctors Then
                For Each dv As DataRow In dtSchedules.Select("", "[DocCode]")
                    Dim objDocDto As New DoctorDto
                    If Not sClmVal = dv("DocCode") Then
                        objDocDto.DoCode = dv("DocCode")
                        objDocDto.DocName = dv("DocName")
                        objDocDto.Speciality = dv("Speciality")
                        sClmVal = objDocDto.DoCode
                        lDoctors.Add(objDocDto)
                    End If
                Next
            Else
                Dim ObjDoc As New DoctorDto
                Dim objcriteria As New Criteria
                ' This turns the comma list into a quoted IN list, so "A,B" becomes "'A','B'".
                objcriteria.Add("DoCode", "IN", "'" & sMachines.Replace(",", "','") & "'", "")
                lDoctors = objDocBLL.Retrieve(objcriteria)

            End If

            nRows = lDoctors.Count
            sbHtml.Append("<div style='width:100%; overflow:auto'>")
            nCols = 0
            For Each dv As DoctorDto In lDoctors
                nCols += 1
                ' Paging works as in the web method: a zero-based page, with nPageSize columns per
                ' page.
                If nCols >= ((nCurrentPage * nPageSize) + 1) And nCols < ((nCurrentPage * nPageSize) + 1 + nPageSize) Then
                    nEnd = CType(IIf(nRows < nPageSize, nRows, nPageSize), Integer)
                    sbHtml.Append("<div class='divDocOuter' style='width:" & IIf(nRows < nPageSize, Int(100 / (nRows)), Int(100 / (nPageSize))) & "%'>")
                    sbHtml.AppendLine("<div title='Dr. " & HttpUtility.HtmlEncode(StrConv(dv.DocName.Trim & " (" & dv.Speciality.Trim, VbStrConv.ProperCase)) & ")' class='DoctorHead'>Dr. " & HttpUtility.HtmlEncode(StrConv(dv.DocName.Trim & " (" & dv.Speciality.Trim, VbStrConv.ProperCase)) & ")</div>")
                    sbHtml.AppendLine("    <div class='DocDiv' id='DocDiv" & nCols & "'>")
                    nRowPointer = 1
                    nATime = 1
                    bSchFound = False
                    ' A doctor with several schedule rows gets them stacked in one column, each
                    ' with its title and a 50px spacer.
                    For Each drc As DataRow In dtSchedules.Select("[DocCode]='" & dv.DoCode & "'")
                        bSchFound = True
                        dt = CDate(drc("fromTime"))
                        If Not IsDBNull(drc("ScheduleTitle")) Then sbHtml.AppendLine("<div class='SchTitleDiv'>" & HttpUtility.HtmlEncode(Trim(drc("ScheduleTitle"))) & "</div>")
                        ' The bound is inclusive, so a slot starting exactly at ToTime is still
                        ' checked.
                        While dt <= drc("ToTime")
                            sFilter = ""
                            nRowPointer = 1
                            nATime += 1
                            sFilter = "[AB_DoctorCode]='" & dv.DoCode & "' and "
                            ' Unlike the web method, this tests a single point: the block must
                            ' satisfy AB_AppNFrom <= HHmm <= AB_AppNTo at the slot start.
                            sFilter &= Val(dt.ToString("HHmm", CultureInfo.InvariantCulture)) & " >= [AB_AppNFrom] and "
                            sFilter &= Val(dt.ToString("HHmm", CultureInfo.InvariantCulture)) & " <= [AB_AppNTo] "
                            drAppBlk = dtAppBlock.Select(sFilter)

                            If drAppBlk.Count > 0 Then
                                nSlotTimeDuration = CInt(DateDiff(DateInterval.Minute, CDate(drAppBlk(0)("AB_AppFrom")), CDate(drAppBlk(0)("AB_AppTo"))))
                                ' A block counts its end slot too. A 10:00 to 11:00 block with
                                ' 30-minute slots gives 60 / 30 + 1 = 3, so the next check is at
                                ' 11:30.
                                nRowPointer = CInt(nSlotTimeDuration / drc("SlotDuation") + 1)
                                sAttributes = " data-date='" & drc("datestring") & "'"
                                sAttributes &= " data-doc='" & drc("DocCode") & "'"
                                sAttributes &= (" data-slot='" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "'")
                                sAttributes &= " data-Sch='" & drc("ScheduleCode") & "'"
                                sAttributes &= " data-mode='B'"
                                sAttributes &= (" data-app='" & drAppBlk(0)("APBLK_NO") & "'")
                                sAttributes &= (" id='divSlot" & dDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & dt.ToString("HHmm", CultureInfo.InvariantCulture) & nATime & nCols & "'")
                                sAttributes &= " data-token='" & nATime & "'"
                                If nRowPointer > 1 Then sAttributes &= " style='height:" & (nSlotHeight * nRowPointer - 14) & "px;'"
                                sClass = "appblock WCPer "
                                ' UnBlockEvent is added only when Delete is set on
                                ' UserMenuAccessRight and the block end plus one slot has not yet
                                ' passed.
                                If UserMenuAccessRight.Delete Then
                                    If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & CType(drAppBlk(0)("AB_AppTo"), Date).ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dtBlkTo) Then

                                        dtBlkTo = dtBlkTo.AddMinutes(drc("SlotDuation"))
                                        If dtBlkTo >= DateTime.Now Then
                                            sClass &= " UnBlockEvent"
                                        End If
                                    End If
                                End If
                                sbHtml.AppendLine("<div " & sAttributes & " class='" & sClass & "'>" & "<span class='AppTime'>" & dt.ToString("HH:mm", CultureInfo.InvariantCulture) & "</span> - " & HttpUtility.HtmlEncode(drAppBlk(0)("AB_BlockRemarks").ToString))
                                sbHtml.AppendLine("</div>")
                                If nRowPointer > 1 Then nATime = nATime + nRowPointer - 1
                                sAttributes = ""
                            End If
                            ' This ensures dt always moves forward by at least one slot, so the
                            ' While loop can end.
                            If nRowPointer = 0 Then nRowPointer = 1
                            dt = dt.AddMinutes(drc("SlotDuation") * nRowPointer)
                        End While
                        sbHtml.AppendLine("<div class='WCPer' style='height:50px;float:left;'>&nbsp;</div>")
                    Next
                    ' The No Schedule placeholder appears when the doctor has no schedule rows,
                    ' which happens only for doctors taken from the IN-list lookup.
                    If bSchFound = False Then
                        sbHtml.AppendLine("    <div class='DocDiv' style='text-align: center;background-color: rgba(235, 235, 235, 0.62); width:100%' id='Doc01Div'>")
                        sbHtml.AppendLine("No Schedule")
                        sbHtml.AppendLine("    </div>") 'div docdiv
                    End If
                    bSchFound = False
                    sbHtml.AppendLine("    </div>") 'div docdiv
                    sbHtml.AppendLine("</div>")
                End If
            Next
            ' The summary and the paging inputs follow all the columns, inside the outer scrolling
            ' div.
            sbHtml.AppendLine(FillAppSummary(dtApp, dDate, dDate, sMachines))

            sbHtml.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
            sbHtml.AppendLine("<input type='hidden' id='txtPageCount' value='" & ((Math.Ceiling(nRows / nPageSize)) - 1) & "'/>")
            sbHtml.AppendLine("<input type='hidden' id='txtCurDate' value='" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "'/>")
            sbHtml.AppendLine("</div>")
            Response.Write(sbHtml.ToString)
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed to Display Machine Schedules.")
        End Try
    End Sub

    ''' <summary>
    ''' This builds the summary panel. Appointments counts rows that are not cancelled, Total counts
    ''' all rows, New Patients counts rows without PT_NO, and Confirmed and Cancelled count by their
    ''' flags. Each count above zero becomes clickable and calls AppointmentDetails with its code
    ''' and the date range, while a zero count is plain text.
    ''' </summary>
    Private Shared Function FillAppSummary(ByVal _dtApp As DataTable, ByVal dFromdate As Date, ByVal dToDate As Date, Optional ByVal MachCode As String = "") As String
        Dim sbMsg As New Text.StringBuilder, intCount As Integer = 0, strGoto As String
        sbMsg.AppendLine("   <h1 class='AppStatus'>Appointment Summary</h1>")
        ' Example: with 5 rows, of which 1 is cancelled, Appointments shows 4, Total shows 5 and
        ' Cancelled shows 1.
        intCount = _dtApp.Select("[DBC_BOOKCANCEL]='N'").Count
        strGoto = "style='cursor:pointer;' onclick=""AppointmentDetails('APP','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""

        sbMsg.AppendLine("   <h1 class='Label'>Appointments</h1>")
        sbMsg.AppendLine("   <h1 class='Values' " & IIf(intCount > 0, strGoto, "") & " >" & intCount & "</h1>")
        intCount = _dtApp.Select().Count
        strGoto = "style='cursor:pointer;' onclick=""AppointmentDetails('TOT','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        sbMsg.AppendLine("   <h1 class='Label LGBgC'>Total</h1>")
        sbMsg.AppendLine("   <h1 class='Values' " & IIf(intCount > 0, strGoto, "") & " >" & intCount & "</h1>")

        ' A booking with no PT_NO is counted as a new patient, but only while it is not cancelled.
        intCount = _dtApp.Select("[PT_NO] is null and [DBC_BOOKCANCEL]='N'").Count
        strGoto = "style='cursor:pointer;' onclick=""AppointmentDetails('NEW','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        sbMsg.AppendLine("   <h1 class='Label'>New Patients</h1>")
        sbMsg.AppendLine("   <h1 class='Values' " & IIf(intCount > 0, strGoto, "") & " >" & intCount & "</h1>")
        intCount = _dtApp.Select("[DBC_CONFIRM]='Y' and [DBC_BOOKCANCEL]='N'").Count
        strGoto = "style='cursor:pointer;' onclick=""AppointmentDetails('CON','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        sbMsg.AppendLine("   <h1 class='Label'>Confirmed</h1>")
        sbMsg.AppendLine("   <h1 class='Values' " & IIf(intCount > 0, strGoto, "") & " >" & intCount & "</h1>")

        intCount = _dtApp.Select("[DBC_BOOKCANCEL]='Y'").Count
        strGoto = "style='cursor:pointer;' onclick=""AppointmentDetails('CAN','" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "');"""
        sbMsg.AppendLine("   <h1 class='Label'>Cancelled</h1>")
        sbMsg.AppendLine("   <h1 class='Values' " & IIf(intCount > 0, strGoto, "") & " >" & intCount & "</h1>")
        ' The machine code list is stored in a hidden input so the client can read which machines
        ' the summary covers.
        sbMsg.AppendLine(" <input type='hidden' id='txtSelectedDoctors' value='" & MachCode & "'>")
        ' Assigning to the function name sets its return value, which is returned when End
        ' Function is reached.
        FillAppSummary = sbMsg.ToString
    End Function

End Class
