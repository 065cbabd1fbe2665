' Reads the device ID and status registers of each selected socket and checks them against the
' device database. It also scans NAND blocks for bad-block marks, in three ways. All the methods
' share mRep.Md as a bitmask of active sockets, bit i for socket i, and clear a socket's bit when
' that socket fails, so later steps skip it. Each method sets the library timeout and socket mask
' before it issues operations. Bad blocks are written to mBBT, one byte per block per socket at
' socket*NandBlockSum+block, and to per-socket lists that CheckNandBadBlockOverrun judges die by
' die.
Option Compare Text

Imports System.Threading
Imports UP2013DLL.ClassDll
Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash


    ''' <summary>
    ''' 检查器件ID
    ''' </summary>
    Private Function CheckIdNand(ByVal StopById As Boolean) As Boolean
        ' Tries up to three ID read sequences on each selected socket and keeps the first usable
        ' answer. A socket that never gives a usable answer is dropped from mRep.Md, and the
        ' method returns True only while at least one socket bit remains.
        Call ReportStart("检查器件", "正在检查器件" & CalcAdNo(mRep.Md) & " ....")
        ' The third argument is fixed at 1000 here, while the bad-block scans scale it with the
        ' block size.
        Dim gr As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000)

        gr = clsDll.SetMd(mRep.Md)
        clsDll.op(20, 1)
        Dim md As Integer = mRep.Md
        Dim Oper0 As String = mRep.Oper
        ' One label per attempt, indexed by j1, so the pass message names the sequence that
        ' worked.
        Dim RmdCmd() As String = {"(w9Fr00)", "(w9Fw00)", "(w9F)"}
        Dim Maf As String, Dev As String
        Dim Maf0(7) As String, Dev0(7) As String
        Dim ErrValMaf As String = "", ErrValDev As String = ""
        Dim rv(7) As Byte, j1 As Integer

        Dim rb() As Byte = New Byte(2048 - 1) {}
        Dim bm(2), bd(1) As Byte
        Dim a As Integer, n As Integer
        For a = 0 To mDev.Md - 1
            ' n is the socket's bit in mRep.Md, e.g. socket 3 gives 8.
            n = 2 ^ a
            If (mRep.Md And n) = 0 Then Continue For

            Maf = ""
            Dev = ""
            ErrValMaf = ""
            ErrValDev = ""
            ' Each attempt re-selects the socket with op(35, n) and sends FF before the ID
            ' command; the three attempts differ only in what follows 9F.
            For j1 = 0 To 2
                clsDll.op(10, 1)
                clsDll.op(35, n)
                clsDll.op(10, 0)
                clsDll.op(23, &HFF)
                clsDll.op(10, 1)
                System.Threading.Thread.Sleep(1)
                clsDll.op(10, 0)

                Select Case j1
                    ' The first sequence discards one input byte before it takes the manufacturer
                    ' byte, the second sends an extra 00 after 9F, and the third reads at once.
                    Case 0
                        clsDll.op(23, &H9F)    'ADD-CMD	9FH -READ ID 获取制造商和设备信息
                        clsDll.Ip(22)
                        Maf0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) &= Hex00(clsDll.Ip(22) And &HFF)
                    Case 1
                        clsDll.op(23, &H9F)    'ADD-CMD	9FH - READ ID
                        clsDll.op(24, &H0)
                        Maf0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) &= Hex00(clsDll.Ip(22) And &HFF)
                    Case 2
                        clsDll.op(23, &H9F)    'ADD-CMD	9FH  - READ ID
                        Maf0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) = Hex00(clsDll.Ip(22) And &HFF)
                        Dev0(a) &= Hex00(clsDll.Ip(22) And &HFF)
                End Select
                ' A further device byte is appended after every sequence, so Dev0 holds three
                ' bytes as hex text and is compared below by its first four characters.
                Dev0(a) &= Hex00(clsDll.Ip(22) And &HFF)

                clsDll.op(10, 1)
                clsDll.op(10, 0)
                clsDll.op(23, &H5)
                clsDll.op(24, &HA0)    '读Status register 1
                ' Each socket owns eight bytes of mSpiReg starting at 8*a, and the three status
                ' registers fill the first three of them.
                mSpiReg(8 * a) = clsDll.Ip(22) And &HFF

                clsDll.op(10, 1)
                clsDll.op(10, 0)
                clsDll.op(23, &H5)
                clsDll.op(24, &HB0)    '读Status register 2
                mSpiReg(8 * a + 1) = clsDll.Ip(22) And &HFF

                clsDll.op(10, 1)
                clsDll.op(10, 0)
                clsDll.op(23, &H5)
                clsDll.op(24, &HC0)    '读Status register 3
                mSpiReg(8 * a + 2) = clsDll.Ip(22) And &HFF

                clsDll.op(10, 1)

                ' A database ID of X/X or FF/FF means no fixed ID. Any answer that is not all 00
                ' or all FF is then accepted and stored in mIdm/mIdv, but mRep.Res is not set on
                ' this path.
                If (mDev.IdManuNand = "X" And mDev.IdDevNand = "X") Or (mDev.IdManuNand = "FF" And mDev.IdDevNand = "FF") Then
                    If ((Maf0(a) = "00" And Left(Dev0(a), 4) = "0000") Or (Maf0(a) = "FF" And Left(Dev0(a), 4) = "FFFF")) Then
                        ' A blank answer is retried, and the socket is dropped only after the
                        ' third attempt.
                        If j1 >= 2 Then
                            ' 255 - n clears just this socket's bit, e.g. n = 4 gives the mask
                            ' 251.
                            mRep.Md = mRep.Md And (255 - n)
                            ReportError(a, "ID错误", "适配器#" & (a + 1).ToString & ": 检查器件错误(ERD02)，未放器件或者器件类型不符: " & "MID=" & Maf0(a) & "h, DID=" & Dev0(a) & "h")
                            Exit For
                        End If
                    Else
                        ReportAlarm("适配器#" & (a + 1).ToString & ": 检查到器件 MID=" & Maf0(a) & "h, DID=" & Dev0(a) & "h.")
                        mIdm(a) = Maf0(a) : mIdv(a) = Dev0(a)
                        Exit For
                    End If
                Else
                    ' Only as many hex characters as the database value holds are compared, e.g. a
                    ' 4-character IdDevNand checks the first two of the three device bytes read.
                    Maf = Left(Maf0(a), mDev.IdManuNand.Length)
                    Dev = Left(Dev0(a), mDev.IdDevNand.Length)
                    ' Same blank-answer test as above, made before any comparison with the
                    ' database.
                    If (Maf0(a) = "00" And Left(Dev0(a), 4) = "0000") Or (Maf0(a) = "FF" And Left(Dev0(a), 4) = "FFFF") Then
                        If j1 >= 2 Then
                            mRep.Md = mRep.Md And (255 - n)
                            ReportError(a, "ID错误", "适配器#" & (a + 1).ToString & ": 检查器件错误(ERD03)，未放器件或者器件类型不符: " & "MID=" & Maf0(a) & "h, DID=" & Dev0(a) & "h")
                            Exit For
                        End If
                    ElseIf Maf <> mDev.IdManuNand Or Dev <> mDev.IdDevNand Then
                        ErrValMaf &= Maf0(a) & "h/"
                        ' A trailing 00 byte is cut from the device text before it is listed as a
                        ' candidate value.
                        If Right(Dev0(a), 2) = "00" Then Dev0(a) = Left(Dev0(a), Dev0(a).Length - 2)
                        ErrValDev &= Dev0(a) & "h/"
                        ' Mismatches are collected over all three attempts, so the error lists
                        ' every value seen, separated by "/".
                        If j1 < 2 Then Continue For

                        ' Drops the trailing "/" left by the last append.
                        ErrValMaf = Left(ErrValMaf, ErrValMaf.Length - 1)
                        ErrValDev = Left(ErrValDev, ErrValDev.Length - 1)
                        mRep.Md = mRep.Md And (255 - n)
                        ReportError(a, "ID错误", "适配器#" & (a + 1).ToString & ": 检查器件错误(ERD04)，器件ID不匹配数据库, 可能值: " & "MID=" & ErrValMaf & "h, DID=" & ErrValDev & "h.")
                        Exit For
                    ElseIf Maf = mDev.IdManuNand And Dev = mDev.IdDevNand Then
                        Oper0 = mRep.Oper
                        mRep.Oper = "Running"
                        mRep.Info = "        适配器#" & (a + 1).ToString & ": 器件ID正确, MID=" & Maf & "h, DID=" & Dev & "h " & RmdCmd(j1)
                        ' Shows the three status bytes from this socket's slot, then the ECC-E
                        ' flag taken from bit 4 of status register 2.
                        mRep.Info &= ",  Status Register=" & HexALL(mSpiReg, 8 * a, 3) & "h("
                        If (mSpiReg(8 * a + 1) And &H10) > 0 Then 'Bit:XXX1 XXXX, ECC-E
                            mRep.Info &= "ECC-E=1"
                        Else
                            mRep.Info &= "ECC-E=0"
                        End If
                        mRep.Info &= ")"
                        mRep.ProgText = "ID正确"
                        ' Only this exact-match branch marks the socket as passed.
                        mRep.Res(a) = gRes.Pass
                        mRep.Color = gColor.OperPass
                        Call Report()

                        Exit For
                    End If
                End If
            Next
        Next

        ' A summary is reported only in mass mode or when OperByUpMain is "CheckId". The return
        ' value depends only on whether any socket bit is still set.
        If mOpt.MassMode Or mRep.OperByUpMain = "CheckId" Then
            If mRep.Md = 0 Then
                ReportError("检查失败", "检查器件失败")
            Else
                Call ReportSuccess("检查完成", "检查器件完成")
            End If
        End If
        If mRep.Md = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a text dump for one adapter: first its third status byte from mSR, which holds three
    ''' bytes per adapter, then twenty LBA/PBA pairs, each joined from rows 0 and 1 of mLBA and
    ''' mPBA. Only the SR3 byte depends on Adapter.
    ''' </summary>
    Private Function GetChipLUT(ByVal Adapter As Integer) As String
        GetChipLUT = vbCrLf & "SR3=" & Hex00(mSR(Adapter * 3 + 2)) & ", LUT: " & vbCrLf
        For i As Integer = 0 To 19
            GetChipLUT &= "LBA" & i.ToString & "=" & Hex00(mLBA(0, i)) & Hex00(mLBA(1, i)) & "," _
                     & " PBA" & i.ToString & "=" & Hex00(mPBA(0, i)) & Hex00(mPBA(1, i)) & vbCrLf
        Next

        ' Removes the final vbCrLf, two characters, left after the last pair.
        GetChipLUT = Left(GetChipLUT, GetChipLUT.Length - 2)
    End Function

    ''' <summary>
    ''' Scans one socket and one die at a time, asking the library to check 64 blocks per call and
    ''' getting one byte per block back in rmd; a clear socket bit marks the block bad. Any library
    ''' failure or exception clears all sockets and returns False.
    ''' </summary>
    Private Function CheckNandBadBlock() As Boolean
        ' A BadBlockMarkPage above 1 adds a second check of that page's mark in each block that
        ' passed the library scan.
        If mAppIni.BadBlockMarkPage > 1 Then
            Call ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md) & ", by read page" & mAppIni.BadBlockMarkPage.ToString & " ....")
        Else
            Call ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md) & " ....")
        End If

        Dim StartTime As Integer
        ' The timeout grows with pulse length and block size, e.g. PulseNand 100 and a 131072-byte
        ' block give 13107200 \ 20000 + 3000 = 3655.
        Dim Timeout As Integer = (mOpt.PulseNand * mDev.SizeNandBlock(0)) \ 20000 + 3000
        Dim gr As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Timeout)
        gr = clsDll.SetMd(mRep.Md)
        Dim Count As Integer, md As Integer
        Dim StartBlock(7) As Long, LastBlock As Long
        Dim rmd(63) As Byte
        Dim BadBlocks(7) As ArrayList


        Dim i As Integer, j1 As Integer, p As Integer, BatchStart As Integer, Bw As Integer
        Dim PageSize As Integer, NandPageSumPerBlock As Integer, MainSize As Integer
        Dim SpareSize As Integer, NandBlockSize As Integer, NandBlockSum As Integer
        Dim StartPageVal As Byte()
        Dim MainData As Long, SizeBadPage As Integer
        For i = 0 To mDev.Md - 1
            BadBlocks(i) = New ArrayList
        Next

        Try
            For i = 0 To mDev.Md - 1
                md = 2 ^ i
                If (mRep.Md And md) = 0 Then Continue For
                ' Each die, one per SizeNand entry, is scanned in turn for this socket.
                For j1 = 0 To mDev.SizeNand.Length - 1
                    gr = clsDll.SetMd(md)
                    ' Selects die j1 by its bit, so die 2 sends 4.
                    clsDll.op(20, 2 ^ j1)
                    Bw = mDev.BwNand(j1)
                    PageSize = mDev.SizeNandPage(j1)
                    MainSize = mDev.SizeNandMain(j1)
                    SpareSize = mDev.SizeNandSpare(j1)
                    NandBlockSize = mDev.SizeNandBlock(j1)
                    NandBlockSum = mDev.SizeNandBlockSum(j1)
                    NandPageSumPerBlock = NandBlockSize \ PageSize
                    ' With no spare area listed, 64 bytes are added to each page and the block
                    ' size is recomputed, e.g. 2048-byte pages and 131072-byte blocks become 2112
                    ' and 135168.
                    If SpareSize = 0 Then
                        PageSize += &H40
                        NandBlockSize = PageSize * NandPageSumPerBlock
                    End If

                    ' 64 matches the rmd buffer, which holds one byte per block of a batch.
                    Count = 64
                    LastBlock = NandBlockSum - 1
                    For BatchStart = 0 To LastBlock Step Count
                        ' Progress is taken from the end of the batch, e.g. blocks 0 to 63 of 1024
                        ' show 6 percent.
                        p = (BatchStart + Count) * 100 \ NandBlockSum
                        If mRep.Prog <> p Then mRep.Prog = p : Report()
                        ' The last batch is trimmed, e.g. 1000 blocks at BatchStart 960 give Count
                        ' 40.
                        If (BatchStart + Count) > LastBlock Then Count = LastBlock - BatchStart + 1

                        rmd = New Byte(63) {}
                        ' Only this socket's bit is passed, so each socket is scanned on its own.
                        gr = clsDll.CheckNandBadBlock(BatchStart, Count, Bw, NandBlockSize, PageSize, mAppIni.BadBlockMarkAddr, md, rmd)
                        ' A cancel is checked before a plain failure so that it gets its own
                        ' handling.
                        If isCancel(gr, "ECM015") Then Return False
                        If gr <> gRes.Pass Then
                            mRep.Md = 0
                            ReportError("操作停止", "检测坏块失败(EC02)") : Return False
                        End If

                        For j As Integer = 0 To Count - 1
                            StartBlock(i) = BatchStart + j
                            ' rmd holds one byte per block and one bit per socket, and a clear bit
                            ' marks a bad block. mBBT has one byte per block per socket at
                            ' i*NandBlockSum+block. A block that is already marked is not added to
                            ' BadBlocks(i) again.
                            If ((rmd(j) And md) = 0) And mBBT(i * NandBlockSum + StartBlock(i)) = 0 Then
                                mBBT(i * NandBlockSum + StartBlock(i)) = 1
                                BadBlocks(i).Add(Hex(StartBlock(i)))
                            End If
                        Next

                        If mAppIni.BadBlockMarkPage > 1 Then    '检查第Page页的坏块标志是否是FF
                            StartTime = My.Computer.Clock.TickCount
                            ' The read covers eight pages starting at the mark page, but only the
                            ' byte at MainSize, the first spare byte of that page, is tested.
                            SizeBadPage = PageSize * 8
                            StartPageVal = New Byte(SizeBadPage - 1) {}
                            For j As Integer = 0 To Count - 1
                                StartBlock(i) = BatchStart + j
                                ' Blocks the library scan already found bad are not read again,
                                ' only logged.
                                If (rmd(j) And md) = 0 Then
                                    ReportAlarmSdk(i.ToString & " D - 忽略LGO坏块=0x" & Hex(StartBlock(i)) & "，" & StartBlock(i).ToString)
                                Else
                                    ' StartBlock is Long, so the byte address is computed in Long
                                    ' arithmetic even for large devices.
                                    MainData = StartBlock(i) * NandBlockSize + PageSize * mAppIni.BadBlockMarkPage
                                    gr = clsDll.ReadNand(StartPageVal, MainData, SizeBadPage, PageSize, md, mRep.Rmd)
                                    If isCancel(gr, "ECB64") Then Return False
                                    If gr <> gRes.Pass Then
                                        mRep.Md = 0
                                        ReportError("操作停止", "检测坏块失败(ECB63)") : Return False
                                    End If
                                    ' A first spare byte other than FF on the mark page makes the
                                    ' block bad and adds it to the list for the overrun check.
                                    If StartPageVal(MainSize) <> &HFF Then
                                        mBBT(i * NandBlockSum + StartBlock(i)) = 1
                                        BadBlocks(i).Add(Hex(StartBlock(i)))
                                        ReportAlarmSdk(i.ToString & "- 判断Page" & mAppIni.BadBlockMarkPage.ToString & "检测到坏块=0x" & Hex(StartBlock(i)) & "，" & StartBlock(i).ToString & "，0x" & Hex(MainData))
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            Next

            ' Overrun is judged per die only after every socket has been scanned, using the lists
            ' collected in BadBlocks.
            For j1 = 0 To mDev.SizeNand.Length - 1
                If CheckNandBadBlockOverrun(j1, True, BadBlocks) = False Then Return False
            Next
            Call ReportSuccess("检测完成", "检测坏块完成")

            Return True
        Catch ex As Exception
            mRep.Md = 0
            ' BatchStart is included so the message shows which batch of blocks was being read.
            Call ReportError("检测失败", "检测坏块失败[ECB00]" & CStr(BatchStart) & ex.ToString) : Return False
        End Try
    End Function

    Private Function CheckNandBadBlockByPage0Page63(blockStart As Integer, blockCount As Integer, bw As Integer, bs As Integer, ps As Integer, psLogic As Integer, dd As Integer, ByRef bbState As Byte()) As Boolean
        Dim p As Long
        For block As Integer = blockStart To blockStart + blockCount - 1
            p = block * bs
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs the same 64-block library scan as CheckNandBadBlock, but scans all selected sockets
    ''' together by passing the whole mRep.Md mask, then splits each rmd byte back into per-socket
    ''' bits.
    ''' </summary>
    Private Function CheckNandBadBlockMd() As Boolean
        Try
            Call ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md) & " ...")

            Dim Timeout As Integer = (mOpt.PulseNand * mDev.SizeNandBlock(0)) \ 20000 + 3000
            Dim gr As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Timeout)
            gr = clsDll.SetMd(mRep.Md)
            Dim Count As Integer, md As Integer
            Dim StartBlock(7) As Long, LastBlock As Long
            Dim rmd(63) As Byte
            Dim BadBlocks(7) As ArrayList
            Dim BatchStart As Integer, Bw As Integer
            Dim PageSize As Integer, NandPageSumPerBlock As Integer
            Dim NandBlockSize As Integer, NandBlockSum As Integer
            For i1 As Integer = 0 To mDev.Md - 1
                BadBlocks(i1) = New ArrayList
            Next
            ' Reallocating mBBT clears it and makes room for eight sockets of die 0's block count,
            ' e.g. 2048 blocks give 16384 entries.
            ReDim mBBT((CType(mDev.SizeNandBlockSum(0) * 8 - 1, Integer)))

            For j1 As Integer = 0 To mDev.SizeNand.Length - 1
                ' The socket mask set once above stays in force for every die.
                clsDll.op(20, 2 ^ j1)
                Bw = mDev.BwNand(j1)
                PageSize = mDev.SizeNandPage(j1)
                NandBlockSize = mDev.SizeNandBlock(j1)
                NandBlockSum = mDev.SizeNandBlockSum(j1)
                NandPageSumPerBlock = NandBlockSize \ PageSize
                If mDev.SizeNandSpare(j1) = 0 Then
                    PageSize += &H40
                    NandBlockSize = PageSize * NandPageSumPerBlock
                End If

                Count = 64
                LastBlock = NandBlockSum - 1
                For BatchStart = 0 To LastBlock Step Count
                    Dim n As Integer = (BatchStart + Count) * 100 \ NandBlockSum
                    If mRep.Prog <> n Then mRep.Prog = n : Report()
                    If (BatchStart + Count) > LastBlock Then Count = LastBlock - BatchStart + 1

                    rmd = New Byte(63) {}
                    gr = clsDll.CheckNandBadBlock(BatchStart, Count, Bw, NandBlockSize, PageSize, mAppIni.BadBlockMarkAddr, mRep.Md, rmd)
                    If isCancel(gr, "ECM016") Then Return False
                    If gr <> gRes.Pass Then
                        mRep.Md = 0
                        ReportError("操作停止", "检测坏块失败(EC02)") : Return False
                    End If

                    For Block As Integer = 0 To Count - 1
                        For j2 As Integer = 0 To mDev.Md - 1
                            md = 2 ^ j2
                            If (mRep.Md And md) = 0 Then Continue For
                            StartBlock(j2) = BatchStart + Block
                            ' Bit j2 of each rmd byte belongs to socket j2, and a block that is
                            ' already marked is not listed twice.
                            If ((rmd(Block) And md) = 0) And mBBT(j2 * NandBlockSum + StartBlock(j2)) = 0 Then
                                mBBT(j2 * NandBlockSum + StartBlock(j2)) = 1
                                BadBlocks(j2).Add(Hex(StartBlock(j2)))
                            End If
                        Next
                    Next
                Next

                ' Here the overrun check runs right after each die rather than after all dies.
                If Not CheckNandBadBlockOverrun(j1, True, BadBlocks) Then Return False
            Next

            Call ReportSuccess("检测完成", "检测坏块完成")
            Return True

        Catch ex As Exception
            mRep.Md = 0
            Call ReportError("检测失败", "检测坏块失败" & ex.ToString) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks bad-block marks by reading the first and last page of every block itself, socket by
    ''' socket and die by die, instead of using the library batch scan. A block is bad when the
    ''' first spare byte of either page is not FF.
    ''' </summary>
    Private Function CheckNandBadBlockMdByPage0Page63() As Boolean
        Call ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md) & " ......")

        Dim StartTime As Integer
        Dim Timeout As Integer = (mOpt.PulseNand * mDev.SizeNandBlock(0)) \ 20000 + 3000
        Dim gr As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Timeout)
        gr = clsDll.SetMd(mRep.Md)
        clsDll.op(20, 1)      'CS0
        Dim Count As Integer, md As Integer
        Dim StartBlock(7) As Long, LastBlock As Long
        Dim rmd(63) As Byte
        Dim BadBlocks(7) As ArrayList


        Dim i As Integer, j As Integer, j1 As Integer, p As Integer, BatchStart As Integer, Bw As Integer
        Dim PageSize As Integer, NandPageSumPerBlock As Integer, MainSize As Integer
        Dim SpareSize As Integer, NandBlockSize As Integer, NandBlockSum As Integer
        Dim StartTime1 As Integer
        Dim MainData As Long, MainData1 As Long, IsAlarm As Boolean

        For i = 0 To mDev.Md - 1
            BadBlocks(i) = New ArrayList
        Next

        IsAlarm = False

        For j1 = 0 To mDev.Md - 1
            md = 2 ^ j1
            If (mRep.Md And md) = 0 Then Continue For

            StartTime = My.Computer.Clock.TickCount
            For j = 0 To mDev.SizeNand.Length - 1
                gr = clsDll.SetMd(md)
                clsDll.op(20, 2 ^ j)
                Bw = mDev.BwNand(j)
                PageSize = mDev.SizeNandPage(j)
                MainSize = mDev.SizeNandMain(j)
                SpareSize = mDev.SizeNandSpare(j)
                NandBlockSize = mDev.SizeNandBlock(j)
                NandBlockSum = mDev.SizeNandBlockSum(j)
                NandPageSumPerBlock = NandBlockSize \ PageSize
                ' Pads as CheckNandBadBlock does: 64 bytes per page, with the block size
                ' recomputed from the page count.
                If SpareSize = 0 Then
                    SpareSize = 64
                    PageSize += &H40
                    NandBlockSize = PageSize * NandPageSumPerBlock
                End If

                Count = 64
                LastBlock = NandBlockSum - 1
                For BatchStart = 0 To LastBlock Step Count
                    p = (BatchStart + Count) * 100 \ NandBlockSum
                    If mRep.Prog <> p Then mRep.Prog = p : Report()
                    If (BatchStart + Count) > LastBlock Then Count = LastBlock - BatchStart + 1

                    rmd = New Byte(63) {}
                    ' Eight pages' worth is read each time, and only the byte at MainSize is
                    ' examined.
                    Dim valFirstPage As Byte() = New Byte((PageSize * 8 - 1)) {}   '取每个Block第0页
                    Dim valLastPage As Byte() = New Byte((PageSize * 8 - 1)) {}    '取每个Block第NandPageSumPerBlock-1页
                    Dim blockBad0 As Byte = 0, blockBadLast As Byte = 0, isBadBlock As Boolean = False
                    '检查每个Block的第0页和最后一页的坏块标志，如果不是FF，记录为坏块
                    For Block As Integer = 0 To Count - 1
                        StartTime = My.Computer.Clock.TickCount
                        blockBad0 = 0
                        blockBadLast = 0
                        isBadBlock = False
                        StartBlock(j1) = BatchStart + Block
                        StartTime1 = My.Computer.Clock.TickCount
                        ' StartBlock is Long, so this address is computed in Long arithmetic; the
                        ' last-page address below uses CLng for the same reason.
                        MainData = StartBlock(j1) * NandBlockSize
                        gr = clsDll.ReadNand(valFirstPage, MainData, PageSize * 8, PageSize, md, mRep.Rmd)

                        If valFirstPage(MainSize) <> &HFF Then
                            blockBad0 = 1
                        End If

                        ' Address of the last page, e.g. 2112-byte pages, 64 per block, block 5:
                        ' 5*135168 + 2112*63 = 808896.
                        MainData1 = CLng(BatchStart + Block) * NandBlockSize + PageSize * (NandPageSumPerBlock - 1)
                        ' The last page is read only if the first read passed.
                        If gr = gRes.Pass Then gr = clsDll.ReadNand(valLastPage, MainData1, PageSize * 8, PageSize, md, mRep.Rmd)

                        If valLastPage(MainSize) <> &HFF Then
                            blockBadLast = 1
                        End If
                        ' Either mark makes the block bad; it is set in mBBT and listed for the
                        ' overrun check.
                        If blockBad0 = 1 Or blockBadLast = 1 Then
                            mBBT(j1 * NandBlockSum + StartBlock(j1)) = 1
                            BadBlocks(j1).Add(Hex(StartBlock(j1)))
                            isBadBlock = True
                        End If

                        ' The read result is checked only after the marks are applied, and a
                        ' cancel or failure then ends the whole scan with False.
                        If isCancel(gr, "ECM015") Then Return False
                        If gr <> gRes.Pass Then
                            mRep.Md = 0
                            ReportError("操作停止", "检测坏块失败(EC02)") : Return False
                        End If

                    Next
                Next
            Next
        Next

        For j = 0 To mDev.SizeNand.Length - 1
            ' The overrun check runs once per die after all sockets, using the lists in BadBlocks.
            If Not CheckNandBadBlockOverrun(j, True, BadBlocks) Then Return False
        Next
        Call ReportSuccess("检测完成", "检测坏块完成")

        Return True
    End Function

End Class
