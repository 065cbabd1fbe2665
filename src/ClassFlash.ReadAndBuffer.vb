' Dumps an SPI NAND device into per-chip-select buffer files, verifies the device against those
' files, and prepares the buffer ahead of programming. ReadNandAllBlocks and VerifyNandAllBlocks
' share one pattern: pick the adapter mask from AdNoOnce, set the DLL timeouts, then walk each
' chip select's blocks in turn, reporting progress and stopping on the first failure. Reads also
' write a .par file and a checksum string for each chip select. LoadPartTable chooses by bad-block
' mode between scanning Buffer0.buf for blank blocks and parsing a 16-byte-record partition table
' into the same six-integers-per-partition array. ClearBuffer resizes and fills every buffer file
' through FillArea.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports UP2013Module

Partial Friend Class ClassFlash
    '
    '  SPI NAND FLASH
    '
    ''' <summary>
    ''' With SkipBadBlock (skip modes 0 and 1) the chip's bad blocks in mBBT are passed over, so the
    ''' buffer holds the good blocks back to back, the way WriteNand and VerifyNand place them.
    ''' </summary>
    Private Function ReadNandAllBlocks(ByVal CalcSum As Boolean, Optional ByVal SkipBadBlock As Boolean = False) As Boolean
        Dim res As ModuleDLL.gRes
        Dim Md As Integer
        Dim prog, adno As Integer
        '
        ReportStart(Lang("正在读取", "Reading..."), Lang("正在读取器件所有块 #" & mAppIni.AdNoOnce.ToString & " ...", "Reading. Please waiting ..."))
        '
        Dim blockSum As Integer
        Dim bufAddr As Long
        Dim chipAddr As Long
        Dim sum As Long
        Dim sum0 As Long
        Dim blockAllFF As Boolean
        Dim blockAllZero As Boolean
        Dim blockMixed As Boolean
        '
        '
        Dim buffer() As Byte
        ' These five arrays run in parallel, one entry per block read. Each ReDim Preserve further
        ' down grows them by one, so there is always a spare slot at index parCount.
        Dim parAddrFile(0) As Long
        Dim parBlock(0) As Long
        Dim parAddrChip(0) As Long
        Dim parSize(0) As Long
        Dim parSum(0) As Long
        Dim parCount As Integer
        Dim firstBlock, lastBlock, i As Integer
        '
        Dim blockCount As Integer
        Dim block As Integer
        Dim blockSize As Integer
        Dim PageSize As Integer
        Dim bw As Integer
        '
        Dim ce As Integer
        Dim prog0 As Integer
        Dim chipBlock As Integer
        Dim fsBuf As FileStream
        '
        '
        '
        parCount = 0
        bufAddr = 0
        chipAddr = 0
        sum = 0
        prog0 = 0
        '
        adno = mAppIni.AdNoOnce - 1
        If adno < 0 Then adno = 0
        Md = 2 ^ adno
        ' The filter timeout grows with block size. With PulseNand 100 and a 131072-byte block,
        ' 100*131072\20000 = 655, so the value is 3655.
        Dim timeoutFilter As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeoutFilter)
        res = clsDll.SetMd(Md)
        ' Mask 1 selects chip 0 here because the loop only switches the chip for ce > 0.
        clsDll.op(20, 1)
        ' This runs before the loop assigns ce, so ce is still 0 and this opens Buffer0.buf. The
        ' loop opens the files for later chips itself.
        fsBuf = New FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString & ".buf", FileMode.OpenOrCreate, FileAccess.Write)
        '
        '
        '
        Try
            ' Each chip select gets its own Buffer{ce}.buf and its own .par file. Block numbering
            ' and file offsets restart at 0 for every chip select.
            For ce = 0 To UBound(mDev.SizeNand)
                '
                If (ce > 0) Then
                    fsBuf = New FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString & ".buf", FileMode.OpenOrCreate, FileAccess.Write)
                    '
                    'Get SPI-NAND sp
                    clsDll.op(20, (2 ^ ce))
                End If
                '
                'Modify Partition Table, first time of the round
                '
                '
                '
                CreateNewPar(ce)
                bw = mDev.BwNand(ce)
                PageSize = mDev.SizeNandPage(ce)
                blockSize = mDev.SizeNandBlock(ce)
                blockSum = mDev.SizeNandBlockSum(ce)
                firstBlock = 0
                lastBlock = blockSum - 1
                blockCount = blockSum
                '
                If mAppIni.AccessUserBlocks Then
                    ' Only blocks 0 to UserBlockEnd are read. blockCount is recomputed so progress
                    ' still reaches 100.
                    lastBlock = mAppIni.UserBlockEnd
                    blockCount = lastBlock - firstBlock + 1
                    Call ReportAlarm("访问用户数据区域: Block " & firstBlock.ToString & " - " & lastBlock.ToString & ".")
                End If
                '
                sum0 = 0
                parCount = 0
                chipBlock = firstBlock
                '
                'Read Block data
                '
                For block = firstBlock To lastBlock
                    ' VB's / gives a Double that rounds when stored in an Integer. Block 5 of 1024
                    ' gives 0.49, which rounds to 0, so Report only runs when the whole-percent
                    ' value changes.
                    prog = (block - firstBlock) * 100 / blockCount
                    If prog0 <> prog Then
                        prog0 = prog
                        mRep.Prog = prog
                        Call Report()
                    End If
                    '
                    bufAddr = CLng(block) * blockSize
                    chipAddr = bufAddr
                    If SkipBadBlock Then
                        ' mBBT keeps one row of blockSum entries per adapter. If physical block 2
                        ' is bad, logical block 2 reads physical block 3 and writes it at file
                        ' offset 2*blockSize, which packs the good blocks together.
                        Do While chipBlock <= lastBlock AndAlso mBBT(adno * blockSum + chipBlock) > 0
                            chipBlock += 1
                        Loop
                        ' Once the good blocks run out, the loop stops early. With N bad blocks,
                        ' the last N logical offsets are not written and get no .par line.
                        If chipBlock > lastBlock Then Exit For
                        chipAddr = CLng(chipBlock) * blockSize
                        chipBlock += 1
                    End If
                    '
                    ReDim buffer(blockSize - 1)
                    res = clsDll.ReadNand(buffer, chipAddr, blockSize, PageSize, Md, mRep.Rmd)
                    '
                    If (isCancel(res, "ECM031")) Then
                        ' The address is reported in device words. For an x16 part, bw\8 is 2, so
                        ' bufAddr 20000h shows as 10000h.
                        Call ReportError("读取失败", "读取器件中断(ERA03), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(bufAddr \ (bw \ 8)) & "h(x" & bw & ").")
                        fsBuf.Flush()
                        fsBuf.Close()
                        Return False
                    ElseIf (res <> ModuleDLL.gRes.OK) Then
                        Call ReportError("读取失败", "读取器件失败(ERA04), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(bufAddr \ (bw \ 8)) & "h(x" & bw & ").")
                        fsBuf.Flush()
                        fsBuf.Close()
                        Return False
                    ElseIf (mRep.Rmd And Md) = 0 Then
                        Call ReportError("读取错误", "读取器件错误(ERA05), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(bufAddr \ (bw \ 8)) & "h(x" & bw & ").")
                        fsBuf.Flush()
                        fsBuf.Close()
                        Return False
                    End If
                    '
                    fsBuf.Seek(bufAddr, SeekOrigin.Begin)
                    fsBuf.Write(buffer, 0, blockSize)
                    fsBuf.Flush()
                    '
                    '------------------------------------------------------------------------------------------
                    blockAllFF = False
                    blockAllZero = False
                    blockMixed = False
                    '
                    For i = 0 To blockSize - 1
                        If (buffer(i) = 0) Then
                            blockAllZero = True
                            If (blockAllFF) Then
                                blockMixed = True
                            End If
                        ElseIf (buffer(i) = 255) Then
                            blockAllFF = True
                            If (blockAllZero) Then
                                blockMixed = True
                            End If
                        Else
                            blockMixed = True
                        End If
                        If (blockMixed) Then
                            blockAllZero = False
                            blockAllFF = False
                            Exit For
                        End If
                    Next   '
                    sum = 0
                    If (CalcSum) Then
                        If (blockMixed) Then
                            For i = 0 To blockSize - 1
                                sum = sum + buffer(i)
                            Next
                        ElseIf (blockAllZero) Then
                            sum = 0
                        Else
                            ' A block that is all FFh sums to blockSize*255. For 131072 bytes that
                            ' is 33423360 (1FE0000h), the same result the byte loop would give.
                            sum = blockSize * 255
                        End If
                        ' sum0 is the total for one chip select. It is reset before each chip
                        ' select's block loop.
                        sum0 = sum0 + sum
                    End If

                    '
                    parAddrFile(parCount) = bufAddr
                    parBlock(parCount) = block
                    parAddrChip(parCount) = chipAddr
                    parSize(parCount) = blockSize
                    parSum(parCount) = sum
                    '
                    parCount = parCount + 1
                    '
                    ReDim Preserve parAddrFile(parCount), parBlock(parCount), parAddrChip(parCount), parSize(parCount)
                    ReDim Preserve parSum(parCount)

                Next
                fsBuf.Close()
                '
                If (parCount > 0) Then
                    Dim pars(parCount) As String
                    For i = 0 To parCount - 1
                        pars(i + 1) = Hex(parAddrFile(i)) & "," & Hex(parBlock(i)) & "," & Hex(parAddrChip(i)) & "," & Hex(parSize(i)) & "," & Hex(parSum(i))
                    Next
                    pars(0) = mDev.Manu & "," & mDev.Device & ",ReadNand," & parCount.ToString & "," & Hex(sum0)
                    File.WriteAllLines(mOpt.BufferPath & "\Buffer" & ce.ToString & ".par", pars)
                End If
                '
                mOpt.ChecksumValue(ce) = HexCheckSum(ce, sum0)
                '
                If mDev.SizeNand.Length = 1 Then
                    Call ReportAlarm("缓冲区校验码 " & mOpt.ChecksumValue(ce))
                    ' The rate is megabytes (1024^2 bytes) of all blockSum blocks, divided by the
                    ' seconds since mRep.Times. This holds even when only the user-block range was
                    ' read.
                    Call ReportSuccess("读取完成", "已读取器件数据共:" & blockSum.ToString & _
                        "块, 速率:" & Format((CLng(blockSize) * blockSum / 1024 ^ 2) / ((My.Computer.Clock.TickCount - mRep.Times) / 1000.0F), "#0.00") & "MB/s")
                Else
                    Call ReportAlarm("已读取器件片选" & ce.ToString & ", " & "缓冲区校验码 " & mOpt.ChecksumValue(ce))
                End If
                '
            Next
            '
            If mDev.SizeNand.Length > 1 Then
                Call ReportSuccess(Lang("读取成功", "Read success"), Lang("成功读取器件", "Read device success."))
            End If
            Return True
            '
        Catch ex As Exception
            ' The buffer file is closed here so an exception does not leave it locked. mRep.Md is
            ' cleared before the error is reported.
            If (Not fsBuf Is Nothing) Then
                fsBuf.Flush()
                fsBuf.Close()
            End If
            mRep.Md = 0
            Call ReportError("读取失败", "读取器件失败(ERA00)" & vbCrLf & _
                      ex.ToString)
            Return False
        End Try
        '
    End Function
    '
    Private Function HexCheckSum(ByVal area As Integer, ByVal sum As Long) As String
        Dim ss As String
        Dim temp As String
        Dim xi As Integer
        '
        ss = gAreaName(area)
        ss = Right(ss, ss.Length - 1)
        For xi = 0 To 7 - ss.Length
            ss = ss & " "
        Next
        '
        temp = Hex(sum)
        ' With CheckSum32 the hex value is zero-padded to 8 digits. A longer value is kept whole,
        ' because the loop does not run when 7 - Length is negative.
        If mOpt.ChecksumAlgo = "CheckSum32" Then
            For xi = 0 To 7 - temp.Length
                temp = "0" & temp
            Next
        Else
            ' Any other algorithm pads to 16 digits and splits them into two 8-digit groups. For
            ' example, 1FE0000h becomes "00000000 01FE0000".
            For xi = 0 To 15 - temp.Length
                temp = "0" & temp
            Next
            temp = Mid(temp, 1, 8) & " " & Mid(temp, 9, 8)
        End If
        '
        ss = ss & ": " & temp
        HexCheckSum = ss
        '
    End Function
    '
    Private Function VerifyNandAllBlocks(ByVal SwapBitsOff As Boolean) As Boolean
        Dim res As ModuleDLL.gRes
        Dim Md As Integer
        Dim adno As Integer
        '
        ReportStart(Lang("正在校验", "Verifying..."), Lang("正在校验器件所有块 #" & mAppIni.AdNoOnce.ToString & " ...", "Verifying. Please waiting ..."))
        '
        Dim blockSize As Integer
        Dim PageSize As Integer
        Dim bw As Integer
        Dim blockSum As Integer
        Dim firstBlock As Integer
        Dim lastBlock As Integer
        Dim blockCount As Integer
        Dim ce As Integer
        Dim prog0 As Integer
        Dim fs As FileStream
        '
        Dim chipAddr(mDev.Md - 1) As Long
        Dim bufAddr As Long
        '
        '
        '
        prog0 = 0
        adno = mAppIni.AdNoOnce - 1
        If adno < 0 Then adno = 0
        Md = 2 ^ adno
        Dim timeoutFilter As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeoutFilter)
        res = clsDll.SetMd(Md)

        clsDll.op(20, 1)
        '
        Dim swBit As Integer = mAppIni.SwBit
        Dim swByte As Integer = mAppIni.SwByte
        ' StopBySwapBits forces the bit-swap setting passed to VerifyNand to 0, while the
        ' byte-swap setting is always taken from the ini.
        If mAppIni.StopBySwapBits Then swBit = 0
        Dim prog As Integer
        Dim rateText As String
        Dim block As Integer
        ' This is the same pre-loop open with ce still 0. It sits outside the Try, so a missing
        ' Buffer0.buf throws to the caller instead of reaching the EVA00 report.
        fs = New FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
        '
        '
        '
        Try
            For ce = 0 To UBound(mDev.SizeNand)
                If (ce > 0) Then
                    fs = New FileStream(mOpt.BufferPath & "\Buffer" & ce.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
                    clsDll.op(20, (2 ^ ce))
                End If
                '
                bw = mDev.BwNand(ce)
                PageSize = mDev.SizeNandPage(ce)
                blockSize = mDev.SizeNandBlock(ce)
                blockSum = mDev.SizeNandBlockSum(ce)
                '
                'Modify Partition Table, first time of the round
                '
                firstBlock = 0
                lastBlock = blockSum - 1
                blockCount = blockSum
                '
                If mAppIni.AccessUserBlocks Then
                    lastBlock = mAppIni.UserBlockEnd
                    blockCount = lastBlock - firstBlock + 1
                End If
                '
                '
                '
                For block = firstBlock To lastBlock
                    prog = (block - firstBlock) * 100 / blockCount
                    If prog0 <> prog Then
                        prog0 = prog
                        mRep.Prog = prog
                        Call Report()
                    End If
                    '
                    chipAddr(adno) = CLng(block) * blockSize
                    bufAddr = CLng(block) * blockSize
                    ' VerifyNand is handed the open buffer stream and compares blockSize bytes at
                    ' bufAddr with the chip. The result is judged like a read: cancel, then the
                    ' return code, then the adapter bit in Rmd.
                    res = clsDll.VerifyNand(fs, bufAddr, chipAddr, blockSize, _
                        PageSize, Md, mRep.Rmd, swBit, swByte)
                    '
                    If (isCancel(res, "ECM032")) Then
                        Call ReportError("校验失败", "校验器件中断(EVA13), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(chipAddr(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Close()
                        Return False
                    ElseIf (res <> ModuleDLL.gRes.OK) Then
                        fs.Close()
                        Call ReportError("校验失败", "校验失败(EVA14), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(chipAddr(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        Return False
                    ElseIf (mRep.Rmd And Md) = 0 Then
                        Call ReportError("校验错误", "校验器件错误(EVA15), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(chipAddr(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Close()
                        Return False
                    End If
                Next
                ' Each chip select's file is closed before the next one is opened at the top of
                ' the loop.
                fs.Close()
                '
                rateText = ", 有效数据共:" & blockSum.ToString & _
                        "块, 速率:" & Format((CLng(blockSize) * blockSum / 1024 ^ 2) / ((My.Computer.Clock.TickCount - mRep.Times) / 1000.0F), "#0.00") & "MB/s"
                If mDev.SizeNand.Length = 1 Then
                    ReportSuccess("校验完成", "校验器件完成" & rateText)
                Else
                    Call ReportAlarm("成功校验片选" & ce.ToString & rateText)
                End If
            Next
            If mDev.SizeNand.Length > 1 Then
                Call ReportSuccess(Lang("校验成功", "Verify success"), Lang("成功校验器件", "Verify device success."))
            End If
            Return True
            '
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            mRep.Md = 0
            Call ReportError("校验失败", "校验器件失败(EVA00)" & vbCrLf & _
            ex.ToString)
            Return False
        End Try
        '
    End Function

    Private Function NandReadId(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        ' Selects chip select 0 and the adapter mask 2^adno, then sends command bytes with 10 ms
        ' pauses around the ID sequence.
        clsDll.op(20, 1)
        clsDll.op(35, 2 ^ adno)
        clsDll.op(23, &HFF)
        Thread.Sleep(10)
        clsDll.op(23, &H90)
        clsDll.op(24, 0)
        ' Five bytes are read in order through Ip(22). The first becomes idm as two hex digits,
        ' and the next four are joined into idv as eight hex digits.
        idm = Hex00(clsDll.Ip(22) And &HFF)
        idv = Hex00(clsDll.Ip(22) And &HFF)
        idv = idv & Hex00(clsDll.Ip(22) And &HFF)
        idv = idv & Hex00(clsDll.Ip(22) And &HFF)
        idv = idv & Hex00(clsDll.Ip(22) And &HFF)
        clsDll.op(23, &HFF)
        Thread.Sleep(10)
        ' The ID strings are not checked here, so the function returns True once the sequence has
        ' run.
        Return True
        '
    End Function

    Private Function LoadPartTable() As Boolean
        Dim RET As Boolean
        Dim par As String = ""

        ' Each partition takes six integers: start block, end block, data blocks, total blocks, a
        ' spare or bad-block allowance, and a current block that starts at the start block. These
        ' defaults describe the user area as one partition.
        mPart = New Integer(mPartCount * 6 - 1) {}
        mPart(0) = mAppIni.UserBlockStart
        mPart(1) = mAppIni.UserBlockEnd
        mPart(2) = mAppIni.UserBlockEnd - mAppIni.UserBlockStart + 1
        mPart(3) = mPart(1) - mPart(0) + 1
        mPart(4) = mAppIni.BadBlockMaxCound
        mPart(5) = mPart(0)

        Dim partStr As String = ""

        RET = False
        mDBT_Count = 0
        ReDim mDBT_FF(mDev.SizeNandBlockSum(0) - 1)

        '
        '
        If mAppIni.SkipBadBlockMode = gBadBlockMode.Skip Then
            par = Lang("扫描缓冲区", "Scan Buffer")
            Call ReportStart(par, "已选择[坏块管理模式=Skip Bad Block (跳过坏块)], 扫描缓冲区数据...")
            RET = GetUbaInfoByScanBuffer(mDBT_FF, mPart)
            Return RET
        ElseIf mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Or mAppIni.SkipBadBlockMode = gBadBlockMode.Skip Then
            Return True
        End If
        par = Lang("解析分区表", "Load Part")
        Call ReportStart(par, Lang("已选择[坏块管理模式=Partition (分区内跳过坏块)], 解析分区表信息...", "Load Partition Table information. "))
        '
        '
        RET = GetPartTableByNormal(partStr, mPart)
        If RET = False Then
            ReportError(Lang("解析错误", "Load failure"), partStr)
            Return False
        End If

        Return True
    End Function

    Public Function GetPartTableByNormal(ByRef reStr As String, ByRef part() As Integer) As Boolean
        Dim fileName As String
        Dim bufPart As FileInfo
        Dim fileLen As Long
        Dim bufferPart() As Byte
        Dim startList As ArrayList
        Dim endList As ArrayList
        Dim dataList As ArrayList
        Dim partList As ArrayList
        Dim spareList As ArrayList
        '
        Dim startBlock As Long
        Dim endBlock As Long
        Dim dataBlocks As Long
        Dim partBlocks As Long
        Dim spareBlocks As Long
        '
        Dim xi As Integer
        Dim xx As Integer
        Dim lastBlock As Integer
        Dim pCount As Integer

        Try
            ' The file name is built from the number of entries in mDev.SizeNand. With one chip
            ' select it reads buffer1.buf, the slot after Buffer0.buf.
            fileName = mOpt.BufferPath & "\buffer" & mDev.SizeNand.Length.ToString & ".buf"
            If File.Exists(fileName) = False Then
                reStr = Lang("文件不存在(EPT01)! " _
                           & "请打开有效的分区表文件... ",
                             "The file does not exist(EPT01). " _
                           & "Please open a valid Partition Table file. ")
                GetPartTableByNormal = False
                Exit Function
            End If

            bufPart = New FileInfo(fileName)
            fileLen = bufPart.Length
            ' A table must be from 16 to 2048 bytes, which is one to 128 records of 16 bytes.
            If fileLen < 16 OrElse fileLen > 2048 Then
                reStr = Lang("文件大小不正确(EPT02)! " _
                           & "请打开有效的分区表文件... ",
                             "The file size is not correct(EPT02). " _
                           & "Please open a valid Partition Table file. ")
                GetPartTableByNormal = False
                Exit Function
            End If

            ReDim bufferPart(0)
            bufferPart = My.Computer.FileSystem.ReadAllBytes(fileName)

            '
            startList = New ArrayList
            endList = New ArrayList
            dataList = New ArrayList
            partList = New ArrayList
            spareList = New ArrayList
            '
            lastBlock = mDev.SizeNandBlockSum(0) - 1
            '
            '
            '
            xi = 0
            ' Records are 16 bytes long. Parsing stops at a record whose first 12 bytes are all
            ' FFh or whose 16 bytes are all zero, and any bytes after that are ignored.
            Do While xi < bufferPart.Length
                For xx = xi To xi + 11
                    If bufferPart(xx) <> &HFF Then
                        Exit For
                    End If
                Next
                If xx > xi + 11 Then
                    Exit Do
                End If
                For xx = xi To xi + 15
                    If bufferPart(xx) <> 0 Then
                        Exit For
                    End If
                Next
                If xx > xi + 15 Then
                    Exit Do
                End If
                '
                startBlock = BitConverter.ToInt32(bufferPart, xi)
                endBlock = BitConverter.ToInt32(bufferPart, xi + 4)
                dataBlocks = BitConverter.ToInt32(bufferPart, xi + 8)
                partBlocks = endBlock - startBlock + 1
                spareBlocks = partBlocks - dataBlocks
                '
                If startBlock > endBlock Or dataBlocks > partBlocks Or endBlock > lastBlock Or startBlock > lastBlock Then
                    reStr = Lang("分区表数据格式不正确(EPT03)! " _
                               & "请打开有效的分区表文件... ", _
                                "The Partition Table data format is not correct(EPT03). " _
                               & "Please open a valid Partition Table file. ")
                    reStr = reStr & vbCrLf & "  (" & Hex(startBlock) & " - " & Hex(endBlock) & " = " & Hex(partBlocks) & " * " & Hex(dataBlocks) & " # " & Hex(lastBlock) & ")"
                    GetPartTableByNormal = False
                    Exit Function
                End If
                startList.Add(startBlock)
                endList.Add(endBlock)
                dataList.Add(dataBlocks)
                partList.Add(partBlocks)
                spareList.Add(spareBlocks)
                xi = xi + 16
            Loop
            If startList.Count = 0 Then
                reStr = Lang("分区表数据格式不正确(EPT04)! " _
                          & "请打开有效的分区表文件... ",
                            "The Partition Table data format is not correct(EPT04). " _
                          & "Please open a valid Partition Table file. ")
                GetPartTableByNormal = False
                Exit Function
            End If
            '
            '
            pCount = startList.Count
            ' mPartLen entries are used per partition, laid out as in LoadPartTable. The spare
            ' count goes in slot 4, and slot 5 starts at the start block.
            ReDim part(pCount * mPartLen - 1)
            For xi = 0 To startList.Count - 1
                part(xi * mPartLen) = startList(xi)
                part(1 + xi * mPartLen) = endList(xi)
                part(2 + xi * mPartLen) = dataList(xi)
                part(3 + xi * mPartLen) = partList(xi)
                part(4 + xi * mPartLen) = spareList(xi)
                part(5 + xi * mPartLen) = startList(xi)
                ' The column header goes out once before the first partition line. The log text is
                ' set only in mass mode.
                If xi = 0 Then
                    mRep.Info = "        Partition Num: Start Block -End Block *Process Blocks #Spare Blocks. (Hex)"
                    If mRep.MassMode = True Then
                        mRep.Log = mRep.Info
                    Else
                        mRep.Log = ""
                    End If
                    mRep.Color = ModuleDLL.gColor.DarkRed
                    Call Report()
                End If
                mRep.Info = "        Partition #" & AddPre00((xi + 1).ToString) & _
                        ": " & Hex(part(xi * mPartLen)) & " -" & _
                        Hex(part(1 + xi * mPartLen)) & " *" & _
                        Hex(part(2 + xi * mPartLen)) & " #" & _
                        Hex(part(4 + xi * mPartLen)) & "."
                If mRep.MassMode = True Then
                    mRep.Log = mRep.Info
                Else
                    mRep.Log = ""
                End If
                mRep.Color = ModuleDLL.gColor.DarkRed

                Call Report()

            Next

            Return True

        Catch ex As Exception
            reStr = Lang("打开分区表文件错误(EPT00)!  ",
                           "Load the Partition Table file error(EPT00). ")
            Return False
        End Try

    End Function

    Public Function GetUbaInfoByScanBuffer(ByRef dbt_ff As Integer(), ByRef partTable As Integer()) As Boolean
        Dim xi As Integer
        Dim xp As Integer
        Dim prog As Integer
        Dim prog0 As Integer
        Dim blockSize As Integer

        '
        Dim fsBuf As New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            blockSize = mDev.SizeNandBlock(0)
            Dim blockSum As Integer = mDev.SizeNandBlockSum(0)

            Dim arrBuf() As Byte = New Byte(blockSize - 1) {}
            Dim blockCount As Integer
            Dim startAddr As Long
            Array.Clear(arrBuf, 0, blockSize)

            '
            ReDim dbt_ff(blockSum - 1)
            Array.Clear(dbt_ff, 0, blockSum)
            blockCount = 0
            For xp = 0 To blockSum - 1
                prog = xp * 100 / blockSum
                If prog > 100 Then prog = 100

                If prog0 <> prog Then
                    prog0 = prog
                    mRep.Prog = prog
                    Call Report()
                End If

                ' This overload of isCancel is polled once per block. Cancelling returns False
                ' without any report.
                If isCancel(255) Then
                    fsBuf.Close()
                    Return False
                End If

                startAddr = CLng(xp) * CLng(blockSize)

                'read one block:
                fsBuf.Seek(startAddr, SeekOrigin.Begin)
                fsBuf.Read(arrBuf, 0, blockSize)
                '
                For xi = 0 To blockSize - 1
                    If arrBuf(xi) <> &HFF Then Exit For
                Next
                '
                If (xi < blockSize) Then
                    dbt_ff(xp) = 0
                    blockCount = blockCount + 1
                Else
                    dbt_ff(xp) = 1
                End If

            Next
            fsBuf.Close()
            '
            'Find last actual data block in user area
            '
            mDBT_Count = blockCount
            xi = -1
            ' The scan walks down from the user end block to the user start block. With start 0,
            ' end 1023 and last data in block 499, partTable(2) becomes 500 and xi becomes 499.
            For xp = partTable(1) To partTable(0) Step -1
                If dbt_ff(xp) <> 1 Then
                    partTable(2) = xp - partTable(0) + 1
                    xi = partTable(0) + partTable(2) - 1
                    Exit For
                End If
            Next
            If xi >= 0 Then
                Call ReportSuccess(Lang("扫描完成", "Scan success"), Lang("检测到 [用户数据块区域]有效数据块数目 " & blockCount & ", 末块为 ", "Scanned buffer success. The last actual data block of User Block Area is block ") & xi.ToString & "(" & Hex(xi) & "h)")
            Else
                ' When the whole user range is blank, xi stays -1 and WriteBlankBlock is switched
                ' on, so that programming covers all blocks.
                mAppIni.WriteBlankBlock = True
                Call ReportSuccess(Lang("扫描完成", "Scan success"), Lang("检测到 [用户数据块区域] 均为空白块, 默认编程所有块", "Scanned buffer success. All User Block Area are blank block. "))
            End If
            Return True
        Catch ex As Exception
            fsBuf.Close()
            Call ReportError(Lang("扫描错误", "Scan error"), Lang("扫描缓冲区错误(E301)!", "Scan buffer error."))
            Return False
        End Try
    End Function


    Public Function ClearBuffer(ByVal clearValue As Byte) As Boolean
        Dim xi As Integer
        Dim prog As Long
        Dim st() As Long
        Dim fs As FileStream
        Dim err As String

        mRep.Oper = "Running"
        Call ReportStart(Lang("清空缓冲区", "Clearing"), Lang("清空缓冲区……", "Clear buffer for empty.") & "   (" & Now.ToString & ")")
        mRep.ResAll = 128
        mCancel = False
        '
        Dim t1 As Single = My.Computer.Clock.TickCount
        '
        '
        err = ""
        ' Each chip select's buffer is sized from its own mDev.SizeNand entry.
        ReDim st(mDev.SizeNand.Length - 1)
        '
        '
        For xi = 0 To mDev.SizeNand.Length - 1
            st(xi) = mDev.SizeNand(xi)
            fs = New FileStream(mOpt.BufferPath & "\Buffer" & xi.ToString & ".buf", FileMode.OpenOrCreate, FileAccess.Write)
            Try
                ' Truncating to zero and then setting the full length makes the file exactly the
                ' chip size. A failure here is reported as a disk-space error (EF102) and stops
                ' the clear.
                fs.SetLength(0)
                fs.SetLength(st(xi))
            Catch ex As Exception
                fs.Flush()
                fs.Close()
                err = "清空错误在缓冲区 " & _
                     gAreaName(xi) & ". [EF102] " & vbCrLf & _
                     Lang("检测到当前磁盘空间不足！ " & vbCrLf & _
                     "请先确认磁盘空间大于 ", "There is insufficient space on the disk." & vbCrLf & _
                     "Please confirm the disk space is greater than ") & st(xi) & " Bytes.  "
                Call ReportError("清空错误", err)
                MsgBox(err, MsgBoxStyle.Exclamation, "Exclamation: [EF102]")
                mRep.Md = 0
                Return False
            End Try
            ' The file is filled in 8388608-byte chunks from offset 0 to the last byte. The prog
            ' variable receives FillArea's fill sum, which is then unused.
            Call FillArea(fs, &H800000, st(xi), 0, st(xi) - 1, clearValue, prog)
            fs.Flush()
            fs.Close()
            ' A cancel seen inside FillArea stops the clear after the current file is closed. The
            ' success report is skipped in that case.
            If mCancel Then
                Return False
            End If
        Next
        mRep.Times = (My.Computer.Clock.TickCount - t1) / 1000.0F
        Call ReportSuccess(Lang("清空完成", "Cleared"), Lang("已清空缓冲区为 " & Hex00(clearValue) & "h", "Already cleared buffer to " & Hex00(clearValue) & "h for all area."))
        '
        Return True

    End Function
    ''' <summary>
    ''' Writes fillByte over the inclusive range startAddr..endAddr in blockSize chunks, polling
    ''' mCancel before each chunk.
    ''' </summary>
    Private Function FillArea(ByVal fw As FileStream, _
                              ByVal blockSize As Integer, ByVal bufferSize As Long, _
                              ByVal startAddr As Long, ByVal endAddr As Long, _
                              ByVal fillByte As Integer, ByRef checkSum As Long) As Boolean
        Dim xi As Integer
        Dim fillBuf() As Byte
        Dim prog As Integer
        Dim prog0 As Integer
        Dim srcAddr As Long

        ReDim fillBuf(blockSize - 1)
        For xi = 0 To fillBuf.Length - 1
            fillBuf(xi) = fillByte
        Next
        ' The sum is computed in advance as byte count times fill value. For 0..1023 filled with
        ' FFh it is 1024*255 = 261120.
        checkSum = (endAddr - startAddr + 1) * fillByte

        ' VB fixes the Step value when the loop starts. Shrinking blockSize below only shortens
        ' the final write and does not change the stride.
        For srcAddr = startAddr To endAddr Step blockSize
            If mCancel Then
                Return False
            End If
            ' The final chunk is trimmed to end exactly at endAddr. For endAddr 1000 with 800-byte
            ' chunks, the second write at 800 covers 201 bytes.
            If srcAddr + blockSize > endAddr Then
                blockSize = endAddr - srcAddr + 1
            End If

            fw.Seek(srcAddr, SeekOrigin.Begin)
            fw.Write(fillBuf, 0, blockSize)
            '
            prog = srcAddr * 100 / bufferSize
            If prog > 100 Then prog = 100
            If prog0 <> prog Then
                prog0 = prog
                mRep.Prog = prog
                Call Report()
            End If
            '
        Next

        Return True

    End Function

End Class
