' Runs the device handling around one programming cycle: it chooses the sockets for a run, waits
' for chips to be seated, turns hardware overcurrent and voltage flags into per-socket errors,
' closes the run with results, LEDs, beeps and a summary, and then waits for the chips to be
' removed. Sockets are kept as bit masks in the shared mRep record, with bit i standing for socket
' i+1. Md holds sockets still passing, MdStart holds those started, and MdNc holds those disabled;
' failing sockets are cleared from Md as errors appear. Results are published through Report and
' the Report helpers after mRep.Oper and related fields are set, so those fields must be assigned
' before the call that publishes them. Hardware access goes through clsDll, and the mCancel and
' mOk flags let other code stop or skip the waiting loops.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading
Imports UP2013Module.ModuleFunction

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Turns the hardware fault flags into error reports and removes each faulty socket from
    ''' mRep.Md. mdover has one overcurrent bit per socket. over(1), over(2) and over(3) hold the
    ''' VCC, VCCQ and VPP flags, with overvoltage in the high nibble and undervoltage in the low
    ''' nibble, one bit per socket. over(4) holds flags for the master socket and the common rails,
    ''' so over needs at least five elements. Sockets already absent from mRep.Md are skipped, so a
    ''' socket removed for overcurrent gets no voltage reports.
    ''' </summary>
    Public Sub DisplayOver(mdover As Integer, over() As Byte)
        '判断过流
        Dim i As Integer, m As Integer
        mRep.Info = ""
        For i = 0 To mDev.Md - 1
            ' Bit mask for socket i+1; the power result is converted to Integer under Option
            ' Strict Off. Example: i = 3 gives m = 8.
            m = 2 ^ i
            If (mRep.Md And m) = 0 Then Continue For
            If (mdover And m) > 0 Then
                ReportError(i, "供电过流", Lang("适配器#", "Socket #") + (i + 1).ToString + ": " + Lang("供电过流!", "Current overload."))
                ' Masking with 255 - m clears this socket, and it also drops any bit of Md above
                ' bit 7.
                mRep.Md = mRep.Md And (255 - m)
            End If
        Next

        ' Only the first mDev.Md \ 2 sockets are checked here, because each nibble of over(1..3)
        ' holds four bits; with eight sockets, i runs from 0 to 3. Example: over(1) = &H21 gives
        ' (over(1) >> 4) = 2, so bit 1 reports that VCC2 is too high, and the low nibble 1 reports
        ' that VCC1 is too low.
        For i = 0 To mDev.Md \ 2 - 1
            m = 2 ^ i
            If (mRep.Md And m) = 0 Then Continue For
            '判断VccVcIp过压
            If ((over(1) >> 4) And m) > 0 Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VCC" + (i + 1).ToString + "电压太高")
            '判断VccVcIp欠压
            If ((over(1) And m) > 0) Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VCC" + (i + 1).ToString + "电压太低")

            '判断VccqVcIp过压
            If ((over(2) >> 4) And m) > 0 Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VCCQ" + (i + 1).ToString + "电压太高")
            '判断VccqVcIp欠压
            If ((over(2) And m) > 0) Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VCCQ" + (i + 1).ToString + "电压太低")

            '判断VppVcIp过压
            If ((over(3) >> 4) And m) > 0 Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VPP" + (i + 1).ToString + "电压太高")
            '判断VppVcIp欠压
            If ((over(3) And m) > 0) Then mRep.Md = mRep.Md And (255 - m) : ReportError(i, "", "VPP" + (i + 1).ToString + "电压太低")
        Next

        ' over(4) flags are not tied to a socket bit, so they are reported without changing
        ' mRep.Md. Value 1 is the master socket overcurrent, 4 and 8 are VCCE low and high, 16 and
        ' 32 are VCCQE low and high, and 64 and 128 are VCCIO low and high.
        If (over(4) And 1) > 0 Then ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
        If (over(4) And 4) > 0 Then ReportError("", Lang("VCCE电压太低", "VCCE voltage is too low."))
        If (over(4) And 8) > 0 Then ReportError("", Lang("VCCE电压太高", "VCCE voltage is too high."))

        If (over(4) And 16) > 0 Then ReportError("", Lang("VCCQE电压太低", "VCCQE voltage is too low."))
        If (over(4) And 32) > 0 Then ReportError("", Lang("VCCQE电压太高", "VCCQE voltage is too high."))

        If (over(4) And 64) > 0 Then ReportError("", Lang("VCCIP电压太低", "VCCIO voltage is too low."))
        If (over(4) And 128) > 0 Then ReportError("", Lang("VCCIO电压太高", "VCCIO voltage is too high."))

    End Sub
    ''' <summary>
    ''' Overcurrent-only variant. Each set bit of mdover below mDev.Md removes that active socket
    ''' from mRep.Md and reports it. Bit value 256 reports the master socket without changing the
    ''' mask.
    ''' </summary>
    Public Sub DisplayOver(mdover As Integer)
        '判断过流
        Dim i As Integer, m As Integer
        mRep.Info = ""
        For i = 0 To mDev.Md - 1
            m = 2 ^ i
            If (mRep.Md And m) = 0 Then Continue For
            If (mdover And m) > 0 Then
                mRep.Md = mRep.Md And (255 - m)
                ReportError(i, "供电过流", Lang("供电过流(ECO02)!", "Current overload."))
            End If
        Next

        If (mdover And 256) > 0 Then ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
    End Sub
    ''' <summary>
    ''' Builds the per-socket status suffix for the summary line, for example " (#1=OK, #2=NT)".
    ''' Each started socket gets DS if disabled, NT if TouchOk lacks its bit, and otherwise OK or NG
    ''' from Res(i). The prefix re is added when the socket's RunByRetry bit is set. Res must
    ''' already hold the final results; StopProgram sets them before calling this.
    ''' </summary>
    Public Function CalcAdStatus() As String
        Dim i, m, c1, c2 As Integer

        Dim tip As String
        tip = " ("
        ' MdStart = 256 means only the master socket (bit 8, shown as #9) was started, so the scan
        ' covers that single bit; otherwise sockets #1 to #8 are scanned.
        If mRep.MdStart = 256 Then
            c1 = 8 : c2 = 8
        Else
            c1 = 0 : c2 = 7
        End If

        For i = c1 To c2
            m = 2 ^ i
            If (mRep.MdStart And m) = 0 Then Continue For
            tip += "#" & (i + 1).ToString & "="
            If (mRep.MdNc And m) > 0 Then
                tip += "DS"
            ElseIf (mRep.TouchOk And m) = 0 Then
                tip += "NT"
            Else
                If (mRep.RunByRetry And m) > 0 Then
                    If mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk Then
                        tip += "reOK"
                    Else
                        tip += "reNG"
                    End If
                Else
                    If mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk Then
                        tip += "OK"
                    Else
                        tip += "NG"
                    End If
                End If
            End If
            tip += ", "
        Next
        ' Removes the trailing ", " and closes the bracket. Example: MdStart = 3, TouchOk = 3,
        ' RunByRetry = 0, Res(0) = gOk and Res(1) not gOk give " (#1=OK, #2=NG, ", which becomes "
        ' (#1=OK, #2=NG)". With no started socket the text stays " (" (length 2) and is returned
        ' as it is.
        If tip.Length > 2 Then
            tip = Mid(tip, 1, tip.Length - 2) + ")"
        End If
        Return tip
    End Function

    ''' <summary>
    ''' Keeps a per-socket count of consecutive failed runs in mErrorMassCont. A started, enabled
    ''' socket still in mRep.Md resets its count to zero; any other started, enabled socket adds
    ''' one. Disabled or unstarted sockets keep their count. From five failures on, every call
    ''' reports the socket, but the modal message box appears only when a count is a multiple of
    ''' five, so the operator is interrupted at 5, 10, 15 and so on.
    ''' </summary>
    Private Sub ErrorByMassCont()
        Dim i As Integer, m As Integer
        For i = 0 To 7

            m = CInt(2 ^ i)
            If (mRep.MdStart And m) = 0 Then Continue For
            If (mRep.MdNc And m) > 0 Then Continue For
            If (mRep.Md And m) > 0 Then
                mErrorMassCont(i) = 0
            Else
                mErrorMassCont(i) += 1
            End If

        Next

        Dim flagMassContBeep As Boolean = False
        Dim tipMassCont As String = ""
        For i = 0 To 7

            If mErrorMassCont(i) >= 5 Then

                tipMassCont += "#" & (i + 1).ToString & "=" & mErrorMassCont(i).ToString
                ' Example: a count of 7 adds "#3=7," for socket 3, while a count of 10 adds
                ' "#3=10*," and sets the beep flag.
                If mErrorMassCont(i) Mod 5 = 0 Then
                    flagMassContBeep = True
                    tipMassCont += "*"
                End If
                tipMassCont += ","
            End If
        Next
        If tipMassCont <> "" Then
            ' Left strips the final comma before the list is placed in the message.
            tipMassCont = "连续操作失败超过次数(EOT05)！适配器 " & Left(tipMassCont, tipMassCont.Length - 1) & "，请检查\禁用\更换适配器或芯片..."

            ReportError("", tipMassCont)
            If flagMassContBeep Then
                ' MsgBox blocks the calling thread until the operator dismisses it.
                MsgBox(Lang("编程器主机", "Programmer ") + (mRep.AppId + 1).ToString + " " + tipMassCont,
                       MsgBoxStyle.Exclamation, " 警告：编程器主机" + (mRep.AppId + 1).ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Publishes up to three extra result sets, for the CID, OTP and blank checks, each from its
    ''' own failure mask. Every enabled socket gets gError when its bit is set and gOk otherwise,
    ''' then Report runs under an Oper naming the check. Disabled sockets keep their Res. A check
    ''' whose mask is zero is not reported. Res is saved first and restored at the end, so these
    ''' reports leave the run's own results unchanged.
    ''' </summary>
    Private Sub ErrorByCidOptBlank()
        Dim resSave(7) As UP2013Module.ModuleDLL.gRes
        Dim i As Integer, m As Integer

        '保存结果
        For i = 0 To 7
            resSave(i) = mRep.Res(i)
        Next
        If mMdErrorByCid > 0 Then
            For i = 0 To 7
                m = 2 ^ i
                If (mRep.MdNc And m) > 0 Then Continue For

                If ((mMdErrorByCid) And m) > 0 Then
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gError
                Else
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk
                End If
            Next
            mRep.Oper = "ErrorByCid"
            Report()
        End If

        If mMdErrorByOtp > 0 Then
            For i = 0 To 7
                m = 2 ^ i
                If (mRep.MdNc And m) > 0 Then Continue For
                If ((mMdErrorByOtp) And m) > 0 Then
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gError
                Else
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk
                End If
            Next
            mRep.Oper = "ErrorByOtp"
            Report()
        End If

        If mMdErrorByBlank > 0 Then
            For i = 0 To 7
                m = 2 ^ i
                If (mRep.MdNc And m) > 0 Then Continue For
                If ((mMdErrorByBlank) And m) > 0 Then
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gError
                Else
                    mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk
                End If
            Next
            mRep.Oper = "ErrorByBlank"
            Report()
        End If

        '恢复结果
        For i = 0 To 7
            mRep.Res(i) = resSave(i)
        Next
    End Sub
    ''' <summary>
    ''' Closes a run. ok = False marks every socket as failed. A communication error or a cancel is
    ''' reported in red or orange, power is switched off, and False is returned. Otherwise the LEDs,
    ''' beeper and Res show pass or fail per socket, a summary with the elapsed time is published,
    ''' power is switched off, and True is returned whether or not any socket passed.
    ''' </summary>
    Public Function StopProgram(ok As Boolean) As Boolean


        mRep.Oper = "StopProgram"
        If ok = False Then
            mRep.Md = 0
        End If

        ' Communication errors are tested before cancel, so a cancelled run that also lost
        ' communication is shown as a communication error.
        If mRep.CommError Then '通讯错误
            mRep.Md = 0
            ResAll(UP2013Module.ModuleDLL.gRes.gNone)
            mRep.Color = UP2013Module.ModuleDLL.gColor.Red
            Report()

            ok = False
            clsDll.PowerOff()
            ' RunByRetry is cleared on each exit path, including the normal one further down.
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            Return ok

        ElseIf mCancel Then
            mRep.Md = 0
            For k As Integer = 0 To 7
                mRep.Tip(k) = "用户取消"
            Next
            mRep.TipAll = "用户取消"
            mRep.ProgText = mRep.TipAll
            mRep.Info = "用户取消   (" & Now.ToString & ")"
            mRep.Log = "编程器主机" + (mRep.AppId + 1).ToString + " " + mRep.Info
            ResAll(UP2013Module.ModuleDLL.gRes.gNone)
            mRep.Color = UP2013Module.ModuleDLL.gColor.Orange
            Report()

            ok = False
            clsDll.PowerOff()
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            Return ok
        End If
        Dim i As Integer, m As Integer

        'LED显示
        clsDll.LedOn(mRep.Md, (mRep.MdStart And (255 - mRep.Md)), 2)

        ' The LED call above passes the passing sockets and the started-but-failed sockets as two
        ' separate masks. With beeping enabled, a run with no passing socket sounds both the host
        ' beep and the programmer's error beep.
        If (mOpt.Beep) Then
            If mRep.Md = 0 Then
                Beep()
                clsDll.BeepError()
            Else
                clsDll.BeepGood()
            End If

        End If

        '赋值
        For i = 0 To mDev.Md - 1
            ' Res is filled here, before the summary, because CalcAdStatus reads it. Disabled
            ' sockets become gCancel, started sockets still in Md become gOk, and all others
            ' become gError.
            m = 2 ^ i
            '-------不接触-------
            If (mRep.MdNc And m) > 0 Then
                mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gCancel

            ElseIf (mRep.Md And mRep.MdStart And m) > 0 Then
                mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOk
            Else
                mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gError

            End If
        Next
        mRep.Oper = "StopProgram"
        Report()

        Dim s As String = ""
        ' Maps the operation that started the run to a verb. An operation not listed leaves s
        ' empty, so only the done or failed suffix is shown.
        Select Case mRep.OperByUpMain
            Case "MassProgram", "AutoProgram"
                s = "烧录"
            Case "CheckId" : s = "检查"
            Case "ReadFlash" : s = "读取"
            Case "EraseFlash" : s = "擦除"
            Case "BlankFlash" : s = "查空"
            Case "ProgramFlash" : s = "编程"
            Case "VerifyFlash" : s = "校验"
        End Select
        If (mRep.Md > 0) Then
            s += "完成"
        Else
            s += "失败"
        End If
        mRep.TipAll = s
        mRep.ProgText = mRep.TipAll

        ' TotalTimes is subtracted from the current tick count, so the difference in milliseconds
        ' divided by 1000 gives seconds. Example: 12340 ms shows as 12.34s.
        mRep.Times = (My.Computer.Clock.TickCount - mRep.TotalTimes) / 1000
        mRep.Info = s & CalcAdStatus() & ", 总耗时 " & Format(mRep.Times, "#0.00") & "s   (" + Now.ToString + ")"
        If mRep.MassMode = True Then mRep.Log = "编程器主机" + (mRep.AppId + 1).ToString + " " + mRep.Info
        ' Green is set for both outcomes; the text carries pass or fail. Prog is set to 100 only
        ' when some socket passed, since a nonzero Md reads as True.
        mRep.Color = UP2013Module.ModuleDLL.gColor.Green
        If mRep.Md Then mRep.Prog = 100
        mRep.Oper = "DisplayInfo"
        Report()
        If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0

        '断电
        clsDll.PowerOff()
        clsDll.CheckForUnTouch(0)
        Return True
    End Function

    ''' <summary>
    ''' Powers the sockets through PowerOn. On failure every socket is dropped from Md and a contact
    ''' error is reported.
    ''' </summary>
    Public Function CheckTouchLast(power As Boolean) As Boolean
        If PowerOn(power) = False Then
            mRep.Md = 0
            ReportError("检查错误", "检查器件接触错误(ETL04)")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Calls clsDll.CheckForTouch up to four times, 100 ms apart, until it returns gOk with a
    ''' nonzero smd. A zero smd after the call counts as a failed try.
    ''' </summary>
    Public Function CheckForTouchSub(ByVal smd As Integer) As Boolean
        Dim res As UP2013Module.ModuleDLL.gRes
        Dim j As Integer

        mRep.Oper = "CheckAd"

        For j = 0 To 3
            res = clsDll.CheckForTouch(0, smd)
            If res <> UP2013Module.ModuleDLL.gRes.gOk Then
                System.Threading.Thread.Sleep(100)
                Continue For
            End If
            If smd = 0 Then
                System.Threading.Thread.Sleep(100)
                Continue For
            End If
            Exit For

        Next

        ' j exceeds 3 only when all four tries ran without Exit For. In mass mode the error is
        ' reported under Oper ErrorByAdapter, mErrorByAdapter is set, and Oper goes back to
        ' Programming. Otherwise the operator is asked to reselect the device or change the
        ' adapter.
        If j > 3 Then
            'ERROR 
            If mRep.MassMode Then
                mRep.Oper = "ErrorByAdapter"
                ReportError(Lang("操作终止", "Operation terminated"), Lang("检测到适配器错误", "Adaptor error.") & "(ECF01), " + Lang("将禁用编程器...", "will disable the socket..."))
                mRep.Oper = "Programming"
                mErrorByAdapter = True
            Else
                ReportError(Lang("检测错误", "Detect error"), Lang("检测到适配器错误", "Adaptor error.") & "(ECF02), " + Lang("请重新选择器件型号或者更换有效适配器...", "please reselect device or change valid adapter..."))
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Waits until the devices are seated and sets touchok to the touched-socket mask. Manual mode
    ''' returns at once if every socket in Md stays touched for 500 ms; if any socket is missing, it
    ''' falls into the polling loop below. Mass mode with automatic start waits for a start, retry
    ''' or verify mask from the peripheral equipment instead. Other cases poll the contacts,
    ''' updating Res and LEDs, until every requested socket has been touched for a second, the wait
    ''' limit passes with some touched, or mOk is set. Returns False on cancel or error.
    ''' </summary>
    Public Function CheckTouch(ByRef touchok As Integer, ByVal checkTouchMaster As Boolean) As Boolean
        Dim res As UP2013Module.ModuleDLL.gRes

        Dim msgStr As String = CalcAdNo(mRep.Md)
        ReportStart(Lang("检查接触", "Detect connection"), Lang("检查接触, 正在等待器件放入", "Detect connection, wait for device insertion") + msgStr + "…")
        mRep.Oper = "CheckTouch"

        Dim tickcountCheck As Integer = My.Computer.Clock.TickCount '检测器件接触

        Dim touchlast As Integer
        Dim timeStart As Integer
        Dim str As String = ""
        ' md keeps the socket mask at entry; the tests below compare touchok with it even after
        ' mRep.Md has been narrowed.
        Dim md As Integer = mRep.Md
        Try
            If Not mRep.MassMode Then
                'EP2013 手动作
                Do
                    '检查接触
                    res = clsDll.CheckTouch(str, touchok, Nothing)

                    If isCancel(res, "ECM005") Then
                        Return False
                    End If
                    If res <> UP2013Module.ModuleDLL.gRes.gOk Then
                        mRep.Md = 0
                        ResAll(UP2013Module.ModuleDLL.gRes.gTouchError)
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETC01)")
                        Return False
                    End If
                    ' A requested socket is missing, so the quick check ends. Control then reaches
                    ' the polling loop, because the auto-start branch is skipped outside mass
                    ' mode.
                    If (touchok And md) <> md Then
                        mRep.Oper = "ShowTouch"
                        mRep.TipAll = Lang("检查接触", "Detect connection")
                        mRep.ProgText = mRep.TipAll
                        Report()
                        mRep.Oper = "CheckTouch"
                        Exit Do
                    End If

                    ' All requested sockets have stayed touched for more than 500 ms since entry.
                    ' ResAllByMd sets gOkTouch for the success report, and afterwards every Res is
                    ' set to gTouchError before returning.
                    If (My.Computer.Clock.TickCount - tickcountCheck > 500) Then

                        mRep.Md = touchok And (mRep.Md)

                        ResAllByMd(UP2013Module.ModuleDLL.gRes.gOkTouch)
                        ReportSuccess("", Lang("检查完成, 器件接触良好 ", "Detect connection finished, deivces are connected. ") + msgStr)

                        ResAll(UP2013Module.ModuleDLL.gRes.gTouchError)
                        Return True
                    End If
                Loop
            End If

            If mOpt.StartByAuto And mRep.MassMode = True Then
                ' Polls every 300 ms until the peripheral equipment supplies a start, retry or
                ' verify mask. A cancel clears all four request fields so none is left set.
                Do While (mRep.StartByAuto = 0 And mRep.RetryByAuto = 0 And mRep.VerifyByAuto = 0)
                    ReportAlarm(Lang("自动机通知启动烧录(", "Notifyed by peripheral equipment to start program (") & Hex(mRep.StartByAuto) & "/" & Hex(mRep.RetryByAuto) & "/" & Hex(mRep.VerifyByAuto) & ")...")
                    If mCancel Then
                        mRep.StartByAuto = 0 : mRep.RetryByAuto = 0 : mRep.VerifyByAuto = 0 : mRep.StopByAuto = False
                        Return False
                    End If
                    Thread.Sleep(300)
                Loop

                '检查接触
                res = clsDll.CheckTouch(str, touchok, Nothing)

                If isCancel(res, "ECM006") Then
                    If mCancel = False Then
                        mRep.Md = 0
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETC02)")
                    End If
                    Return False
                End If
                If res <> UP2013Module.ModuleDLL.gRes.gOk Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETC03)")
                    Return False
                End If
                ' The request masks are copied to the RunBy fields and then cleared, so the next
                ' run waits for a new request.
                mRep.RunByStart = mRep.StartByAuto
                mRep.RunByRetry = mRep.RetryByAuto
                mRep.RunByVerify = mRep.VerifyByAuto

                mRep.StartByAuto = 0 : mRep.RetryByAuto = 0 : mRep.VerifyByAuto = 0 : mRep.StopByAuto = False
                Dim mdNc = 0

                ' A start mask narrows the run to the requested sockets. Example: Md = &HFF and
                ' RunByStart = &H0F give mdNc = &HF0, Md = &H0F and MdStart = &H0F.
                If mRep.RunByStart > 0 Then
                    mdNc = mRep.Md Xor mRep.RunByStart
                    mRep.Md = mRep.Md And mRep.RunByStart
                    mRep.MdStart = mRep.Md
                End If
                For i As Integer = 0 To mDev.Md - 1
                    If (mRep.MdNc And 2 ^ i) Then
                        mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gCancel
                    Else
                        ' Sockets in mdNc are shown as gOkTouch even when not touched; in this
                        ' path touchok does not narrow Md.
                        If ((touchok And CInt(2 ^ i)) > 0 Or (mdNc And CInt(2 ^ i)) > 0) Then
                            mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOkTouch
                        Else
                            mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gNoTouch
                        End If
                    End If
                Next i
                mRep.Oper = "CheckTouch"
                mRep.Ts = ""
                Report()
                clsDll.LedOff(1)

                Return True

            End If

            If mRep.MassMode And mOpt.StartByWait Then
                ReportAlarm(Lang("正在读取器件接触，按【量产模式自动忽略接触不良，等待时间", "Reading device connection. By [Ignore poor connection in mass production], wait time ") & mOpt.StartByWaitTimes.ToString & Lang("秒】...", " second], ..."))
            End If

            ' Lights the sockets that are enabled but not yet touched; the same mask is recomputed
            ' whenever touchok changes.
            clsDll.LedOn(0, (255 - touchok) And (255 - mRep.MdNc), 2)

            ' mOk is cleared before waiting, so only a request made during this wait ends it
            ' early.
            mOk = False
            timeStart = My.Computer.Clock.TickCount

            ' Reminder interval in milliseconds (100 s), used while some but not all devices are
            ' seated outside the wait-limit mode.
            Dim timediv As Integer = 100 * 1000
            Do

                If mOk Then
                    ReportAlarm(Lang("用户操作忽略接触不良，继续下一步操作...", "Operation by user is to ignore poor connection, step to next operation..."))
                    mOk = False
                    Exit Do
                End If

                res = clsDll.CheckTouch(str, touchok, Nothing)

                If isCancel(res, "ECM007") Then
                    If mCancel = False Then
                        mRep.Md = 0
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETC04)")
                    End If
                    Return False
                End If
                If res <> UP2013Module.ModuleDLL.gRes.gOk Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETC05)")
                    Return False
                End If


                ' Res and LEDs are refreshed only when the touch mask changes, while the report
                ' below runs every round.
                If touchok <> touchlast Then
                    touchlast = touchok
                    For i As Integer = 0 To mDev.Md - 1
                        If (mRep.MdNc And 2 ^ i) Then
                            mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gCancel
                        Else
                            If touchok And 2 ^ i Then
                                mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gOkTouch
                            Else
                                mRep.Res(i) = UP2013Module.ModuleDLL.gRes.gNoTouch
                            End If
                        End If
                    Next i
                    clsDll.LedOn(0, (255 - touchok) And (255 - mRep.MdNc), 2)
                End If

                mRep.Oper = "CheckTouch"
                mRep.Ts = str
                Report()

                ' Completion needs every socket of md touched and more than one second since
                ' timeStart. Outside the wait-limit mode, timeStart is reset while no enabled
                ' socket is touched, so that second is measured from the last round with no device
                ' present.
                If (touchok And md) = md Then
                    If My.Computer.Clock.TickCount - timeStart > 1000 Then
                        mRep.Oper = "CheckTouch"
                        mRep.Ts = Mid(str, 1, 36) & "FFFF"
                        mRep.Md = touchok And (mRep.Md)
                        Report()
                        Exit Do
                    End If

                Else
                    ' In mass mode with the wait limit, once at least one requested socket is
                    ' touched, the loop ends StartByWaitTimes seconds after timeStart and proceeds
                    ' with the sockets present. With none touched it keeps waiting. Md is not
                    ' narrowed on this exit.
                    If mRep.MassMode And mOpt.StartByWait Then
                        If (touchok And md) <> 0 Then
                            If My.Computer.Clock.TickCount - timeStart > mOpt.StartByWaitTimes * 1000 Then
                                '量产24小时测试
                                ReportAlarm(Lang("量产模式自动忽略接触不良(", "By [Ignore poor connection in mass production], ignore poor connection ") & Hex(touchok) & Lang(")，已等待超时", "), wate time is out by ") & mOpt.StartByWaitTimes.ToString & Lang("秒", " Second"))
                                Exit Do
                            End If

                        End If
                    Else
                        ' With no enabled socket touched, the timer restarts. Otherwise a reminder
                        ' is raised every 100 s and the timer restarts, so the loop waits until
                        ' completion, cancel or mOk.
                        If (touchok And (255 - mRep.MdNc)) = 0 Then
                            timeStart = My.Computer.Clock.TickCount
                        Else
                            If (My.Computer.Clock.TickCount - timeStart > timediv) Then
                                ReportAlarmMass(Lang("编程器主机", "Programmer ") + (mRep.AppId + 1).ToString + Lang(" 仍未放好全部芯片", " still did not put all device") + "(" + Hex(touchok) + Lang("！已超时100s，重新计时...", "!! Timeout by 100s, restart time...."))
                                timeStart = My.Computer.Clock.TickCount
                            End If
                        End If
                    End If

                End If
            Loop
            mRep.Oper = "CheckTouch"
            mRep.Ts = ""
            Report()

            If mRep.MassMode Then
                ReportAlarm(Lang("检查器件接触完成", "Detect device connection finished") & CalcAdNo(touchok) & Lang("，累计耗时:", ", total time spent:") & String.Format("{0:#0.00}", (My.Computer.Clock.TickCount - tickcountCheck) / 1000) & "s...")
            End If
            clsDll.LedOff(1)
            Return True

        Catch ex As Exception
            ' Any exception ends the check as a failure for all sockets. The message carries the
            ' time since the last timeStart and the time since entry.
            mRep.Md = 0
            ReportAlarm(ex.ToString)
            ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETCFF)！" & My.Resources.gProductName & " (" & My.Resources.gVersion & ") : " & (My.Computer.Clock.TickCount - timeStart).ToString + "/" + (My.Computer.Clock.TickCount - tickcountCheck).ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Waits until the devices are removed after a run. With automatic start it returns True once
    ''' the peripheral equipment signals stop or a new request, and False on cancel, without polling
    ''' contacts. With the wait-limit option and a zero limit it returns at once. Otherwise it polls
    ''' clsDll.CheckUnTouch every 100 ms until no started socket has been touched for a full second.
    ''' </summary>
    Public Function CheckUnTouch() As Boolean

        Dim res As UP2013Module.ModuleDLL.gRes
        Dim touchok As Integer, touchlast As Integer

        Dim msgStr As String = CalcAdNo(mRep.Md)
        ReportStart(Lang("等待取走", "Pick-up waiting"), Lang("烧录完成, 正在等待器件取走", "Complete programing, wait for pick up devices.") + msgStr + "…")
        mRep.Oper = "CheckUnTouch"


        Dim tickcount As Integer = My.Computer.Clock.TickCount
        Dim timestart As Integer = My.Computer.Clock.TickCount '检测器件接触
        Dim tickAll As Integer = My.Computer.Clock.TickCount
        Try
            If mOpt.StartByAuto Then
                ' This loop exits only through its returns, so the contact polling below runs only
                ' without automatic start.
                Do
                    Thread.Sleep(300)
                    If mCancel Then
                        Return False
                    End If
                    If mRep.StopByAuto Or mRep.StartByAuto > 0 Or mRep.RetryByAuto > 0 Or mRep.VerifyByAuto > 0 Then
                        ReportAlarm(Lang("自动机已经取走芯片(", "Devices are already picked up by peripheral equipment.") + Hex(mRep.StartByAuto) & "/" & Hex(mRep.RetryByAuto) & "/" & Hex(mRep.VerifyByAuto) & ")...")
                        mRep.Oper = "CheckTouch"
                        ResAll(UP2013Module.ModuleDLL.gRes.gNoTouch)
                        mRep.Ts = ""
                        Report()
                        Return True
                    End If
                Loop


            Else
                If mOpt.StartByWait And mOpt.StartByWaitTimes = 0 Then
                    If mCancel Then
                        mRep.Md = 0
                        Return False
                    End If
                    Return True
                End If
            End If

            Dim tip As String = ""
            Do
                System.Threading.Thread.Sleep(100)
                touchlast = My.Computer.Clock.TickCount
                res = clsDll.CheckUnTouch(tip, touchok, Nothing)
                If isCancel(res, "ECM008") Then
                    If mCancel = False Then
                        mRep.Md = 0
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device error") & "(ETU22)")
                    End If
                    Return False
                End If
                If res <> UP2013Module.ModuleDLL.gRes.gOk Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device error") & "(ETU23)")
                    Return False
                End If

                ' Any started socket still touched restarts the one-second window, so a device
                ' lifted briefly and put back does not count as removed.
                If (touchok And mRep.MdStart) = 0 Then
                    If (My.Computer.Clock.TickCount - timestart) >= 1000 Then Exit Do
                Else
                    timestart = My.Computer.Clock.TickCount
                End If
            Loop
            mRep.TipAll = Lang("已取器件", "Picked up deivce")
            mRep.Info = Lang("    已取走器件。", "Already picked up device. ") + "et." & String.Format("{0:#0.00}", (My.Computer.Clock.TickCount - tickAll) / 1000) & "s   (" & DateAndTime.Now.ToString & ")"
            Report()
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString)
            ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETUFF)！" & My.Resources.gProductName & " (" & My.Resources.gVersion & ") : " & (My.Computer.Clock.TickCount - timestart).ToString + "/" + (My.Computer.Clock.TickCount - tickcount).ToString)
            Return False
        End Try

    End Function

    '***********************************************
    'Function 自动加载
    '***********************************************
    Private Function AutoStart() As Boolean
        ' Prepares a new run. It clears the cancel and skip flags, sets the busy flag, chooses the
        ' socket mask, removes disabled sockets, resets the report and computes the programming
        ' parameters, returning CalcPar's result.
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        ' All sockets are used in mass mode or when AdNo is 0; otherwise only socket AdNo is used.
        ' Example: mDev.Md = 8 gives 2^8 - 1 = 255, and AdNo = 3 gives 2^2 = 4.
        If (mAppIni.AdNo = 0 Or mRep.MassMode) Then
            mRep.Md = 2 ^ mDev.Md - 1
        Else
            mRep.Md = 2 ^ (mAppIni.AdNo - 1)
        End If

        '去处禁用
        mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId))
        ' MdStart records the started sockets before any failure clears bits from Md; StopProgram
        ' and CalcAdStatus compare the two masks.
        mRep.MdStart = mRep.Md

        InitReport()

        '----自动加载---
        Dim ok As Boolean = True

        If ok Then
            ok = CalcPar(mPar, mOpt.SelectArea)

        End If

        Return ok

    End Function
End Class
