' Marks bad blocks on NAND devices and verifies programmed NAND contents against per-chip buffer
' files, for several sockets at once. Both routines select sockets with bit masks, where socket t
' is bit 2^t. Both read mBBT, a flat per-socket bad block table, to decide which blocks to touch.
' A failing socket is dropped by clearing its bit in the shared mRep.Md, and a routine returns
' False once that mask is empty, on cancel, or on a global error. WriteNandAllBadBlock writes a
' marker into each flagged block; VerifyNand walks each partition in mPart, maps buffer blocks to
' chip blocks around bad blocks by SkipBadBlockMode, and compares them through clsDll.VerifyNand.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ModuleApp
Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Counts flagged blocks per socket, then erases, writes and reads back every flagged block on
    ''' each active socket, checking the readback. Returns True when nothing is flagged or all
    ''' sockets survive, and False on cancel or when every socket has failed.
    ''' </summary>
    Private Function WriteNandAllBadBlock() As Boolean
        ' Only chip 0's geometry is used, so every size below comes from the first chip.
        Dim ChipNum As Integer = 0
        Dim Bw As Integer = mDev.BwNand(ChipNum)
        Dim SizeBlock As Integer = mDev.SizeNandBlock(ChipNum)
        Dim SizePage As Integer = mDev.SizeNandPage(ChipNum)
        Dim SizeMain As Integer = mDev.SizeNandMain(ChipNum)
        ' For example, a 131072-byte block of 2048-byte pages gives 64 pages per block.
        Dim PagesPerBlock As Integer = SizeBlock \ SizePage
        Dim BlocksTotalPerChip As Integer = mDev.SizeNandBlockSum(ChipNum)
        ' With no spare size reported, each page buffer grows by 64 bytes and the block size is
        ' rebuilt from it. SpiNandUnlock(…, False) is called before any write, and the True call
        ' follows on the True returns.
        If mDev.SizeNandSpare(ChipNum) = 0 Then
            SizePage += 64
            SizeBlock = SizePage * PagesPerBlock
            Call SpiNandUnlock(mRep.Md, False)
        End If

        ' One byte address per socket, Int64 so block offsets can pass the Integer range.
        Dim Addr(mDev.Md - 1) As Int64   '兼容到大芯片分区
        Dim t As Integer '适配器序号
        Dim md As Integer '适配器实际编程位
        Dim FailMd As Integer = 0


        '两个循环遍历整个芯片确定是否存在坏块
        For i As Integer = 0 To BlocksTotalPerChip - 1
            For t = 0 To mDev.Md - 1
                ' Socket bit: t = 2 gives md = 4, which is skipped unless bit 4 is set in mRep.Md
                ' (e.g. Md = 5 keeps sockets 0 and 2).
                md = 2 ^ t
                If (mRep.Md And md) = 0 Then Continue For
                ' mBBT holds BlocksTotalPerChip entries per socket back to back, socket t starting
                ' at t * BlocksTotalPerChip. Nonzero marks a bad block. mBadBlocks accumulates and
                ' is not reset here.
                If mBBT(t * BlocksTotalPerChip + i) > 0 Then
                    mBadBlocks(t) += 1
                    FailMd = FailMd Or md
                End If
            Next
        Next
        ' FailMd is nonzero only if some active socket has at least one flagged block.
        If FailMd = 0 Then '没有坏块，不用标记
            If mDev.SizeNandSpare(ChipNum) = 0 Then Call SpiNandUnlock(mRep.Md, True)
            Return True
        End If

        Call ReportStart(Lang("正在校验", "Programing"), "正在检测器件坏块" & CalcAdNo(mRep.Md) & " ...")

        ' Timeout grows with pulse time and block size: PulseNand 100 and a 131072-byte block give
        ' 13107200 \ 20000 + 3000 = 3655. Multiplication binds before integer division.
        Dim npTimeOut As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim err As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, npTimeOut)

        err = clsDll.SetMd(mRep.Md)
        clsDll.op(20, 1)
        Dim EraseStatus(64 - 1) As Byte
        Dim EraseMask(64 - 1) As Byte
        ' New Byte arrays are zero-filled, so apart from the marker bytes copied in next, the
        ' written block is all zeros.
        Dim ChipData(SizeBlock - 1) As Byte
        Dim ChipRead(SizeBlock - 1) As Byte
        Dim MarkTag As Byte() = {&H0, &H0, &H55, &H50, &H4E, &H45, &H57, &H42, &H41, &H44, &H42, &H4C, &H4F, &H43, &H4B, &H31}
        ' The marker goes at the start of page 1 (offset SizePage) and of the last page.
        Array.Copy(MarkTag, 0, ChipData, SizePage, MarkTag.Length)
        Array.Copy(MarkTag, 0, ChipData, SizePage * (PagesPerBlock - 1), MarkTag.Length) '第1、最后一页写BadMark

        For i As Integer = 0 To BlocksTotalPerChip - 1
            ' FailMd is reset per block and collects the sockets marked for this block.
            FailMd = 0
            For t = 0 To mDev.Md - 1
                md = 2 ^ t
                If (mRep.Md And md) = 0 Then Continue For
                If mBBT(t * BlocksTotalPerChip + i) > 0 Then

                    'write the first page of eliminative block and mark bad block
                    FailMd = FailMd Or md
                    ' Only entry t is set; passing just bit md to WriteNand keeps the call to this
                    ' socket.
                    Addr(t) = i * SizeBlock
                    ' The address is shown in bus-width units: with Bw 16, block 3 of 135168 bytes
                    ' gives 405504 \ 2 = 202752, shown as 31800h.
                    Call ReportAlarm("适配器#" & (t + 1).ToString & ": 检测/标志坏块 " & Hex(i) & "h, 地址 " & Hex(i * SizeBlock \ (Bw \ 8)) & "h(x" & Bw.ToString & ")")

                    ' Narrows the DLL to this one socket and chip before erasing, so the write
                    ' does not reach other sockets.
                    Call clsDll.SetMd(md)
                    Call clsDll.op(20, 2 ^ ChipNum)
                    err = clsDll.EraseNandBlock(i, 1, SizeBlock, SizePage, md, EraseMask, EraseStatus)
                    If isCancel(err, "ECM014") Then Return False
                    err = clsDll.WriteNand(ChipData, Addr, SizeBlock, SizePage, md, mRep.Rmd)
                    If isCancel(err, "ECM015") Then Return False
                    err = clsDll.ReadNand(ChipRead, Addr(t), SizeBlock, SizePage, md, mRep.Rmd)
                    If isCancel(err, "ECM016") Then Return False

                    ' After isCancel has let the call through, a non-GOOD read drops only this
                    ' socket, and the run ends once no socket remains.
                    If err <> gRes.GOOD Then
                        ' Clears the socket bit: Md 5 with md 4 gives 5 And 251 = 1.
                        mRep.Md = mRep.Md And (255 - md)
                        Call ReportError(t, "", "适配器#" & (t + 1).ToString & ": 检测/标志坏块错误(EBB03), 在块 " & Hex(i) & "h, 地址 " & Hex(i * SizeBlock \ (Bw \ 8)) & "h(x" & Bw.ToString & ")")
                        If mRep.Md = 0 Then
                            ReportError("编程失败", "编程器件失败(EBB04)")
                            Return False
                        End If
                    End If
                    ' The mark counts as written when the byte at offset SizeMain in the first
                    ' page and at the same offset in the last page both read back as zero.
                    If ChipRead(SizeMain) = 0 And ChipRead(SizeMain + SizePage * (PagesPerBlock - 1)) = 0 Then
                        Continue For
                    End If
                    mRep.Md = mRep.Md And (255 - md)
                    Call ReportError(t, "", "适配器#" & (t + 1).ToString & ": 标志坏块错误(EBB05), 在块 " & Hex(i) & "h, 地址 " & Hex(i * SizeBlock \ (Bw \ 8)) & "h(x" & Bw.ToString & ")")

                    If mRep.Md = 0 Then
                        ReportError("编程失败", "编程器件失败(EBB06)")
                        Return False
                    End If
                End If
            Next
        Next
        ' Unlocks for all surviving sockets when the spare size is zero or internal ECC is
        ' enabled.
        If mDev.SizeNandSpare(ChipNum) = 0 Or mAppIni.IntEccEnable Then Call SpiNandUnlock(mRep.Md, True)
        Return True
    End Function

    ''' <summary>
    ''' 校验 SPI Nand
    ''' </summary>
    ''' <returns>True=成功；False=失败</returns>
    Private Function VerifyNand(ByVal AccessUserBlocks As Boolean, ByVal SpareDataWithEcc As Boolean) As Boolean
        ' Main-area-only comparison applies only when the caller asks for it, the INI enables
        ' internal ECC and the chip has a spare area. In that case spare bytes are left out of
        ' both buffer and chip data.
        Dim OnlyIgnoreUserEcc As Boolean = (SpareDataWithEcc And mAppIni.IntEccEnable) And mDev.SizeNandSpare(0) > 0
        Dim Text As String = ""
        If OnlyIgnoreUserEcc Then
            Text += ", 忽略 Internal ECC Code"
        End If
        Call ReportStart(Lang("正在校验", "Verifying"), "正在校验器件" & CalcAdNo(mRep.Md) & Text & " ...")
        ' Same timeout formula as the marking routine, from chip 0's block size.
        Dim npTimeOut As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim err As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, npTimeOut)
        err = clsDll.SetMd(mRep.Md)

        Dim Prog As Integer, Percent As Integer, ChipNum As Integer, md As Integer, i As Integer
        Dim SizeBlock As Integer, SizePage As Integer, PagesPerBlock As Integer, SizeMain As Integer, BlocksTotalPerChip As Integer, SizeSpare As Integer, Bw As Integer, SizeBlockFile As Integer
        Dim md2 As Integer
        ' SizeBlock and SizePage are still 0 here, so these arrays start empty. They are
        ' re-dimensioned only on the main-area path, which is the only path that uses them.
        Dim AddrFile As Int64, SectorBytes(SizeBlock - 1) As Byte, MapBytes(SizePage - 1) As Byte    '兼容到芯片分区
        Dim ChipBlock As Integer, BlockTotal As Integer
        Dim Addr(mDev.Md - 1) As Int64, AddrChip(mDev.Md - 1) As Int64 '兼容到芯片分区
        Dim b As Integer
        Dim AddrBadCount(mDev.Md - 1) As Integer
        Dim AddrBadIgnoreAll As String() = New String(0) {}
        ' One list per socket of skipped or ignored block numbers in hex. It grows across all
        ' partitions and chips and feeds the closing summary.
        Dim AddrBadIgnoreListByte(mDev.Md - 1) As ArrayList
        Dim AddrBadIgnoreListStr As New ArrayList
        Dim SwByte As Integer
        Dim SwBit As Integer
        Dim bufferfilestream As FileStream
        Dim Text2 As String

        For i = 0 To mDev.Md - 1
            AddrBadIgnoreListByte(i) = New ArrayList
        Next

        ' SwBit and SwByte go through to clsDll.VerifyNand unchanged, except that StopBySwapBits
        ' forces SwBit to 0.
        SwByte = mAppIni.SwByte
        SwBit = mAppIni.SwBit
        If mAppIni.StopBySwapBits Then SwBit = 0

        ChipNum = 0
        ' Each chip has its own buffer file Buffer<n>.buf under BufferPath. The file for chip 0 is
        ' opened before the Try and the others inside the loop.
        bufferfilestream = New FileStream(mOpt.BufferPath & "\Buffer" & ChipNum.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
        clsDll.op(20, 2 ^ ChipNum)

        Try
            ' Chips are processed in order, one buffer file and one chip-select operation each.
            For ChipNum = 0 To UBound(mDev.SizeNand)
                If ChipNum > 0 Then
                    bufferfilestream = New FileStream(mOpt.BufferPath & "\Buffer" & ChipNum.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
                    clsDll.op(20, 2 ^ ChipNum)
                End If
                Bw = mDev.BwNand(ChipNum)
                SizeMain = mDev.SizeNandMain(ChipNum)
                SizeSpare = mDev.SizeNandSpare(ChipNum)
                SizePage = mDev.SizeNandPage(ChipNum)
                SizeBlock = mDev.SizeNandBlock(ChipNum)
                BlocksTotalPerChip = mDev.SizeNandBlockSum(ChipNum)
                PagesPerBlock = SizeBlock \ SizePage
                ' SizeBlockFile keeps the full page-plus-spare block size, because the buffer file
                ' is always laid out with spare bytes even when SizeBlock is shrunk below.
                SizeBlockFile = SizeBlock
                If OnlyIgnoreUserEcc Then
                    SizeSpare = 0
                    SizePage = SizeMain
                    SizeBlock = SizePage * PagesPerBlock
                    ' Example: 2112-byte pages with 2048 main give a 131072-byte compare block
                    ' over 64 pages.
                    ReDim SectorBytes(SizeBlock - 1), MapBytes(SizePage - 1)
                End If
                Dim strChip As String = ""

                ' Each partition takes six integers in mPart: start block, end block, block count,
                ' an entry not read here, bad block limit, and first buffer block.
                For PartId As Integer = 0 To mPart.Length \ 6 - 1
                    Dim PartStart As Integer = mPart(6 * PartId)
                    Dim PartEnd As Integer = mPart(1 + 6 * PartId)
                    Dim PartBlocks As Integer = mPart(2 + 6 * PartId)
                    Dim BlockCountBadMax As Integer = mPart(4 + 6 * PartId)
                    Dim BufBlock As Integer = mPart(5 + 6 * PartId)

                    ' With BadBlockMaxByPart set, the INI's per-partition limit replaces the one
                    ' stored in mPart.
                    If mAppIni.BadBlockMaxByPart Then BlockCountBadMax = mAppIni.BadBlockMaxCoundByPart(PartId)

                    ' PartBlocks is the block count. With 0 the exit test BlockTotal =
                    ' PartBlocks would never hold after the first increment.
                    If PartBlocks = 0 Then
                        Call ReportAlarm("   Skip blank partition " & PartId.ToString)
                        Continue For
                    End If

                    ' Counters and positions restart per partition, but AddrBadIgnoreListByte does
                    ' not. The limit check counts this partition's skips in AddrBadCount, and the
                    ' alarm at exactly 3 entries fires at most once per socket.
                    BlockTotal = 0
                    For b = 0 To mDev.Md - 1
                        AddrBadCount(b) = 0
                        AddrChip(b) = PartStart
                        ' CLng keeps the product in Int64: block 16384 × 135168 = 2,214,592,512 is
                        ' past the Integer maximum.
                        Addr(b) = CLng(PartStart) * SizeBlock
                    Next

                    Do
                        'Skip the bad block automatically, if find a bad block, please multiplicate the block with first good block.
                        Percent = ((BufBlock * 100) / BlocksTotalPerChip)
                        If Percent > 100 Then Percent = 100
                        If Prog <> Percent Then
                            Prog = Percent
                            mRep.Prog = Percent
                            Call Report()
                        End If

                        ' md is this block's working mask. Clearing a bit in md skips a socket for
                        ' this block only, while clearing it in mRep.Md fails the socket for good.
                        md = mRep.Md

                        ' In Hardcopy mode chip and buffer positions stay aligned. A bad chip
                        ' block leaves that socket out of this one comparison and is recorded,
                        ' with no limit check.
                        If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                            For b = 0 To mDev.Md - 1
                                md2 = 2 ^ b
                                If (md And md2) = 0 Then Continue For
                                ChipBlock = AddrChip(b)
                                If mBBT(b * BlocksTotalPerChip + ChipBlock) > 0 Then
                                    md = md And (255 - md2)
                                    AddrBadCount(b) += 1
                                    AddrBadIgnoreListByte(b).Add(Hex(ChipBlock))
                                Else
                                    Addr(b) = CLng(AddrChip(b)) * SizeBlock
                                End If
                            Next
                        Else
                            ' Modes 0 and 1 skip bad blocks by writing the data to the next good
                            ' block up to PartEnd. Each socket's chip position then runs
                            ' ahead of BufBlock by its own skip count.
                            For b = 0 To mDev.Md - 1
                                md2 = 2 ^ b
                                If (md And md2) = 0 Then Continue For
                                ' Searches forward from the socket's current position up to
                                ' PartEnd for the first block mBBT marks good.
                                For ChipBlock = AddrChip(b) To PartEnd
                                    If mBBT(b * BlocksTotalPerChip + ChipBlock) = 0 Then
                                        AddrChip(b) = ChipBlock
                                        Addr(b) = CLng(ChipBlock) * SizeBlock
                                        Exit For
                                    ElseIf Not CheckGoodBlockOn(b, strChip) Then
                                        md = md And (255 - md2)
                                        mRep.Md = mRep.Md And (255 - md2)        '失败必须终止
                                        ReportError(b, "", "适配器#" & (b + 1).ToString & ": 编程错误(EVP01), 检测到芯片 [必须保证好块的区域] 含有坏块, 在块 " & strChip)

                                        mRep.Log = mRep.Info
                                        mRep.Tip(b) = mRep.Info
                                        mRep.Res(b) = gRes.gError          '失败
                                        mRep.Color = gColor.DARKGRAY
                                        Call Report()                      '继续循环比较

                                        If mRep.Md = 0 Then
                                            ReportError("编程失败", "编程器件失败(EVP02)")
                                            bufferfilestream.Close()
                                            Return False
                                        Else
                                            Exit For    '不中止当前Pipe
                                        End If

                                    Else
                                        ' Each skip counts toward this partition's limit and is
                                        ' logged per site in mass mode, or to the normal log
                                        ' otherwise.
                                        AddrBadCount(b) += 1
                                        AddrBadIgnoreListByte(b).Add(Hex(ChipBlock))
                                        If mRep.MassMode Then
                                            SaveLogSite(mRep.AppId, "适配器#" & (b + 1).ToString & ": 跳过坏块, 在块 " & ChipBlock & "(" & Hex(ChipBlock) & "h).")
                                        Else
                                            SaveLogNormal("适配器#" & (b + 1).ToString & ": 跳过坏块, 在块 " & ChipBlock & "(" & Hex(ChipBlock) & "h).")
                                        End If
                                        If AddrBadIgnoreListByte(b).Count = 3 Then
                                            ReportAlarm("适配器#" & (b + 1).ToString & ": 跳过坏块, 在块 " & AddrBadIgnoreListByte(b).Item(0).ToString & "h," &
                                                AddrBadIgnoreListByte(b).Item(1).ToString & "h," &
                                                AddrBadIgnoreListByte(b).Item(2).ToString & "h...")
                                        End If

                                        ' The limit is exceeded on the first skip past the
                                        ' maximum: with a limit of 2, the third skip in the
                                        ' partition fails the socket.
                                        If AddrBadCount(b) > BlockCountBadMax Then
                                            md = md And (255 - md2)
                                            mRep.Md = mRep.Md And (255 - md2)           '失败必须终止
                                            ReportError(b, "", "适配器#" & (b + 1).ToString & ": 校验错误(EVP03), 在块 " & ChipBlock.ToString & "(" & Hex(ChipBlock) & "h), " & "所在分区" & PartId.ToString & " 坏块超限(" & AddrBadIgnoreListByte(b).Count.ToString & ">" & BlockCountBadMax.ToString & ")!")

                                            If mRep.Md = 0 Then
                                                ReportError("校验失败", "校验器件失败(EVP04)")
                                                bufferfilestream.Close()
                                                Return False
                                            Else
                                                Exit For    '不中止当前Pipe
                                            End If
                                        End If

                                        ' A bad last block leaves no spare block for this buffer
                                        ' block. Partition mode fails the socket outright; Skip
                                        ' mode fails it only when blocks plus skips exceed
                                        ' mDBT_Count (100 + 5 > 104 fails).
                                        If ChipBlock = PartEnd Then       '在chip的最后一块
                                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                                md = md And (255 - md2)
                                                mRep.Md = mRep.Md And (255 - md2)           '失败必须终止
                                                ReportError(b, "", "适配器#" & (b + 1).ToString & ": 校验错误(EVP13), 在块 " & ChipBlock.ToString & "(" & Hex(ChipBlock) & "h), 芯片所在分区" & PartId.ToString & " 末块(" & Hex(ChipBlock) & "h)为坏块, 已没空闲块校验数据块(" & Hex(BufBlock) & "h)!")

                                                If mRep.Md = 0 Then
                                                    ReportError("校验失败", "校验器件失败(EVP014)")
                                                    bufferfilestream.Close()
                                                    Return False
                                                Else
                                                    Exit For    '不中止当前Pipe
                                                End If
                                            ElseIf mAppIni.SkipBadBlockMode = gBadBlockMode.Skip Then
                                                If PartBlocks + AddrBadCount(b) > mDBT_Count Then
                                                    md = md And (255 - md2)
                                                    mRep.Md = mRep.Md And (255 - md2)
                                                    ReportError(b, "", "适配器#" & (b + 1).ToString & ": 校验错误(EVP23), 在块 " & ChipBlock.ToString & "(" & Hex(ChipBlock) & "h), 末块(" & Hex(ChipBlock) & "h)为坏块，并且坏块数目共 " & AddrBadIgnoreListByte(b).Count.ToString & "块, 已没空闲块校验有效数据块(共 " & mDBT_Count.ToString & "块)!")
                                                    If mRep.Md = 0 Then
                                                        ReportError("校验失败", "校验器件失败(EVP024)")
                                                        bufferfilestream.Close()
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                            ' Ends the search for this socket at the partition's
                                            ' last block.
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' ChipBlock can exceed PartEnd only when the search loop
                                ' ran zero times, since every last pass (block PartEnd)
                                ' leaves by Exit For or Return. So this drops a socket already
                                ' past the partition end, for this block only.
                                If ChipBlock > PartEnd Then
                                    md = md And (255 - md2)
                                    If md = 0 Then Exit For
                                End If
                            Next
                        End If
                        ' The block still counts toward PartBlocks when no socket is left to
                        ' compare.
                        If md > 0 Then
                            ' The buffer offset always uses the file's full block size, whatever
                            ' SizeBlock is.
                            AddrFile = CLng(BufBlock) * SizeBlockFile
                            If OnlyIgnoreUserEcc Then
                                For ChipBlock = 0 To PagesPerBlock - 1
                                    ' On the main-area path, page k is read from offset AddrFile +
                                    ' k × full page size and packed at k × SizeMain. For example,
                                    ' page 2 of 2112-byte pages is read at +4224 and stored at
                                    ' 4096.
                                    bufferfilestream.Seek(AddrFile + ChipBlock * mDev.SizeNandPage(ChipNum), SeekOrigin.Begin)
                                    bufferfilestream.Read(MapBytes, 0, SizePage)
                                    Array.Copy(MapBytes, 0, SectorBytes, SizePage * ChipBlock, SizePage)
                                Next
                                err = clsDll.VerifyNand(SectorBytes, Addr, SizeBlock, SizePage, md, mRep.Rmd, SwBit, SwByte)
                            Else
                                ' Without the main-area path, the DLL reads the full block
                                ' straight from the stream at AddrFile.
                                err = clsDll.VerifyNand(bufferfilestream, AddrFile, Addr, SizeBlock, SizePage, md, mRep.Rmd, SwBit, SwByte)
                            End If
                            If isCancel(err, "ECM030") Then
                                bufferfilestream.Close()
                                Return False
                            End If
                            ' A non-GOOD result other than cancel ends the whole verify for every
                            ' socket, unlike the per-socket failures below.
                            If err <> gRes.GOOD Then
                                bufferfilestream.Close()
                                ReportError("校验失败", "校验失败(EVP05), 在缓冲区块 " & BufBlock.ToString & "(" & Hex(BufBlock) & "h), 地址 " & Hex(BufBlock * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0).ToString & ").   (" & Now.ToString & ")")
                                Return False
                            End If

                            For b = 0 To mDev.Md - 1
                                md2 = 2 ^ b
                                If (md And md2) = 0 Then Continue For
                                ' mRep.Rmd is read after the call as the pass mask. Each compared
                                ' socket whose bit is clear there fails with EVP06.
                                If (mRep.Rmd And md2) > 0 Then Continue For    '写通过继续执行
                                mRep.Md = mRep.Md And (255 - md2)
                                ReportError(b, "校验错误", "适配器#" & (b + 1).ToString & ": 校验错误(EVP06), 在块 " & AddrChip(b).ToString & "(" & Hex(AddrChip(b)) & "h), 地址" & Hex(AddrChip(b) * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & "). bufferblock=" & Hex(BufBlock) & "h 0x" & Hex(BufBlock * mDev.SizeNandBlock(0)))
                                If mRep.Md = 0 Then
                                    ReportError("校验失败", "校验器件失败(EVP07)")
                                    bufferfilestream.Close()
                                    Return False
                                End If
                            Next
                        End If
                        ' Every pass counts, including blocks no socket compared, so exactly
                        ' PartBlocks buffer blocks are consumed.
                        BlockTotal += 1
                        If BlockTotal = PartBlocks Then Exit Do

                        '-------------------------------------------------
                        BufBlock += 1
                        For b = 0 To mDev.Md - 1
                            If (mRep.Md And CInt(2 ^ b)) = 0 Then Continue For
                            AddrChip(b) += 1
                            ' Running off the chip's last block aborts everything in Partition
                            ' mode. Otherwise it only drops the socket from this pass's mask and
                            ' leaves the partition once none remain.
                            If AddrChip(b) >= BlocksTotalPerChip Then
                                If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                    ReportError("校验失败", "校验器件失败(EVP08)")
                                    bufferfilestream.Close()
                                    Return False
                                Else
                                    md = md And (255 - CInt(2 ^ b))
                                    If md = 0 Then Exit Do
                                End If
                            End If
                        Next
                        '-----------------------------------------
                    Loop
                Next    'Next PartId


                ' Closes this chip's buffer before the next chip opens its own file.
                bufferfilestream.Close()

                For b = 0 To mDev.Md - 1
                    If (mRep.Md And CInt(2 ^ b)) = 0 Then Continue For '跳过失败适配器
                    If AddrBadIgnoreListByte(b) Is Nothing Then
                        Continue For
                    ElseIf AddrBadIgnoreListByte(b).Count > 0 Then
                        ReDim AddrBadIgnoreAll(AddrBadIgnoreListByte(b).Count - 1)
                        For i = 0 To AddrBadIgnoreListByte(b).Count - 1
                            AddrBadIgnoreAll(i) = AddrBadIgnoreListByte(b).Item(i).ToString & "h"
                        Next
                        ' Long lists are shortened: with 12 entries the text holds the first 8,
                        ' then "...", then the 12th.
                        If AddrBadIgnoreListByte(b).Count > 10 Then
                            Text2 = String.Join(",", AddrBadIgnoreAll, 0, 8) & "..." & AddrBadIgnoreListByte(b).Item(AddrBadIgnoreListByte(b).Count - 1).ToString & "h."
                        Else
                            Text2 = String.Join(",", AddrBadIgnoreAll) & "."
                        End If
                        ' The wording differs only by mode: Hardcopy says blocks were ignored,
                        ' other modes say they were skipped.
                        If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then     '忽略坏块数
                            ReportAlarm("适配器#" & (b + 1).ToString & ": 忽略芯片坏块数目共 " & AddrBadIgnoreListByte(b).Count.ToString & "块: " & Text2)
                        Else
                            ReportAlarm("适配器#" & (b + 1).ToString & ": 跳过芯片坏块数目共 " & AddrBadIgnoreListByte(b).Count.ToString & "块: " & Text2)
                        End If
                    End If
                Next
            Next
            ' Success is reported once, after every chip and partition has been checked with at
            ' least one socket left.
            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功", "Verify device success."))
            Return True
        Catch ex As Exception
            ' Any exception, including a missing buffer file for a later chip, closes the current
            ' stream, clears every socket from mRep.Md and reports the full exception text.
            If bufferfilestream IsNot Nothing Then bufferfilestream.Close()
            mRep.Md = 0
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误(EVPFF)", "Verify device error(EVPFF).") & vbCrLf & ex.ToString)
            Return False
        End Try
    End Function

End Class
