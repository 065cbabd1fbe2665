' Runs NAND flash jobs on a multi-socket programmer: an automatic step chain, a repeating
' mass-production loop, single operations (read, blank check, erase, program, verify, ID check),
' and a routine that writes bad-block marks to fixed blocks on chosen sockets. Each public entry
' sizes mBBT from the first NAND's block count and builds the socket bit mask mRep.Md from
' settings minus disabled sockets. It then calls StartProgram and chains steps, each running only
' while res stays True, and ends with StopProgram(res). State is shared through mRep, mAppIni,
' mDev, mOpt and mCancel. SpiNandUnlock is called before bad-block scans, blank checks, erases and
' writes. With Option Compare Text, InStr and string comparisons here ignore case.
Option Compare Text

Imports CyUSB

Partial Friend Class ClassFlash

#Region "成员"

#End Region

#Region "结构成员"
#End Region

#Region "属性"
#End Region

#Region "自动"
    '自动==>Start-->LoadPartTable-->[Run]-->Finish
    '按键更多+自动 Dialogbox/From/Main
    '[Run]==>{CheckId-->{CheckBadBlock}-->{Blank0}-->{Erase}-->{Blank}-->Program-->Verify}
    Private Function AutoRun() As Boolean
        ' mdTmp keeps the socket mask that was active before StartProgram, so it can be merged
        ' back at the end when the run was started through RunByStart.
        Dim mdTmp As Integer, res As Boolean
        mdTmp = mRep.Md                                         '获取原始操作位数
        res = True
        res = StartProgram(0, False)
        ' Xor removes the RunByStart sockets from the saved mask. For example, Md=&H0F and
        ' RunByStart=&H03 give mdTmp=&H0C. If StartProgram left no socket active, the chain is
        ' skipped.
        If mRep.RunByStart > 0 Then                             '自动升级
            mdTmp = mdTmp Xor mRep.RunByStart
            If mRep.Md = 0 Then res = False
        End If

        ' The table gets eight entries per block of NAND 0. For example, 1024 blocks give indices
        ' 0..8191. mBadBlocks gets eight elements.
        ReDim mBBT(CInt(mDev.SizeNandBlockSum(0) * &H8L) - 1)
        ReDim mBadBlocks(7)

        ' ResDll receives the status from PowerOn. It is not read afterwards.
        Dim ResDll As Integer '电源返回值
        If res And mAppIni.CheckId Then                         '检查器件ID
            res = CheckIdNand(mAppIni.StopById)
            If res And mRep.Md <> 0 Then
                Dim aryInfo(4) As Byte
                clsDll.PowerOn(mRep.Md, False, ResDll, aryInfo) '厂家要求每次测试完都全关电源,然后再开始测试
            End If
        End If
        If res And mAppIni.CheckBadBlock Then                   '检查坏块
            ' Bad-block scans unlock with False as the second argument, while blank, erase, write
            ' and erase-last steps pass mAppIni.IntEccEnable. The unlock result is replaced by the
            ' scan result.
            res = SpiNandUnlock(mRep.Md, False) '解锁BL0
            ' The ByOne setting chooses CheckNandBadBlock; otherwise CheckNandBadBlockMd is used.
            If mAppIni.CheckBadBlockByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If
        If res And mAppIni.Blank Then                           '检查空片
            res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
            res = BlankNandBlock0()
        End If

        If res And mAppIni.EraseAll Then
            res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)  '解锁BL0
            ' If a bad-block scan already ran, the first argument is False. If a scan follows the
            ' erase, the second argument is False.
            res = EraseNand(Not mAppIni.CheckBadBlock, Not mAppIni.EraseCheckBadBlock) '全擦除
            ' The post-erase scan uses its own ByOne switch, independent of the pre-erase scan.
            If res And mAppIni.EraseCheckBadBlock Then
                res = SpiNandUnlock(mRep.Md, False) '解锁BL0
                If mAppIni.EraseCheckBadBlockByOne Then
                    res = CheckNandBadBlock()
                Else
                    res = CheckNandBadBlockMd()
                End If
            End If

            If res And mAppIni.EraseBlank Then
                res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
                res = BlankNand()                               '检查空片
            End If
        End If

        ' Programming follows the optional erase. ProgramVerify and AccessUserBlocks are passed
        ' straight to WriteNand.
        If res And mAppIni.Program Then
            res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
            res = WriteNand(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)    '编程
        End If

        ' Verify runs without a new unlock, so it uses the state left by the last unlock call.
        If res And mAppIni.Verify Then
            res = VerifyNand(mAppIni.AccessUserBlocks, True)    '校验
        End If

        ' The erase-last step is enabled only when the application name contains "eraselast".
        ' LCase together with Option Compare Text makes the match ignore case.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            If res And mAppIni.EraseLast Then                       '擦除最后一次
                res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
                ' The loop bounds include both ends, so EraseLastCount=2 gives three erases. Only
                ' the last erase result is kept in res.
                For i As Integer = 0 To mAppIni.EraseLastCount
                    res = EraseNand(False, True)
                Next
            End If
        End If

        ' The mask is restored as the saved sockets Or whatever survived the run. For example,
        ' mdTmp=&H0C and Md=&H01 give &H0D. RunByStart is cleared and res is forced True, so this
        ' path reports success.
        If mRep.RunByStart > 0 Then                             '自动升级
            mRep.Md = mdTmp Or mRep.Md
            mRep.RunByStart = 0
            res = True
        End If

        Return res
    End Function
