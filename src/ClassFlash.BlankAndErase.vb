Option Compare Text

Imports GALNEVIA.ModuleApp.Ini
Imports GALNEVIA.ModuleApp.Lang
Imports GALNEVIA.ModuleApp.Report
Imports UP2013Module.ModuleDLL
Imports GALNEVIA.UP2013DLL
Imports UP2013Module.ModuleFunction
Imports UP2013Module

Partial Class ClassFlash

#Region "New"
#End Region

#Region "Import from ClassMain"
#End Region

#Region "Sub Nand"


#Region "Check Bad Block"

    '-------------------------------------------------------------------------------
    'BlankCheck
    '-------------------------------------------------------------------------------
    Private Function BlankNand() As Boolean
        ' Starting old_prog at -1, a value prog never takes, makes the first pass through the
        ' block loop always send a progress report.
        Dim prog, old_prog As Integer
        old_prog = -1
        ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md) & " ......")
        ' Integer division binds after multiplication, so with PulseNand 10 and 131072-byte blocks
        ' this is 1310720 \ 20000 + 3000 = 3065.
        Dim timeout As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        res = clsDll.SetMd(mRep.Md)

        Dim bit, md, pd, bw, page_size, block_size, block_sum, page As Integer
        Dim adr, block_adr(mDev.Md - 1), srcadr(mDev.Md - 1) As Long
        Dim l, m As Integer
        Dim addr4(0) As String
        ' One list per socket collects, as hex strings, the blocks skipped because mBBT marks them
        ' bad; they feed the summary after the block loop.
        Dim bbar(mDev.Md - 1) As ArrayList
        For m = 0 To mDev.Md - 1
            bbar(m) = New ArrayList()
        Next
        Try
            For pd = 0 To mDev.SizeNand.Length - 1
                ' 2 ^ pd gives a one-hot value for partition index pd: 1, 2, 4 and so on.
                clsDll.op(&H14, 2 ^ pd)
                bw = mDev.BwNand(pd)
                page_size = mDev.SizeNandPage(pd)
                block_size = mDev.SizeNandBlock(pd)
                block_sum = mDev.SizeNandBlockSum(pd)

                page = 0

                adr = 0
                Do
                    ' The / is a floating division rounded into an Integer, so with 64 blocks
                    ' block 1 gives 1.5625, stored as 2.
                    prog = adr * 100 / block_sum
                    If old_prog <> prog Then
                        old_prog = prog
                        mRep.Prog = prog
                        Report()
                    End If
                    ' md is copied afresh from mRep.Md for each block, so a bad block removes its
                    ' socket from this one BlankNand call only.
                    md = mRep.Md
                    For m = 0 To mDev.Md - 1
                        bit = 2 ^ m
                        If (md And bit) = 0 Then Continue For
                        block_adr(m) = adr
                        srcadr(m) = adr * block_size
                        ' mBBT holds block_sum entries per socket, indexed socket * block_sum +
                        ' block; a value above zero means bad. &HFF - bit clears that socket's bit
                        ' within the low eight bits.
                        If mBBT(m * block_sum + adr) > 0 Then md = md And (&HFF - bit) : bbar(m).Add(Hex(adr))
                    Next
                    Dim sb As Integer = mAppIni.SwBit
                    ' With StopBySwapBits set, the swap-bit allowance passed to the DLL is forced
                    ' to zero.
                    If mAppIni.StopBySwapBits Then sb = 0
                    res = clsDll.BlankNand(srcadr, block_size, page_size, md, mRep.Rmd, sb, mAppIni.SwByte)
                    If isCancel(res, "ECM019") Then
                        Return False
                    End If
                    If res <> 1 Then
                        ' The address shown is in bus-width units: block_size \ (bw \ 8) divides
                        ' by 1 for x8 and by 2 for x16.
                        ReportError("查空失败", "查空失败(EBC05), 在缓冲区块 " & adr.ToString & "(" & Hex(adr) & _
                                    "h), 地址 " & Hex(adr * block_size \ (bw \ 8)) & "h(x" & bw.ToString & ").")
                        Return False
                    End If
                    ' A socket that was checked (bit still in md) but whose bit is clear in the
                    ' returned mRep.Rmd failed the check.
                    For l = 0 To mDev.Md - 1
                        bit = 2 ^ l
                        If (md And bit) = 0 Then
                            Continue For
                        End If
                        If (mRep.Rmd And bit) > 0 Then
                            Continue For
                        End If
                        ' Unlike md, this removes the socket from mRep.Md for the rest of the job;
                        ' only when no socket is left does the whole check fail.
                        mRep.Md = mRep.Md And (&HFF - bit)
                        ReportError(l, "查空错误", "适配器#" & (l + 1).ToString & ": 查空错误(EBC06), 在块 " & block_adr(l).ToString & "(" & Hex(block_adr(l)) & _
                                    "h), 地址" & Hex(block_adr(l) * block_size \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                        If mRep.Md = 0 Then
                            ReportError("查空失败", "查空器件失败(EBC07)")
                            Return False
                        End If
                    Next
                    ' page and adr both start at 0 and rise together, so the loop ends after block
                    ' block_sum - 1.
                    page += 1
                    If page = block_sum Then Exit Do
                    adr += 1
                    If adr = block_sum Then Exit Do
                Loop

                For m = 0 To mDev.Md - 1
                    bit = 2 ^ m
                    If (mRep.Md And bit) Then
                        If Not (bbar(m) Is Nothing) Then
                            If bbar(m).Count > 0 Then
                                ReDim addr4(bbar(m).Count - 1)
                                For adr = 0 To bbar(m).Count - 1
                                    addr4(adr) = bbar(m)(adr).ToString & "h"
                                Next
                                Dim s As String
                                ' Past BadBlockMaxCound entries the list is cut, with the last
                                ' block appended: five bad blocks and a limit of 3 give
                                ' "1h,5h,9h...20h.".
                                If bbar(m).Count > mAppIni.BadBlockMaxCound Then

                                    s = String.Join(",", addr4, 0, mAppIni.BadBlockMaxCound) & _
                                        "..." & bbar(m)(bbar(m).Count - 1).ToString & "h."
                                Else
                                    s = String.Join(",", addr4) & "."
                                End If

                                ReportAlarm("适配器#" & (m + 1).ToString & ": 跳过芯片坏块数目共 " & bbar(m).Count.ToString & "块: " & s)
                            End If
                        End If
                    End If
                Next
            Next

            ReportSuccess(lang("查空成功", "Blank check success"), lang("查空整片器件成功", "Blank check device success."))
            Return True
        Catch ex As Exception
            ' An exception marks every socket failed by clearing mRep.Md before showing the
            ' message.
            mRep.Md = 0
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when socket d has any bad block inside the first good-block range, with bbNum
    ''' holding their hex numbers, e.g. blocks 3 and 10 give "3,A.".
    ''' </summary>
    Private Function CheckGoodBlockOn(ByVal d As Integer, ByRef bbNum As String) As Boolean

        ' When the option is off, bbNum is left as the caller passed it.
        If mAppIni.StopByGoodBlocks = False Then
            Return True
        End If
        bbNum = ""
        Dim i As Integer, cb As Integer
        cb = 0
        ' The range is inclusive, and the socket stride is always partition 0's block count.
        For i = mAppIni.GoodBlockStart(0) To mAppIni.GoodBlockEnd(0)
            If mBBT(d * CInt(mDev.SizeNandBlockSum(0)) + i) > 0 Then
                bbNum = bbNum & Hex(i) & ","
                cb += 1
                ' The scan stops once cb passes BadBlockMaxCound, so at most that count plus one
                ' blocks are listed.
                If cb > mAppIni.BadBlockMaxCound Then
                    Exit For
                End If
            End If
        Next
        If cb > 0 Then
            ' Swaps the trailing comma for a full stop.
            bbNum = Microsoft.VisualBasic.Left(bbNum, bbNum.Length - 1) & "."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' For each active socket it reports the bad blocks in bbAll, then counts mBBT's bad blocks to
    ''' drop sockets over the limit or with bad blocks in the good-block range; False only when no
    ''' socket is left or on an exception.
    ''' </summary>
    Private Function CheckNandBadBlockOverrun(ByVal ce As Integer, ByVal bbCheck As Boolean, ByVal bbAll() As ArrayList) As Boolean

        Try

            Dim str As String, noBadSockets As String, addr4() As String, adr As Integer, adrEnd As Integer
            Dim i As Integer, bit As Integer
            noBadSockets = ""
            Dim bbNum As Integer = 0

            For i = 0 To mDev.Md - 1
                bit = 2 ^ i
                If (mRep.Md And bit) = 0 Then Continue For
                ' With bbCheck set, every socket gets a line, sockets with no bad blocks being
                ' gathered for one closing alarm; otherwise only sockets with blocks in bbAll are
                ' reported.
                If bbCheck Then

                    If bbAll(i).Count = 0 Then
                        noBadSockets = noBadSockets & "#" & (i + 1).ToString & ", "
                        Continue For
                    End If

                    ReDim addr4(bbAll(i).Count - 1)
                    For adr = 0 To bbAll(i).Count - 1
                        addr4(adr) = bbAll(i)(adr).ToString & "h"
                    Next
                    ' Here a cut list ends in "..." with no last block appended.
                    If bbAll(i).Count > mAppIni.BadBlockMaxCound Then
                        str = String.Join(",", addr4, 0, mAppIni.BadBlockMaxCound) & "..."
                    Else
                        str = String.Join(",", addr4) & "."
                    End If
                    ReportAlarm("适配器#" & (i + 1).ToString & ": 检测到芯片坏块数目共 " & bbAll(i).Count.ToString & "块: " & str)
                Else
                    If bbAll(i).Count > 0 Then
                        ReDim addr4(bbAll(i).Count - 1)
                        For adr = 0 To bbAll(i).Count - 1
                            addr4(adr) = bbAll(i)(adr).ToString & "h"
                        Next
                        If bbAll(i).Count > mAppIni.BadBlockMaxCound Then
                            str = String.Join(",", addr4, 0, mAppIni.BadBlockMaxCound) & "..."
                        Else
                            str = String.Join(",", addr4) & "."
                        End If
                        ReportAlarm("适配器#" & (i + 1).ToString & ": 擦除后新坏块数目共 " & bbAll(i).Count.ToString & "块: " & str)
                    End If
                End If

                ' The count is taken from mBBT over partition ce's block range, not from bbAll.
                bbNum = 0
                adrEnd = mDev.SizeNandBlockSum(ce) - 1
                For adr = 0 To adrEnd
                    If mBBT(i * CInt(mDev.SizeNandBlockSum(0)) + adr) > 0 Then
                        bbNum += 1
                    End If
                Next
                ' A dropped socket gets result 0, colour 5 and its own tip text before the report.
                If mAppIni.StopByBadBlockCount And (bbNum > mAppIni.BadBlockMaxCound) Then
                    mRep.Md = mRep.Md And (&HFF - bit)
                    mRep.Info = "        适配器#" & (i + 1).ToString & _
                        ": 操作停止! 芯片坏块数目已超过 [允许的坏块最大数目] : " & mAppIni.BadBlockMaxCound.ToString
                    mRep.Log = mRep.Info
                    mRep.Tip(i) = mRep.Info
                    mRep.Res(i) = 0
                    mRep.Color = 5
                    Report()
                    If mRep.Md = 0 Then
                        ReportError("操作停止", "检测坏块失败(EC04)")
                        Return False
                    End If
                ElseIf mAppIni.StopByGoodBlocks Then
                    bbNum = 0
                    ReDim addr4(mAppIni.GoodBlockEnd(0) - mAppIni.GoodBlockStart(0))
                    For adr = mAppIni.GoodBlockStart(0) To mAppIni.GoodBlockEnd(0)
                        If mBBT(i * CInt(mDev.SizeNandBlockSum(0)) + adr) > 0 Then
                            addr4(bbNum) = Hex(adr) & "h"
                            bbNum += 1
                        End If
                    Next
                    If bbNum > 0 Then
                        mRep.Md = mRep.Md And (&HFF - CInt(2 ^ i))
                        ' At most eight blocks are shown, whatever BadBlockMaxCound is.
                        If bbNum > 8 Then
                            str = String.Join(",", addr4, 0, 8) & "..."
                        Else
                            str = String.Join(",", addr4, 0, bbNum) & "."
                        End If
                        mRep.Info = "        适配器#" & (i + 1).ToString & _
                            ": 操作停止! 检测到芯片 [必须保证好块的区域] 含有坏块, 在块 " & str
                        mRep.Log = mRep.Info
                        mRep.Tip(i) = mRep.Info
                        mRep.Res(i) = 0
                        mRep.Color = 5
                        Report()
                        If mRep.Md = 0 Then
                            ReportError("操作停止", "检测坏块失败(EC05)")
                            Return False
                        End If
                    End If
                End If
            Next
            If noBadSockets <> "" Then
                ' Drops the trailing ", ": sockets 1 and 3 give "#1, #3".
                noBadSockets = Microsoft.VisualBasic.Left(noBadSockets, noBadSockets.Length - 2)
                ReportAlarm("适配器 " + noBadSockets + ": 芯片没有坏块")
            End If
            Return True
        Catch ex As Exception
            mRep.Md = 0
            MsgBox(ex.ToString)
            Return False
        End Try


    End Function
#End Region

    Private Function EraseNand(ByVal forceErase As Boolean, ByVal displayBb As Boolean) As Boolean
        Try
            If forceErase Then ReportStart("正在擦除", "正在擦除整个器件" & CalcAdNo(mRep.Md) & ", 擦除所有块 ...") _
            Else ReportStart("正在擦除", "正在擦除整个器件" & CalcAdNo(mRep.Md) & ", 跳过坏块 ...")


            Dim timeout As Integer = mOpt.TimeEraseNand
            Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
            res = clsDll.SetMd(mRep.Md)

            ' ReDim without Preserve zeroes the table, so a forced erase treats every block as
            ' good; the size leaves room for eight sockets.
            If forceErase Then ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

            Dim bit, i, li, m, pd, bw, page_size, block_size, block_sum As Integer
            Dim adr(7) As Long


            Dim block, page_num, block_num, block_end, prog As Integer
            Dim old_prog As Integer
            old_prog = -1


            ' The DLL erases in batches of up to 64 blocks, with one mask byte and one status byte
            ' per block.
            Dim erase_data(63), eraseStatus(63) As Byte

            Dim bbar(7), newbbar(7) As ArrayList
            For i = 0 To mDev.Md - 1
                bbar(i) = New ArrayList()
                newbbar(i) = New ArrayList()
            Next

            For pd = 0 To mDev.SizeNand.Length - 1
                ' The timeout is set again for each partition because the bad-block write below
                ' switches it and SetMd to other values.
                timeout = mOpt.TimeEraseNand
                res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
                res = clsDll.SetMd(mRep.Md)
                clsDll.op(&H14, 2 ^ pd)
                bw = mDev.BwNand(pd)
                page_size = mDev.SizeNandPage(pd)
                block_size = mDev.SizeNandBlock(pd)
                block_sum = mDev.SizeNandBlockSum(pd)

                block_num = 64
                block_end = block_sum - 1

                For block = 0 To block_end Step block_num
                    ' Progress counts the end of the batch: with 64 blocks the first batch already
                    ' reports 100.
                    prog = (block + block_num) * 100 / block_sum
                    If old_prog <> prog Then
                        old_prog = prog
                        mRep.Prog = prog
                        Report()
                    End If
                    ' Only the last batch is shortened: with 100 blocks, block_end 99, the batch
                    ' at 64 becomes 99 - 64 + 1 = 36 blocks.
                    If (block + block_num) > block_end Then block_num = block_end - block + 1
                    For li = 0 To block_num - 1
                        ' Each mask byte starts with all socket bits set and clears the bit of any
                        ' socket where mBBT marks the block bad, so that socket skips it.
                        erase_data(li) = &HFF
                        For m = 0 To mDev.Md - 1
                            bit = 2 ^ m
                            If (mRep.Md And bit) = 0 Then Continue For
                            If mBBT(m * block_sum + block + li) > 0 Then
                                erase_data(li) = erase_data(li) Xor bit
                                bbar(m).Add(Hex(block + li))
                            End If
                        Next
                    Next
                    ' A zeroed status array for every batch keeps an earlier batch's results from
                    ' carrying over.
                    eraseStatus = New Byte(63) {}
                    res = clsDll.EraseNandBlock(block, block_num, block_size, page_size, mRep.Md, erase_data, eraseStatus)
                    If isCancel(res, "ECM017") Then
                        Return False
                    End If
                    ' A DLL failure, unlike one socket's bad block, fails every socket.
                    If res <> 1 Then
                        mRep.Md = 0
                        ReportError("操作停止", "擦除器件失败(ED02)")
                        Return False
                    End If
                    For li = 0 To block_num - 1
                        For m = 0 To mDev.Md - 1
                            bit = 2 ^ m
                            If (mRep.Md And bit) = 0 Then Continue For
                            adr(m) = block + li
                            ' A clear status bit marks a failed erase; a block already marked in
                            ' mBBT is not added again, so each new bad block is counted once.
                            If (eraseStatus(li) And bit) = 0 Then
                                If mBBT(m * block_sum + adr(m)) = 0 Then
                                    mBBT(m * block_sum + adr(m)) = 1
                                    newbbar(m).Add(Hex(adr(m)))
                                    bbar(m).Add(Hex(adr(m)))
                                End If
                            End If
                        Next
                    Next
                Next

                ' bbar holds both the blocks skipped as bad and the new ones; a False here ends
                ' the erase.
                If Not CheckNandBadBlockOverrun(pd, displayBb, bbar) Then Return False

                Dim bbdata(mDev.Md - 1) As Long
                Dim wf_page_size, wf_block_size As Integer
                Dim wf_data() As Byte
                page_num = block_size \ page_size
                ' With no spare bytes described, pages are written with 64 extra bytes: 2048 + 64
                ' = 2112 per page, 2112 * 64 = 135168 per block.
                If mDev.SizeNandSpare(pd) = 0 Then
                    wf_page_size = page_size + 64
                    wf_block_size = wf_page_size * page_num
                Else
                    wf_page_size = page_size
                    wf_block_size = block_size
                End If
                ReDim wf_data(wf_block_size - 1)

                ' The same timeout formula as the blank check, for the writes below.
                timeout = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
                clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
                SpiNandUnlock(mRep.Md, False)
                For m = 0 To mDev.Md - 1
                    bit = 2 ^ m
                    If (mRep.Md And bit) = 0 Then Continue For
                    If newbbar(m).Count = 0 Then Continue For
                    Dim bb(newbbar(m).Count - 1) As Integer
                    For li = 0 To newbbar(m).Count - 1
                        ' The hex strings stored earlier are read back as numbers: "1F" becomes
                        ' &H1F, 31.
                        bb(li) = CInt("&H" & newbbar(m)(li).ToString)
                    Next
                    ' Each socket is written alone, since its new bad blocks differ from the
                    ' others'.
                    clsDll.SetMd(bit)
                    clsDll.op(&H14, 2 ^ pd)
                    For Each li In bb
                        ' The address uses the spare-inclusive block size, so block 3 with
                        ' 135168-byte blocks is 405504.
                        bbdata(m) = CLng(li) * wf_block_size
                        res = clsDll.WriteNand(wf_data, bbdata, wf_block_size, wf_page_size, bit, mRep.Rmd)
                        ReportAlarm("适配器#" & (m + 1).ToString & ": 坏块 " & li.ToString & " (" & _
                                     Hex(li) & "h), Addr=" & Hex(bbdata(m)) & "h")
                        If isCancel(res) Then Return False
                    Next
                Next
            Next
            ReportSuccess("擦除完成", "擦除器件完成")
            Return True
        Catch ex As Exception
            mRep.Md = 0

            ReportError("擦除失败", "擦除器件失败" & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Blank-checks blocks blockStart to blockEnd of partition 0 for the sockets in smd; rmd comes
    ''' back with the bit of each socket that held a non-blank block cleared, and blockErr with its
    ''' failing blocks.
    ''' </summary>
    Private Function BlankBlockRange(ByVal blockStart As Integer, ByVal blockEnd As Integer, ByVal smd As Integer, ByRef rmd As Integer, ByRef blockErr() As String) As Boolean

        Dim timeout As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        clsDll.SetMd(mRep.Md)
        ' Always selects the first partition and reads its geometry, whatever the device holds.
        clsDll.op(&H14, &H1)


        Dim bit, md, bw, page_size, block_size, block_sum, block As Integer
        Dim adr(mDev.Md - 1), srcadr(mDev.Md - 1) As Long
        Dim l, m As Integer
        Dim bbar(mDev.Md - 1), bbErrorarr(mDev.Md - 1) As ArrayList
        For m = 0 To mDev.Md - 1
            bbar(m) = New ArrayList()
            bbErrorarr(m) = New ArrayList()
        Next

        Dim swByte, swBit As Integer
        swByte = mAppIni.SwByte
        swBit = mAppIni.SwBit
        If mAppIni.StopBySwapBits Then swBit = 0

        l = 0
        bw = mDev.BwNand(l)
        page_size = mDev.SizeNandPage(l)
        block_size = mDev.SizeNandBlock(l)
        block_sum = mDev.SizeNandBlockSum(l)

        For m = 0 To mDev.Md - 1
            blockErr(m) = ""
            adr(m) = 0
            srcadr(m) = 0
        Next

        ' rmd starts from mRep.Md, so sockets outside smd keep their mRep.Md bits.
        rmd = mRep.Md
        For block = blockStart To blockEnd

            ' Each block starts from smd, and a bad block drops its socket for that block only;
            ' the dropped socket's old address stays in srcadr but its bit is out of md.
            md = smd
            For l = 0 To mDev.Md - 1
                bit = 2 ^ l
                If (md And bit) = 0 Then
                    Continue For
                End If
                If mBBT(l * block_sum + block) = 0 Then
                    adr(l) = block
                    srcadr(l) = block * block_size
                Else
                    md = md And (&HFF - bit)
                    bbar(l).Add(Hex(block))
                    ReportAlarm("适配器#" & (l + 1).ToString & ": 跳过坏块, 在块 " & CStr(block) & "(" & Hex(block) & "h).")

                End If
            Next
            If md > 0 Then
                res = clsDll.BlankNand(srcadr, block_size, page_size, md, mRep.Rmd, swBit, swByte)

                If isCancel(res, "ECM039") Then
                    Return False
                End If
                If res <> 1 Then
                    ReportError("查空错误", "查空操作错误(EBA05)" & CalcAdNo(md) & ", 在块 " & block.ToString & "(" & Hex(block) & _
                                "h), 地址 " & Hex(block * block_size \ (bw \ 8)) & "h(x" & bw.ToString & ").")
                    Return False
                End If

                For l = 0 To mDev.Md - 1
                    bit = 2 ^ l
                    ' A socket checked on this block whose Rmd bit is clear has a non-blank block.
                    If (md And bit) = 0 Or (mRep.Rmd And bit) > 0 Then Continue For
                    rmd = rmd And (&HFF - bit)
                    bbErrorarr(l).Add(Hex(block))
                    ' Only the first three failing blocks are listed, in decimal.
                    If bbErrorarr(l).Count <= 3 Then blockErr(l) &= block.ToString & ","
                Next
            End If
        Next
        For l = 0 To mDev.Md - 1
            bit = 2 ^ l
            If blockErr(l) <> "" Then
                ' Any non-empty list ends in "...", even with fewer than four blocks: blocks 2 and
                ' 5 give "2,5...".
                blockErr(l) = Microsoft.VisualBasic.Left(blockErr(l), blockErr(l).Length - 1) & "..."
            End If
        Next
        ' Non-blank sockets still return True; False means only a cancel or a DLL error.
        Return True
    End Function


    ''' <summary>
    ''' Blank-checks the first 31 blocks; sockets found not blank are erased or failed by the
    ''' options, and the rest carry on.
    ''' </summary>
    Private Function BlankNandBlock0() As Boolean
        ReportStart(lang("正在查空", "Blank check"), "正在查空器件" & CalcAdNo(mRep.Md) & " ...")
        Dim l As Integer, bit As Integer, rmd As Integer, blockErr() As String
        ReDim blockErr(mDev.Md - 1)
        Dim res As Boolean = BlankBlockRange(0, &H1E, mRep.Md, rmd, blockErr)
        If Not res Then
            If mCancel = False Then
                ReportError("烧录错误", "查空操作失败(EBB00)")
            End If
            Return False
        End If

        ' rmd only loses bits from mRep.Md, so equality means every socket was blank and nothing
        ' is reported.
        If rmd <> mRep.Md Then


            If mAppIni.BlankErase Then
                ' Example: Md &H0F, rmd &H05 gives ok &H05 and erases &H0A; the blank sockets are
                ' put back afterwards, whatever the erase did to the others.
                Dim ok As Integer = mRep.Md And rmd
                mRep.Md = mRep.Md Xor rmd
                If mRep.Md > 0 Then
                    res = EraseNand(Not mAppIni.CheckBadBlock, True)
                End If
                mRep.Md = mRep.Md Or ok

            Else
                Dim newMd As Integer = 0
                For l = 0 To mDev.Md - 1
                    bit = 2 ^ l
                    ' Sockets in a retry run are left to the retry branch below instead of failing
                    ' here.
                    If (mRep.RunByRetry And bit) > 0 Then
                        Continue For
                    End If
                    If (mRep.Md And bit) > 0 And (rmd And bit) = 0 Then
                        ReportError(l, "查空错误", "适配器#" & (l + 1).ToString & ": 查空错误(EBB02)，在块 " & blockErr(l))
                        newMd = newMd Or bit
                        mMdErrorByBlank = mMdErrorByBlank Or bit
                    End If
                Next

                ' newMd is a subset of mRep.Md, so Xor removes exactly the failed sockets.
                mRep.Md = mRep.Md Xor newMd
                If mRep.RunByRetry > 0 Then
                    ' Example: Md &H0F, RunByRetry &H03, rmd &H0D gives nr &H0C, ks &H01 and
                    ' erases only &H02; all three sets are rejoined after the erase.
                    Dim nr As Integer = (mRep.Md Xor mRep.RunByRetry) And rmd
                    Dim ks As Integer = mRep.RunByRetry And rmd
                    mRep.Md = mRep.Md And (mRep.RunByRetry Xor ks)
                    If mRep.Md > 0 Then
                        res = EraseNand(Not mAppIni.CheckBadBlock, True)
                    End If
                    mRep.Md = mRep.Md Or ks Or nr
                End If

            End If
            ' No socket left after the failures and erases fails the whole job.
            If mRep.Md = 0 Then
                ReportError("烧录停止", "查空操作失败(EBBFF)")
                Return False
            End If

            ReportSuccess(lang("查空成功", "Blank check success"), _
                             lang("查空器件完成", "Blank check device success."))
            Return True
        Else
            Return True
        End If
    End Function


#End Region


End Class
