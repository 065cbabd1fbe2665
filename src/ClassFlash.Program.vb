Option Strict Off
Option Explicit On

Partial Friend Class ClassFlash

    '-----BadBlock Mark

    '----Rd Parameter

    ''' <summary>
    ''' Writes every chip-enable's buffer file to all adapters in mRep.Md, one partition at a time.
    ''' It returns False once no adapter is left, on a hard device error, on cancel or on an
    ''' exception. Bit i of any mask (workMd, mRep.Md, mRep.Rmd) stands for adapter i+1.
    ''' </summary>
    Private Function WriteNand(ByVal verifyByBlock As Boolean, ByVal AccessUserBlocks As Boolean) As Boolean
        Dim lastProg, bit, workMd, verifyMd, pageSize, blockSize, eccMainSize, eccBlockSize As Integer
        ' Main-only verify is used only when verifying by block with internal ECC on and chip 0
        ' having a spare area.
        Dim skipIntEcc As Boolean = verifyByBlock And mAppIni.IntEccEnable And mDev.SizeNandSpare(0) > 0
        Dim info As String = ""
        If verifyByBlock Then
            info &= ", 内含逐块校验"
            If skipIntEcc Then info &= "(忽略 Internal ECC Code)"
        End If
        ReportStart(Lang("正在编程", "Programing"), "正在编程器件" & CalcAdNo(mRep.Md) & info & " ...")

        ' Example: PulseNand 200 and a 135168-byte block give 200 * 135168 \ 20000 + 3000 = 4351.
        ' Only chip 0's block size is used.
        Dim timeOut As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000)
        Dim res As UP2013Module.ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeOut)
        res = clsDll.SetMd(mRep.Md)

        Dim prog, i, retryMd, newBadMd, ce, busWidth, mainSize, spareSize, blockSum, pagesPerBlock, blockBytes As Integer
        Dim bufOffset As Long
        Dim eccBuf(blockSize - 1) As Byte
        Dim pageBuf(pageSize - 1) As Byte
        Dim eccPage, blk, bufBlock As Integer
        Dim chipBlock(mDev.Md - 1) As Long
        Dim chipAddr(mDev.Md - 1) As Long
        Dim doneCount As Integer
        Dim badCount(mDev.Md - 1) As Integer
        Dim swByte As Integer = mAppIni.SwByte
        Dim swBit As Integer = mAppIni.SwBit
        If mAppIni.StopBySwapBits Then swBit = 0

        newBadMd = 0
        ce = 0
        ' Buffer0 is opened before the Try, so a missing file raises to the caller instead of
        ' being reported as EWPFF.
        Dim fs As System.IO.FileStream = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString() & ".buf", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        ' op 20 with 2^ce selects the chip enable whose data is written next. Each chip enable has
        ' its own Buffer<ce>.buf.
        clsDll.op(20, CInt(2 ^ ce))
        Try
            For ce = 0 To UBound(mDev.SizeNand)
                If ce > 0 Then
                    fs = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString() & ".buf", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    clsDll.op(20, CInt(2 ^ ce))
                End If
                busWidth = CInt(mDev.BwNand(ce))
                mainSize = CInt(mDev.SizeNandMain(ce))
                spareSize = CInt(mDev.SizeNandSpare(ce))
                pageSize = CInt(mDev.SizeNandPage(ce))
                blockSize = CInt(mDev.SizeNandBlock(ce))
                blockSum = CInt(mDev.SizeNandBlockSum(ce))
                pagesPerBlock = blockSize \ pageSize
                blockBytes = blockSize
                If skipIntEcc Then
                    eccPage = 0
                    eccMainSize = mainSize
                    ' For example, 2112-byte pages with 2048 main bytes and 135168-byte blocks
                    ' give 64 pages, so each verify compares 131072 bytes.
                    eccBlockSize = eccMainSize * pagesPerBlock
                    ReDim eccBuf(eccBlockSize - 1)
                    ReDim pageBuf(eccMainSize - 1)
                End If

                Dim listText As String = ""
                Dim badList(mDev.Md - 1) As ArrayList
                Dim newBadList(mDev.Md - 1) As ArrayList
                Dim blankList As New ArrayList
                Dim partStart, partEnd, partBlocks, partReserved, badMax, part, partCount As Integer
                Dim texts() As String
                For i = 0 To mDev.Md - 1
                    badList(i) = New ArrayList
                    newBadList(i) = New ArrayList
                Next
                ' mPart holds six integers per partition: start block, end block, block count,
                ' reserved, bad block limit and first buffer block. Any trailing values short of
                ' six are ignored.
                partCount = mPart.Length \ 6 - 1
                Dim nextBlock As Boolean
                For part = 0 To partCount
                    partStart = mPart(6 * part)
                    partEnd = mPart(1 + 6 * part)
                    partBlocks = mPart(2 + 6 * part)
                    partReserved = mPart(3 + 6 * part)
                    badMax = mPart(4 + 6 * part)
                    bufBlock = mPart(5 + 6 * part)
                    ' The per-partition limit from the ini file replaces the limit stored in
                    ' mPart.
                    If mAppIni.BadBlockMaxByPart Then badMax = mAppIni.BadBlockMaxCoundByPart(part)
                    ' A partition with no blocks to write is reported and passed over, without
                    ' touching chip positions.
                    If partBlocks = 0 Then
                        ReportAlarm("Skip blank partition " & part.ToString() & ", block " & partStart.ToString() & " - " & partEnd.ToString() & ".")
                    Else
                        doneCount = 0
                        For i = 0 To mDev.Md - 1
                            badCount(i) = 0
                            chipBlock(i) = partStart
                            ' Chip addresses are byte addresses: block number times block size in
                            ' bytes.
                            chipAddr(i) = CLng(partStart) * blockSize
                        Next
                        nextBlock = True
                        Do
                            ' Progress is the buffer position within the current chip, rounded by
                            ' CInt. For example, 512 of 2048 blocks gives 25. It starts again from
                            ' low values for each chip enable.
                            prog = CInt(bufBlock * 100 / blockSum)
                            If lastProg <> prog Then
                                lastProg = prog
                                mRep.Prog = prog
                                Report()
                            End If
                            ' nextBlock False means the same buffer block is being written again
                            ' for a subset of adapters, so workMd keeps that subset instead of
                            ' being reset.
                            If nextBlock Then workMd = mRep.Md

                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                                For i = 0 To mDev.Md - 1
                                    bit = CInt(2 ^ i)
                                    If (workMd And bit) = 0 Then Continue For
                                    blk = CInt(chipBlock(i))
                                    chipAddr(i) = CLng(blk) * blockSize
                                    ' mBBT is flat, adapter-major: entry i * blockSum + blk, where
                                    ' nonzero means bad.
                                    If mBBT(i * blockSum + blk) > 0 Then
                                        ' Mode 2 does not skip bad blocks. The adapter just sits
                                        ' out this buffer block, so chip and buffer blocks stay
                                        ' one to one and the bad count never fails an adapter.
                                        workMd = workMd And (255 - bit)
                                        badCount(i) += 1
                                        badList(i).Add(Hex(blk))
                                        ' The list is shown once, when the third bad block is
                                        ' found, so the report is not flooded.
                                        If badList(i).Count = 3 Then ReportAlarm("适配器#" & (i + 1).ToString() & ": 忽略坏块, 在块 " & badList(i)(0).ToString() & "h," & badList(i)(1).ToString() & "h," & badList(i)(2).ToString() & "h...")
                                    End If
                                Next
                            Else
                                For i = 0 To mDev.Md - 1
                                    bit = CInt(2 ^ i)
                                    If (workMd And bit) = 0 Then Continue For
                                    ' Modes 0 and 1 scan forward from the adapter's current block
                                    ' to the first good block within the partition. Every bad
                                    ' block passed shifts all later data on that chip by one
                                    ' block.
                                    For blk = CInt(chipBlock(i)) To partEnd
                                        If mBBT(i * blockSum + blk) = 0 Then
                                            chipBlock(i) = blk
                                            chipAddr(i) = CLng(blk) * blockSize
                                            Exit For
                                        End If
                                        badCount(i) += 1
                                        badList(i).Add(Hex(blk))
                                        If mRep.MassMode Then
                                            SaveLogSite(mRep.AppId, "适配器#" & (i + 1).ToString() & ": 跳过坏块, 在块 " & blk & "(" & Hex(blk) & "h).")
                                        Else
                                            SaveLogNormal("适配器#" & (i + 1).ToString() & ": 跳过坏块, 在块 " & blk & "(" & Hex(blk) & "h).")
                                        End If
                                        If badList(i).Count = 3 Then ReportAlarm("适配器#" & (i + 1).ToString() & ": 跳过坏块, 在块 " & badList(i)(0).ToString() & "h," & badList(i)(1).ToString() & "h," & badList(i)(2).ToString() & "h...")
                                        ' badList holds every bad block this chip has had in
                                        ' earlier partitions as well, while badCount restarts each
                                        ' partition. The limit is checked against this partition's
                                        ' count, and the message shows both as list/count.
                                        If badCount(i) > badMax Then
                                            ' Clearing the bit in mRep.Md drops the adapter for
                                            ' the rest of the run, not just this block. 255 - bit
                                            ' also clears any bit above 7, so masks carry at most
                                            ' eight adapters.
                                            workMd = workMd And (255 - bit)
                                            mRep.Md = mRep.Md And (255 - bit)
                                            ReportError(i, "编程错误", "适配器#" & (i + 1).ToString() & ": 编程错误(EWP03), 在块 " & blk.ToString() & "(" & Hex(blk) & "h), 所在分区" & part.ToString() & " 坏块超限(" & badList(i).Count.ToString() & "/" & badCount(i).ToString() & ">" & badMax.ToString() & ")!")
                                            If mRep.Md = 0 Then
                                                ReportError("编程失败", "编程器件失败(EWP04)")
                                                fs.Close()
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                        If blk = partEnd Then
                                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                                workMd = workMd And (255 - bit)
                                                mRep.Md = mRep.Md And (255 - bit)
                                                ReportError(i, "编程错误", "适配器#" & (i + 1).ToString() & ": 编程错误(EWP05), 在块 " & blk.ToString() & "(" & Hex(blk) & "h), 芯片所在分区" & part.ToString() & " 末块(" & Hex(blk) & "h)为坏块, 已没空闲块写入数据块(" & Hex(bufBlock) & "h)!")
                                                If mRep.Md = 0 Then
                                                    ReportError("编程失败", "编程器件失败(EWP06)")
                                                    fs.Close()
                                                    Return False
                                                End If
                                                Exit For
                                            End If
                                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Skip Then
                                                ' Mode 0 only fails a bad last block when the
                                                ' partition's blocks plus the bad blocks skipped in
                                                ' it exceed mDBT_Count. Otherwise the scan simply
                                                ' runs out.
                                                If partBlocks + badCount(i) > mDBT_Count Then
                                                    workMd = workMd And (255 - bit)
                                                    mRep.Md = mRep.Md And (255 - bit)
                                                    ReportError(i, "", "适配器#" & (i + 1).ToString() & ": 编程错误(EWP23), 在块 " & blk.ToString() & "(" & Hex(blk) & "h), 末块(" & Hex(blk) & "h)为坏块，并且坏块数目共 " & badList(i).Count.ToString() & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count.ToString() & "块)!")
                                                    If mRep.Md = 0 Then
                                                        ReportError("编程失败", "编程器件失败(EWP024)")
                                                        fs.Close()
                                                        Return False
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                        ' Only the first good-block range from the ini file is
                                        ' checked.
                                        If mAppIni.StopByGoodBlocks And (blk >= mAppIni.GoodBlockStart(0) And blk <= mAppIni.GoodBlockEnd(0)) Then
                                            workMd = workMd And (255 - bit)
                                            mRep.Md = mRep.Md And (255 - bit)
                                            ReportError(i, "", "适配器#" & (i + 1).ToString() & ": 编程错误(EWP14), 在块 " & blk.ToString() & "(" & Hex(blk) & "h), 位于 [必须保证好块的区域]!")
                                            If mRep.Md = 0 Then
                                                ReportError("编程失败", "编程器件失败(EWP014)")
                                                fs.Close()
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    ' When the scan runs past partEnd without finding a good
                                    ' block, blk ends at partEnd + 1. The adapter then sits out
                                    ' this block but stays in mRep.Md.
                                    If blk > partEnd Then
                                        workMd = workMd And (255 - bit)
                                        If workMd = 0 And nextBlock Then Exit Do
                                    End If
                                Next
                            End If

                            If Not mAppIni.WriteBlankBlock Then
                                ' A value of 255 marks the buffer block as blank. It is counted as
                                ' done and both buffer and chip positions move on without writing,
                                ' so later blocks keep their placement.
                                If mParData00FF01(ce, bufBlock) = 255 Then
                                    blankList.Add(Hex(bufBlock))
                                    doneCount += 1
                                    ' The partition ends once partBlocks buffer blocks are done,
                                    ' counting blank blocks left out.
                                    If doneCount = partBlocks Then Exit Do
                                    bufBlock += 1
                                    ' Reaching the end of the buffer ends the partition even if
                                    ' fewer than partBlocks blocks are done.
                                    If bufBlock = blockSum Then
                                        ReportAlarm("Ignore blank block in last block " & bufBlock.ToString() & "(" & Hex(bufBlock) & "h).")
                                        Exit Do
                                    End If
                                    For i = 0 To mDev.Md - 1
                                        If (mRep.Md And CInt(2 ^ i)) = 0 Then Continue For
                                        chipBlock(i) += 1
                                        ' A chip that runs out of blocks fails the whole run in
                                        ' mode 1. In other modes it only leaves the current
                                        ' workMd.
                                        If chipBlock(i) >= blockSum Then
                                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                                ReportError("编程失败", "编程器件失败(EWP013)")
                                                fs.Close()
                                                Return False
                                            End If
                                            workMd = workMd And (255 - CInt(2 ^ i))
                                            If workMd = 0 Then Exit Do
                                        End If
                                    Next
                                    Continue Do
                                End If
                            End If

                            nextBlock = True
                            If workMd > 0 Then
                                ' The chip's data starts at bufBlock * blockSize in its own buffer
                                ' file. mRep.Rmd comes back with a bit set for each adapter that
                                ' took the block.
                                res = clsDll.WriteNand(fs, CLng(bufBlock) * blockSize, chipAddr, blockSize, pageSize, workMd, mRep.Rmd)
                                If isCancel(res, "ECM022") Then
                                    fs.Close()
                                    Return False
                                End If
                                ' A warning counts as success here. Per-adapter results are read
                                ' from mRep.Rmd below.
                                If res = UP2013Module.ModuleDLL.gRes.Warning Then res = UP2013Module.ModuleDLL.gRes.Success
                                If res <> UP2013Module.ModuleDLL.gRes.Success Then
                                    ' The address is in bus words. For example, block 3 of 135168
                                    ' bytes on an x16 bus gives 3 * 135168 \ 2 = 202752 = 31800h.
                                    ReportError("编程失败", "编程器件失败(EWP05), 在缓冲区块 " & Hex(bufBlock) & "h, 地址 " & Hex(bufBlock * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").   (" & Now.ToString() & ")")
                                    fs.Close()
                                    Return False
                                End If

                                newBadMd = 0
                                For i = 0 To mDev.Md - 1
                                    bit = CInt(2 ^ i)
                                    If (workMd And bit) = 0 Then Continue For
                                    ' An adapter that was written but is missing from mRep.Rmd is
                                    ' flagged as a new bad block. This only happens when verifying
                                    ' by block; otherwise a failed write is not acted on here.
                                    If (mRep.Rmd And bit) > 0 Then Continue For
                                    If verifyByBlock Then
                                        ReportAlarm("适配器#" & (i + 1).ToString() & ": Will be mark new bad block " & chipBlock(i).ToString() & "(" & Hex(chipBlock(i)) & "h)")
                                        newBadMd = newBadMd Or bit
                                    End If
                                Next

                                If Not verifyByBlock Then
                                    doneCount += 1
                                    If doneCount = partBlocks Then Exit Do
                                    bufBlock += 1
                                    For i = 0 To mDev.Md - 1
                                        If (mRep.Md And CInt(2 ^ i)) = 0 Then Continue For
                                        chipBlock(i) += 1
                                        If chipBlock(i) >= blockSum Then
                                            If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                                ReportError("编程失败", "编程器件失败(EWP08)")
                                                fs.Close()
                                                Return False
                                            End If
                                            workMd = workMd And (255 - CInt(2 ^ i))
                                            If workMd = 0 Then Exit Do
                                        End If
                                    Next
                                    Continue Do
                                End If

                                bufOffset = CLng(bufBlock) * blockBytes
                                ' Only the main bytes of each page are gathered into one buffer,
                                ' so the spare bytes, where the chip's internal ECC is written,
                                ' are left out of the compare.
                                If skipIntEcc Then
                                    ' blk is reused here as the page index. The chip block number
                                    ' stays in chipBlock.
                                    For blk = 0 To pagesPerBlock - 1
                                        fs.Seek(bufOffset + blk * pageSize, System.IO.SeekOrigin.Begin)
                                        fs.Read(pageBuf, 0, eccMainSize)
                                        Array.Copy(pageBuf, 0, eccBuf, eccMainSize * blk, eccMainSize)
                                    Next
                                    res = clsDll.VerifyNand(eccBuf, chipAddr, eccBlockSize, eccMainSize, workMd, verifyMd, swBit, swByte)
                                Else
                                    res = clsDll.VerifyNand(fs, bufOffset, chipAddr, blockSize, pageSize, workMd, verifyMd, swBit, swByte)
                                End If
                                If isCancel(res, "ECM023") Then
                                    fs.Close()
                                    Return False
                                End If
                                If res <> UP2013Module.ModuleDLL.gRes.Success Then
                                    ReportError("编程失败", "编程时逐块校验失败(EWP09), 在缓冲区块 " & bufBlock.ToString() & "(" & Hex(bufBlock) & "h), 地址 " & Hex(bufBlock * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").   (" & Now.ToString() & ")")
                                    fs.Close()
                                    Return False
                                End If
                                If Not (verifyMd = (workMd Xor newBadMd)) Or newBadMd > 0 Then
                                    retryMd = 0
                                    If retryMd > 0 Then
                                        workMd = retryMd
                                        nextBlock = False
                                    End If
                                End If
                            End If

                            If nextBlock Then
                                doneCount += 1
                                If doneCount = partBlocks Then Exit Do
                                bufBlock += 1
                                For i = 0 To mDev.Md - 1
                                    If (mRep.Md And CInt(2 ^ i)) = 0 Then Continue For
                                    chipBlock(i) += 1
                                    If chipBlock(i) >= blockSum Then
                                        If mAppIni.SkipBadBlockMode = gBadBlockMode.Partition Then
                                            ReportError("编程失败", "编程器件失败(EWP10)")
                                            fs.Close()
                                            Return False
                                        End If
                                        workMd = workMd And (255 - CInt(2 ^ i))
                                        If workMd = 0 Then Exit Do
                                    End If
                                Next
                            End If
                        Loop
                    End If
                Next
                fs.Close()

                ReDim texts(0)
                For i = 0 To mDev.Md - 1
                    If (mRep.Md And CInt(2 ^ i)) = 0 Then Continue For
                    If badList(i) Is Nothing Then Continue For
                    If badList(i).Count > 0 Then
                        ReDim texts(badList(i).Count - 1)
                        For blk = 0 To badList(i).Count - 1
                            texts(blk) = badList(i)(blk).ToString() & "h"
                        Next
                        ' Lists of more than ten entries show the first eight, then "...", then
                        ' the last one.
                        If badList(i).Count > 10 Then
                            listText = String.Join(",", texts, 0, 8) & "..." & badList(i)(badList(i).Count - 1).ToString() & "h."
                        Else
                            listText = String.Join(",", texts) & "."
                        End If
                        If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                            ReportAlarm("适配器#" & (i + 1).ToString() & ": 忽略芯片坏块数目共 " & badList(i).Count.ToString() & "块: " & listText)
                        Else
                            ReportAlarm("适配器#" & (i + 1).ToString() & ": 跳过芯片坏块数目共 " & badList(i).Count.ToString() & "块: " & listText)
                        End If
                    End If
                Next
                For i = 0 To mDev.Md - 1
                    If (mRep.Md And CInt(2 ^ i)) = 0 Then Continue For
                    If newBadList(i) Is Nothing Then Continue For
                    If newBadList(i).Count > 0 Then
                        ReDim texts(newBadList(i).Count - 1)
                        For blk = 0 To newBadList(i).Count - 1
                            texts(blk) = newBadList(i)(blk).ToString() & "h"
                        Next
                        If newBadList(i).Count > 10 Then
                            listText = String.Join(",", texts, 0, 8) & "..." & newBadList(i)(newBadList(i).Count - 1).ToString() & "h."
                        Else
                            listText = String.Join(",", texts) & "."
                        End If
                        ReportAlarm("适配器#" & (i + 1).ToString() & ": 标志芯片新坏块数目共 " & badList(i).Count.ToString() & "块: " & listText)
                    End If
                Next
                If blankList IsNot Nothing Then
                    If blankList.Count > 0 Then
                        ReDim texts(blankList.Count - 1)
                        For blk = 0 To blankList.Count - 1
                            texts(blk) = blankList(blk).ToString() & "h"
                        Next
                        If blankList.Count > 10 Then
                            listText = String.Join(",", texts, 0, 8) & "..." & blankList(blankList.Count - 1).ToString() & "h."
                        Else
                            listText = String.Join(",", texts) & "."
                        End If
                        ReportAlarm("忽略空白块数目共 " & blankList.Count.ToString() & "块: " & listText)
                    End If
                End If
            Next
            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success."))
            Return True
        Catch ex As Exception
            ' Any exception clears mRep.Md, so every adapter is reported as failed.
            If fs IsNot Nothing Then fs.Close()
            mRep.Md = 0
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误(EWPFF)", "Program device error(EWPFF).") & vbCrLf & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks blockNum(i) as bad on each adapter in smd that is not in vrmd. It erases the block,
    ''' writes the mark block, then reads it back. rmd returns the adapters where the mark read
    ''' back; for those, bbNew and mBBT are updated.
    ''' </summary>
    Private Function WriteNandBadBlockMark(ByVal ce As Integer, ByVal blockNum() As Long, ByVal smd As Integer, ByVal vrmd As Integer, ByRef rmd As Integer, ByRef bbNew() As ArrayList) As Boolean
        Dim busWidth As Integer = CInt(mDev.BwNand(ce))
        Dim blockSize As Integer = CInt(mDev.SizeNandBlock(ce))
        Dim pageSize As Integer = CInt(mDev.SizeNandPage(ce))
        Dim mainSize As Integer = CInt(mDev.SizeNandMain(ce))
        Dim pagesPerBlock As Integer = blockSize \ pageSize
        Dim addr(mDev.Md - 1) As Long
        Dim i, bit, markMd As Integer
        Dim eraseStatus(), eraseData(), markData(), readBack(), markTag() As Byte
        Dim res As UP2013Module.ModuleDLL.gRes

        For i = 0 To mDev.Md - 1
            bit = CInt(2 ^ i)
            If (smd And bit) = 0 Then Continue For
            If (vrmd And bit) > 0 Then Continue For
            markMd = markMd Or bit
            addr(i) = blockNum(i) * blockSize
        Next

        ' With no spare size reported, each page is widened by 64 bytes so the write reaches the
        ' spare area. The unlock happens before any erase or write.
        If mDev.SizeNandSpare(ce) = 0 Then
            pageSize = pageSize + 64
            blockSize = pageSize * pagesPerBlock
            SpiNandUnlock(markMd, False)
        End If

        ReDim eraseStatus(63)
        ReDim eraseData(63)
        ' markData is zero apart from the tag. The tag is placed at the start of page 1 and at the
        ' start of the last page.
        ReDim markData(blockSize - 1)
        ReDim readBack(blockSize - 1)
        markTag = New Byte() {0, 0, 85, 80, 78, 69, 87, 66, 65, 68, 66, 76, 79, 67, 75, 49}
        Array.Copy(markTag, 0, markData, pageSize, markTag.Length)
        Array.Copy(markTag, 0, markData, pageSize * (pagesPerBlock - 1), markTag.Length)

        rmd = 0
        For i = 0 To mDev.Md - 1
            bit = CInt(2 ^ i)
            If (markMd And bit) = 0 Then Continue For
            ReportAlarm("适配器#" & (i + 1).ToString() & ": 逐块校验错误, 标志新坏块 " & Hex(blockNum(i)) & "h, 地址 " & Hex(blockNum(i) * blockSize \ (busWidth \ 8)) & "h(x" & busWidth.ToString() & ")")
            ' One adapter is handled at a time, so each erase, write and read result belongs to
            ' that adapter alone. The device mask is left at the last adapter's bit.
            clsDll.SetMd(bit)
            clsDll.op(20, CInt(2 ^ ce))
            res = clsDll.EraseNandBlock(blockNum(i), 1, blockSize, pageSize, bit, eraseData, eraseStatus)
            If isCancel(res, "ECM024") Then Return False
            res = clsDll.WriteNand(markData, addr, blockSize, pageSize, bit, mRep.Rmd)
            If isCancel(res, "ECM025") Then Return False
            res = clsDll.ReadNand(readBack, addr(i), blockSize, pageSize, bit, mRep.Rmd)
            If isCancel(res, "ECM026") Then Return False
            ' The read must succeed, and mRep.Rmd must be exactly this adapter's bit.
            If res <> UP2013Module.ModuleDLL.gRes.Success Or mRep.Rmd <> bit Then
                markMd = markMd And (255 - bit)
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", "适配器#" & (i + 1).ToString() & ": 编程错误(EWB03), 在块 " & Hex(blockNum(i)) & "h, 地址 " & Hex(blockNum(i) * blockSize \ (busWidth \ 8)) & "h(x" & busWidth.ToString() & ")")
                If mRep.Md = 0 Then
                    ReportError("编程失败", "编程器件失败(EWB04)")
                    Return False
                End If
            Else
                ' The check reads the first spare byte of page 0 and of the last page. markData is
                ' zero at both places, so a programmed mark reads 0 there.
                If readBack(mainSize) = 0 And readBack(mainSize + pageSize * (pagesPerBlock - 1)) = 0 Then
                    rmd = rmd Or bit
                    bbNew(i).Add(Hex(blockNum(i)))
                    ' Setting mBBT makes later bad block scans in this run treat the block as bad.
                    mBBT(CInt(i * mDev.SizeNandBlockSum(ce) + blockNum(i))) = 1
                Else
                    markMd = markMd And (255 - bit)
                    mRep.Md = mRep.Md And (255 - bit)
                    ReportError(i, "", "适配器#" & (i + 1).ToString() & ": 编程错误(EWB05), 在块 " & Hex(blockNum(i)) & "h, 地址 " & Hex(blockNum(i) * blockSize \ (busWidth \ 8)) & "h(x" & busWidth.ToString() & ")")
                    If mRep.Md = 0 Then
                        ReportError("编程失败", "编程器件失败(EWB06)")
                        Return False
                    End If
                End If
            End If
        Next

        If mDev.SizeNandSpare(ce) = 0 Or mAppIni.IntEccEnable Then SpiNandUnlock(markMd, True)
        Return True
    End Function

End Class