#End Region

#Region "批量"
    '按键量产
    Public Sub AutoProgram()                                                        '自动量产  同RunProgram
        ' Single-pass automatic job: start, optional table load, the AutoRun chain, then stop. The
        ' socket mask is left as AutoStart sets it.
        Dim res As Boolean  '声明变量
        ' Same size as in the other entries: eight entries per block of NAND 0.
        ReDim mBBT(CInt(mDev.SizeNandBlockSum(0) * &H8L - 1))
        mRep.MassMode = False                                                       '单片编程模式

        res = AutoStart()
        ' The partition table is needed only when a step writes or compares data.
        If res And (mAppIni.Program Or mAppIni.Verify) Then res = LoadPartTable() '单片编程模式
        If res Then res = AutoRun()

        ' StopProgram always runs here and ends the session with the result of AutoStart,
        ' LoadPartTable or AutoRun.
        StopProgram(res)
    End Sub

    '设备按键
    Public Sub MassProgram() '单片+顺序编程
        ' Any exception in setup or the loop clears the socket mask and shows the exception text.
        ' The loop then ends without a final mass report.
        Try
            ' MassMode must be True before the mask test below, and it makes that test pick every
            ' socket.
            mRep.MassMode = True
            mRep.StartByAuto = 0
            mRep.StopByAuto = False
            mRep.RetryByAuto = 0
            mRep.RunByRetry = 0
            mRep.VerifyByAuto = 0

            ' With MassMode True, the condition holds. For example, mDev.Md=8 gives 2^8-1=255
            ' (&HFF).
            If (mAppIni.AdNo = 0) Or mRep.MassMode Then
                mRep.Md = CInt(2 ^ mDev.Md) - 1         'FFH 所有适配器
            Else                                    '单一适配器编程时
                mRep.Md = 2 ^ (mAppIni.AdNo - 1)    'Mask位有效 05H=00000101B 编程座#1和#3
            End If

            ' Subtracting from 255 and then masking clears the disabled bits, for values within
            ' eight bits. For example, &HFF with MdNc=&H05 gives &HFA.
            mRep.Md = mRep.Md And (255 - mRep.MdNc)     '计算实际编程写入长度
            mRep.MdStart = mRep.Md

            ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))
            ' If AutoStart or the table load fails, the loop never starts. StopProgram runs only
            ' on cancellation, and the Sub returns.
            Dim res As Boolean = AutoStart() '是否可以编程
            If res And (mAppIni.Program Or mAppIni.Verify) Then res = LoadPartTable() '单片编程模式

            If Not res Then
                If mCancel Then StopProgram(res)
                Exit Sub
            End If

            ' Before the loop, the gang result code is applied to every socket, an empty text
            ' report is sent with the operation "CheckTouch", and report counters are reset.
            mRep.Oper = "CheckTouch" '-U接触
            ResAllByMd(UP2013Module.ModuleDLL.gRes.PrgGang)
            mRep.Ts = "" : Report()
            InitReport()

            ' Eight counters are used by ErrorByMassCont for the listed user builds.
            ReDim mErrorMassCont(7)
            Dim passCount = 0 '批量编程次数
            ' Each pass rebuilds the mask, so sockets whose MdNc bits are currently set for this
            ' AppId are excluded from that pass.
            Do
                ' Only the first pass reports device and application name; later passes report
                ' just the start time.
                If passCount = 0 Then
                    ReportStartMass("开始量产", "开始量产烧录 " & mDev.Device & ", " & gcAppName _
                                    & " …   (" & Now.ToString & ")")
                Else
                    ReportStartMass("开始量产", "开始量产烧录 …   (" & Now.ToString & ")")
                End If

                If (mAppIni.AdNo = 0) Or mRep.MassMode Then
                    mRep.Md = CInt(2 ^ mDev.Md) - 1     'FFH 所有适配器
                Else                                '单一适配器编程时
                    mRep.Md = 2 ^ (mAppIni.AdNo - 1)    'Mask位有效 05H=00000101B 编程座#1和#3
                End If                                  '上次禁用的适配器
                ' Here the disabled mask comes from mOpt.MdNc(mRep.AppId), while the setup before
                ' the loop used mRep.MdNc.
                mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId))     '计算实际编程写入长度
                mRep.MdStart = mRep.Md

                ' These three markers are cleared before every pass, so marks from the previous
                ' pass do not carry over.
                mMdErrorByCid = 0 '取消标记故障号用于适配器量产烧录计数
                mMdErrorByOtp = 0 '取消标记故障号用于适配器量产烧录计数
                mMdErrorByBlank = 0 '取消标记故障号用于适配器量产烧录计数

                res = AutoRun()
                passCount += 1

                ' StopProgram closes each pass before the exit checks, so a cancelled or failed
                ' pass is still closed.
                StopProgram(res)

                ' The loop ends on cancellation, a communication error or an adapter error, before
                ' CheckUnTouch runs.
                If mCancel Or mRep.CommError Or mErrorByAdapter Then Exit Do
                If gcUser = ModuleApp.gUserName.GaldetraSz Or gcUser = ModuleApp.gUserName.GaldetraAoc Then
                    ErrorByMassCont()
                End If

                ' CheckUnTouch runs between passes. Its result is kept in res, but the next pass
                ' resets res through AutoRun.
                res = CheckUnTouch()

                If mCancel Or mRep.CommError Then
                    ' Only cancellation calls StopProgram again here. A communication error just
                    ' leaves the loop.
                    If mCancel Then StopProgram(res)
                    Exit Do
                End If
            Loop

            ' The closing report follows every normal loop exit.
            ReportStartMass("停止量产", "停止量产烧录 " & mDev.Device & ", " & gcAppName _
                & " …   (" & Now.ToString & ")")


        Catch ex As Exception
            mRep.Md = 0
            MsgBox(ex.ToString)
        End Try
    End Sub
#End Region

#Region "单片"
    Public Sub ReadFlash()                                                          '读取单片数据
        Dim res As Boolean

        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False                                   '单片编程模式

        ' Only one socket is read. AdNoOnce values of 0 and 1 both map to socket #1, and
        ' AdNoOnce=3 gives index 2 and mask 4.
        Dim Md As Integer = mAppIni.AdNoOnce - 1 '起始适配器编号
        If Md < 0 Then Md = 0
        mRep.Md = 2 ^ Md
        mRep.MdStart = mRep.Md

        ' A disabled socket stops the read before StartProgram, with only an alarm.
        If (mRep.Md And mOpt.MdNc(mRep.AppId)) > 0 Then
            ReportAlarm("适配器#" & (Md + 1).ToString & " 已禁用, 不能读取")
            Exit Sub
        End If

        res = StartProgram(0, False)
        If res And mAppIni.CheckIdOnce Then res = CheckIdNand(mAppIni.StopByIdOnce)
        ' The buffer is filled with 255 before reading, so unread areas keep that value.
        If res Then res = ClearBuffer(255) '单片编程
        If res Then res = LoadPartTable() '单片编程
        If res Then res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
        If res And mAppIni.CheckBadBlockOnce Then  '禁止出不良的
            If mAppIni.CheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If
        If res Then
            ' Project data is cleared because the buffer will hold chip contents rather than a
            ' loaded image.
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            mOpt.NoneBuffer = False
            mOpt.ChecksumValue = Nothing

            ' FileName gets one slot per NAND in mDev.SizeNand. Only slot 0 gets the status text,
            ' and the "GetOptFromApp" report publishes it.
            ReDim mOpt.FileName(UBound(mDev.SizeNand))
            mOpt.FileName(0) = "正被读入数据代替..."
            mRep.Oper = "GetOptFromApp"
            Report()

            ' ChecksumValue gets nine elements, indices 0..8, before the read.
            ReDim mOpt.ChecksumValue(8)

            ' In Hardcopy mode, ReadNandAllBlocks gets only True. Other modes pass a second True.
            If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then '市场上有可能有坏块，但只用前面 hy ST
                res = ReadNandAllBlocks(True)  '读取所有数据
            Else
                res = ReadNandAllBlocks(True, True)    '读取所有数据
            End If
            ' On failure, checksums are dropped and the label marks the buffer as holding only
            ' part of the capacity.
            If res Then                                                                  '读取故障或停止
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = "已被读入数据代替"
                mRep.Oper = "GetOptFromApp"
                Report()
            Else
                mOpt.ChecksumValue = Nothing
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = "已被读入数据代替(部分容量)"
                mRep.Oper = "GetOptFromApp"
                Report()
            End If

            ' The read-back check follows the read mode: Hardcopy uses VerifyNandAllBlocks with
            ' the swap-bit stop setting, and other modes use VerifyNand.
            If res And mAppIni.VerifyOnce Then
                If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then  '市场上有可能有坏块，但只用前面 hy ST
                    res = VerifyNandAllBlocks(mAppIni.StopBySwapBits)    '校验
                Else
                    res = VerifyNand(mAppIni.AccessUserBlocks, True)     '数据校验
                End If
            End If

            ' The lock register is set only when the read and any verify succeeded.
            If res Then res = SpiNandLockReg()  '标记读写锁定指示 u_boot要求
        End If

        ' Oper is set just before StopProgram, so the stop report names this operation.
        mRep.Oper = "ReadFlash"
        StopProgram(res)
    End Sub

    Public Sub BlankFlash()                                                         '检查单片空片
        Dim res As Boolean, ResDll As Integer
        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True

        mRep.MassMode = False                                                       '单片编程模式
        ' AdNoOnce=0 selects every socket. Otherwise a single bit is set: AdNoOnce=3 gives 2^2=4.
        ' Disabled sockets are then removed.
        If (mAppIni.AdNoOnce = 0) Then
            mRep.Md = CInt(2 ^ mDev.Md) - 1                                         'FFH 所有适配器
        Else                                                                    '单一适配器编程时
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)                                'Mask位有效 05H=00000101B 编程座#1和#3
        End If
        mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId))                           '选择适配器
        mRep.MdStart = mRep.Md

        res = StartProgram(0, False)
        If res And mAppIni.CheckIdOnce Then
            res = CheckIdNand(mAppIni.StopByIdOnce)
            If res And mRep.Md <> 0 Then
                Dim aryInfo(4) As Byte
                clsDll.PowerOn(mRep.Md, False, ResDll, aryInfo) '厂家要求每次测试完都全关电源,然后再开始测试
            End If
        End If

        If res And mAppIni.CheckBadBlockOnce Then
            res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
            If mAppIni.CheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If

        If res Then
            ' The blank check always runs once the previous steps succeed. It uses the ECC setting
            ' in its unlock.
            res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
            res = BlankNand()       'DB64 nand  白片block0可以是坏
        End If

        StopProgram(res)
    End Sub

    Public Sub EraseFlash()                                                         '擦除单片空片
        Dim res As Boolean, ResDll As Integer
        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True

        mRep.MassMode = False                                                       '单片编程模式

        ' The socket mask is chosen the same way as in BlankFlash.
        If (mAppIni.AdNoOnce = 0) Then
            mRep.Md = CInt(2 ^ mDev.Md) - 1                                         'FFH 所有适配器
        Else                                                                    '单一适配器编程时
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)                                'Mask位有效 05H=00000101B 编程座#1和#3
        End If
        mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId))                               '选择适配器
        mRep.MdStart = mRep.Md

        res = StartProgram(0, False)
        If res And mAppIni.CheckIdOnce Then
            res = CheckIdNand(mAppIni.StopByIdOnce)
            If res And mRep.Md <> 0 Then
                Dim aryInfo(4) As Byte
                clsDll.PowerOn(mRep.Md, False, ResDll, aryInfo) '厂家要求每次测试完都全关电源,然后再开始测试
            End If
        End If

        If res And mAppIni.CheckBadBlockOnce Then
            res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
            If mAppIni.CheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If

        If res Then
            res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)  '解锁BL0
            ' The first argument is False when a bad-block scan already ran. The second is False
            ' when a post-erase scan is configured.
            res = EraseNand(Not mAppIni.CheckBadBlockOnce, Not mAppIni.EraseCheckBadBlockOnce)  '全擦除
        End If

        If res And mAppIni.EraseCheckBadBlockOnce Then
            res = SpiNandUnlock(mRep.Md, False) '解锁BL0
            If mAppIni.EraseCheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If

        ' This blank check has no unlock of its own. It follows the unlock with False before the
        ' post-erase scan, or the ECC-flag unlock before the erase when no scan ran.
        If res And mAppIni.EraseBlankOnce Then
            res = BlankNand()                               '检查空片
        End If

        StopProgram(res)
    End Sub

    Public Sub ProgramFlash()                                                       '编程单片数据
        Dim res As Boolean, ResDll As Integer
        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True

        mRep.MassMode = False                                                       '单片编程模式
        If mAppIni.AdNoOnce = 0 Then
            mRep.Md = CInt(2 ^ mDev.Md) - 1                                         'FFH 所有适配器
        Else                                                                    '单一适配器编程时
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)                                'Mask位有效 05H=00000101B 编程座#1和#3
        End If
        mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId))                           '选择适配器
        mRep.MdStart = mRep.Md

        res = StartProgram(0, False)
        ' The table load and CalcPar, which gets mPar and mOpt.SelectArea, must both succeed
        ' before the ID check and writing. Unlike VerifyFlash, they come before the ID check.
        If res Then res = LoadPartTable() '单片编程
        If res Then res = CalcPar(mPar, mOpt.SelectArea)
        If res Then
            If res And mAppIni.CheckIdOnce Then
                res = CheckIdNand(mAppIni.StopByIdOnce)
                If res And mRep.Md <> 0 Then
                    Dim aryInfo(4) As Byte
                    clsDll.PowerOn(mRep.Md, False, ResDll, aryInfo) '厂家要求每次测试完都全关电源,然后再开始测试
                End If
            End If

            If res And mAppIni.CheckBadBlockOnce Then
                res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
                If mAppIni.CheckBadBlockOnceByOne Then
                    res = CheckNandBadBlock()
                Else
                    res = CheckNandBadBlockMd()
                End If
            End If

            If res Then
                res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
                res = WriteNand(mAppIni.ProgramVerifyOnce, mAppIni.AccessUserBlocks)   '编程数据
            End If

            If res And mAppIni.VerifyOnce Then
                ' When internal ECC is on and the device has a spare area, verify unlocks with
                ' False. Otherwise it uses the same flag as the write.
                If mAppIni.IntEccEnable And (mDev.SizeNandSpare(0) > 0) Then
                    res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
                Else
                    res = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable) '解锁BL0
                End If
                res = VerifyNand(mAppIni.AccessUserBlocks, True)    '数据校验
            End If
        End If
        StopProgram(res)
    End Sub

    Public Sub VerifyFlash()                                                        '校验单片数据
        Dim res As Boolean, ResDll As Integer
        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True

        mRep.MassMode = False                                                       '单片编程模式

        If mAppIni.AdNoOnce = 0 Then
            mRep.Md = CInt(2 ^ mDev.Md) - 1                                         'FFH 所有适配器
        Else                                                                    '单一适配器编程时
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)                                'Mask位有效 05H=00000101B 编程座#1和#3
        End If
        mRep.Md = mRep.Md And (255 - mOpt.MdNc(mRep.AppId)) '选择适配器
        mRep.MdStart = mRep.Md

        ' Same setup as ProgramFlash, but with no write and no unlock before the compare. Verify
        ' follows the scan's unlock if that ran.
        res = StartProgram(0, False)
        If res Then res = LoadPartTable() '单片编程
        If res Then res = CalcPar(mPar, mOpt.SelectArea)
        If res And mAppIni.CheckIdOnce Then
            res = CheckIdNand(mAppIni.StopByIdOnce)
            If res And mRep.Md <> 0 Then
                Dim aryInfo(4) As Byte
                clsDll.PowerOn(mRep.Md, False, ResDll, aryInfo) '厂家要求每次测试完都全关电源,然后再开始测试
            End If
        End If

        If res And mAppIni.CheckBadBlockOnce Then
            res = SpiNandUnlock(mRep.Md, False)  '解锁BL0
            If mAppIni.CheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If

        If res Then res = VerifyNand(mAppIni.AccessUserBlocks, True)    '数据校验
        StopProgram(res)
    End Sub

    Public Sub CheckId()
        Dim res As Boolean
        ReDim mBBT(CInt((mDev.SizeNandBlockSum(0) * &H8L) - 1))

        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False                                                       '单片编程模式

        If mAppIni.AdNoOnce = 0 Then
            mRep.Md = CInt(2 ^ mDev.Md) - 1                                         'FFH 所有适配器
        Else                                                                    '单一适配器编程时
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)                                'Mask位有效 05H=00000101B 编程座#1和#3
        End If
        ' 511 keeps nine bits, unlike the 255 used elsewhere, so a ninth mask bit survives here.
        mRep.Md = mRep.Md And (511 - mOpt.MdNc(mRep.AppId))
        mRep.MdStart = mRep.Md

        res = StartProgram(0, False)
        If res Then res = CheckIdNand(mAppIni.StopByIdOnce)
        ' This bad-block scan runs without an SpiNandUnlock call first.
        If res And mAppIni.CheckBadBlockOnce Then
            If mAppIni.CheckBadBlockOnceByOne Then
                res = CheckNandBadBlock()
            Else
                res = CheckNandBadBlockMd()
            End If
        End If
        StopProgram(res)
        ' Settings are published with "GetOptFromApp" only after a successful ID check, and after
        ' StopProgram has run.
        If res Then
            mRep.Oper = "GetOptFromApp"
            Report()
        End If
    End Sub

    Private Function TestMarkBadBlock() As Boolean
        ReportStart("检测坏块", "正在标志指定新坏块" & CalcAdNo(mRep.Md) & " ...")
        ' The timeout grows with block size. For example, PulseNand=1000 and a 135168-byte block
        ' give 135168000\20000 + 3000 = 9758. The SetTimeout status is replaced by the next call.
        Dim TimeOut As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim res As UP2013Module.ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, TimeOut)

        res = clsDll.SetMd(mRep.Md)
        ' The op code &H14 is the same one used below with 2^Nand. Here Nand is 0, so the value is
        ' 1.
        clsDll.op(&H14, 1)

        Dim Nand As Integer = 0
        Dim BW As Integer = CInt(mDev.BwNand(Nand))
        Dim blk As Integer = CInt(mDev.SizeNandBlock(Nand))
        Dim Pg As Integer = CInt(mDev.SizeNandPage(Nand))
        Dim Mp As Integer = CInt(mDev.SizeNandMain(Nand))
        ' Ng is the number of pages per block.
        Dim Ng As Integer = blk \ Pg
        ' Without a recorded spare size, 64 bytes are added to each page and the block is rebuilt.
        ' For example, Pg=2048 and blk=131072 give Ng=64, Pg=2112 and blk=135168.
        If mDev.SizeNandSpare(Nand) = 0 Then
            Pg += 64
            blk = Pg * Ng
        End If
        ' Both buffers hold one block and start zero-filled.
        Dim w(blk - 1) As Byte, data(blk - 1) As Byte
        Dim w1() As Byte = {0, 0, 85, 80, 78, 69, 87, 66}
        ' An eight-byte pattern goes to offset Pg*2, the start of the third page. Every other byte
        ' of w stays zero.
        Array.Copy(w1, 0, w, Pg * 2, w1.Length)
        clsDll.op(&H14, 1)

        Dim t As Integer, pt As Integer, md As Integer
        ' One entry is made per socket. NeedMarkAd holds each socket's target byte address for
        ' WriteNand.
        Dim NeedMark(mDev.Md - 1) As Long, NeedMarkAd(mDev.Md - 1) As Long, ReadPageAry(mDev.Md - 1) As ArrayList
        For t = 0 To mDev.Md - 1
            NeedMark(t) = &H3FF : ReadPageAry(t) = New ArrayList
        Next t

        Dim PageStr As String
        Dim PageAry As Integer()

        '连续标记相邻块-页---------------
        PageStr = ""
        ' First group: these block numbers are marked on socket #1 only.
        PageAry = New Integer() {&H81, &H9A, &H190, &H1A7, &H200, &H201, &H3FF}
        For pt = 0 To PageAry.Length - 1
            For t = 0 To mDev.Md - 1
                NeedMark(t) = PageAry(pt)               '1块-页  0-A1h
                ' The address is block number times block size. For example, &H200*135168 =
                ' 69206016. The largest, &H3FF*135168 = 138276864, stays within Integer.
                NeedMarkAd(t) = CLng(PageAry(pt) * blk)     '需要标坏的地址 EW
            Next t
            ' t fixes the socket for the whole group. t=0 gives mask 1, which is also used for the
            ' alarms and the summary.
            t = 0 : md = CInt(2 ^ t)
            clsDll.SetMd(md)                           '修正MD参数
            clsDll.op(&H14, CInt(2 ^ Nand))                     '选择对应NAND

            ' A failed write or a wrong responding mask raises an alarm, and the loop goes on.
            ' Only cancellation ends the routine.
            res = clsDll.WriteNand(w, NeedMarkAd, blk, Pg, md, mRep.Rmd)      'DB63+SPI 标坏块
            If isCancel(res, "ECM009") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败EW在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If


            ' The block is read back from the selected socket's address for the check below.
            res = clsDll.ReadNand(data, NeedMarkAd(t), blk, Pg, md, mRep.Rmd) '******** SPI Nand

            If isCancel(res, "ECM010") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败ER在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If

            ' The first bytes after the main area in pages 0 and 1 must read zero. For example,
            ' with Pg=2112 and Mp=2048, these are data(2048) and data(4160).
            If data(Mp) <> 0 Or data(Mp + Pg) <> 0 Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败EV在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If
            PageStr &= Hex(PageAry(pt)) & ","
        Next
        ' Left drops the trailing comma. The summary follows every pass that was not cancelled,
        ' whatever the per-block checks reported.
        ReportAlarm("适配器#" & (t + 1).ToString & " 成功标志新坏块共" & PageAry.Length.ToString & "块: 0x" & Left(PageStr, PageStr.Length - 1))


        '连续标记相邻块-页---------------
        PageStr = ""
        ' Second group: these blocks are marked on socket #4 only (t=3, mask 8).
        PageAry = New Integer() {&H10A, &H200, &H201, &H3FF}
        For pt = 0 To PageAry.Length - 1
            For t = 0 To mDev.Md - 1
                NeedMark(t) = PageAry(pt)               '1块-页  0-A1h
                NeedMarkAd(t) = CLng(PageAry(pt) * blk)     '需要标坏的地址 EW
            Next t
            t = 3 : md = CInt(2 ^ t)
            clsDll.SetMd(md)                           '修正MD参数
            clsDll.op(&H14, CInt(2 ^ Nand))                     '选择对应NAND

            res = clsDll.WriteNand(w, NeedMarkAd, blk, Pg, md, mRep.Rmd)      'DB64 CN0 Num*Size
            If isCancel(res, "ECM011") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If

            res = clsDll.ReadNand(data, NeedMarkAd(t), blk, Pg, md, mRep.Rmd) '******** SPI Nand
            If isCancel(res, "ECM012") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败ER在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If

            If data(Mp) <> 0 Or data(Mp + Pg) <> 0 Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败EV在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If
            PageStr &= Hex(PageAry(pt)) & ","
        Next
        ReportAlarm("   适配器#" & (t + 1).ToString & " 成功标志新坏块共" & PageAry.Length.ToString & "块: 0x" & Left(PageStr, PageStr.Length - 1))

        '向相邻页中写新坏块-------------
        PageStr = ""
        ' Third group: these blocks are marked on socket #5 only (t=4, mask 16).
        PageAry = New Integer() {&H3, &H10, &H2B, &H80, &H90, &H91, &H92, &H100, &H11C, &H12E, &H166, &H176, &H181, &H191, &H19D, &H208, &H2C9, &H2F9, &H388, &H390, &H3FF}
        For pt = 0 To PageAry.Length - 1
            For t = 0 To mDev.Md - 1
                NeedMark(t) = PageAry(pt)               '1块-页  0-A1h
                NeedMarkAd(t) = CLng(PageAry(pt) * blk)     '需要标坏的地址 EW
            Next t
            t = 4 : md = CInt(2 ^ t)
            clsDll.SetMd(md)                           '修正MD参数
            clsDll.op(&H14, CInt(2 ^ Nand))                     '选择对应NAND

            res = clsDll.WriteNand(w, NeedMarkAd, blk, Pg, md, mRep.Rmd)
            If isCancel(res, "ECM013") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If

            res = clsDll.ReadNand(data, NeedMarkAd(t), blk, Pg, md, mRep.Rmd) '******** SPI Nand
            If isCancel(res, "ECM014") Then Return False
            If res <> UP2013Module.ModuleDLL.gRes.Ok Or mRep.Rmd <> md Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败ER在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If

            If data(Mp) <> 0 Or data(Mp + Pg) <> 0 Then
                ReportAlarm("   适配器#" & (t + 1).ToString & " 标志新坏块失败EV在块 " & PageAry(pt).ToString & "(" _
                            & Hex(PageAry(pt)) & "), res=" & res.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd))
            End If
            PageStr &= Hex(PageAry(pt)) & ","
        Next
        ReportAlarm("   适配器#" & (t + 1).ToString & " 成功标志新坏块共" & PageAry.Length.ToString & "块: 0x" & Left(PageStr, PageStr.Length - 1))


        ' Cancellation is the only path that returns False. Alarms from individual blocks still
        ' end in success.
        ReportSuccess("检测完成", "标志新坏块完成")
        Return True
    End Function

#End Region

End Class
