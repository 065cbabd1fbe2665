Imports System.IO
Imports UP2013DLL
Imports Xunit

''' <summary>The rules the jobs rest on: ID match, bad-block limits, partitions, disabled sockets, swap bits.</summary>
<Collection("device")>
Public Class RuleTests
    Inherits RigTests

    <Fact>
    Public Sub AnIdThatDiffersFromTheDeviceFailsThatSocket()
        ' Socket #1 gets a chip with no ID given, so it matches the device, while socket #2 gets
        ' the ID 9AB2; only socket #2 is expected to fail with ERD04.
        ClassDll.PutChip(0)
        ClassDll.PutChip(1, "9AB2")
        ' CheckBadBlockOnce is turned off here, and the last assertion checks that CheckId then
        ' emits no 检测坏块 line at all.
        rig.WriteIni(Sub(ByRef a) a.CheckBadBlockOnce = False)
        rig.Start()
        Dim reps() As String = rig.Run("CheckId")
        Assert.Contains(reps, Function(r) r.Contains("适配器#2: 检查器件错误(ERD04)，器件ID不匹配数据库"))
        ' The first two StopProgram results must differ between the socket that matched and the
        ' one that did not.
        Assert.Equal({1, 0}, Rig.Results(reps, "StopProgram").Take(2).ToArray())
        Assert.DoesNotContain(reps, Function(r) r.Contains("检测坏块"))
    End Sub

    <Fact>
    Public Sub AWildcardIdTakesAnyChipThatAnswersAtTheFirstTry()
        ' With both ID parts set to X, any ID is accepted: C2B1 is reported as MID=C2h, DID=B1.
        rig.Dev.IdManuNand = "X"
        rig.Dev.IdDevNand = "X"
        ClassDll.PutChip(0, "C2B1")
        ClassDll.PutChip(1, "EF21")
        rig.Start()
        Dim reps() As String = rig.Run("CheckId")
        ' Assert.Single also proves each socket is detected in exactly one report.
        Assert.Single(reps, Function(r) r.Contains("适配器#1: 检查到器件 MID=C2h, DID=B1"))
        Assert.Single(reps, Function(r) r.Contains("适配器#2: 检查到器件 MID=EFh, DID=21"))
        Assert.Contains(reps, Function(r) r.Contains("(#1=OK, #2=OK)"))
    End Sub

    <Fact>
    Public Sub BadBlocksOverThePartitionLimitFailThatChip()
        ' Chip #1 has bad blocks 2 and 3. With no partition table the whole chip is partition 0,
        ' so the second bad block, block 3, raises the count to 2, which is over the limit of 1.
        ClassDll.PutChip(0, Nothing, {2, 3})
        ClassDll.PutChip(1)
        rig.FillBuffer(6)
        rig.WriteIni(Sub(ByRef a)
                         ' Both stop flags are off so that only BadBlockMaxCound decides the
                         ' failure.
                         a.StopByBadBlockCount = False
                         a.StopByGoodBlocks = False
                         a.BadBlockMaxCound = 1
                     End Sub)
        rig.Start()
        Dim reps() As String = rig.Run("ProgramFlash")
        Assert.Contains(reps, Function(r) r.Contains("适配器#1: 编程错误(EWP03), 在块 3(3h), 所在分区0 坏块超限(2/2>1)!"))
        Assert.Contains(reps, Function(r) r.Contains("(#1=NG, #2=OK)"))
    End Sub

    <Fact>
    Public Sub PartitionModeProgramsEachPartitionFromTheTable()
        ' One bad block in each partition, each within that partition's spare blocks.
        ClassDll.PutChip(0, Nothing, {3, 7})
        ' Partition 0 covers blocks 2 to 5 and takes 2 data blocks (2 and 3). Partition 1 covers
        ' blocks 6 to 9 and takes 3 (6 to 8). Chip #1's bad blocks 3 and 7 each leave enough spare
        ' blocks.
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(10)
        WritePartitionTable({2, 5, 2}, {6, 9, 3})
        rig.WriteIni(Sub(ByRef a)
                         a.SkipBadBlockMode = 1
                         a.StopByBadBlockCount = False
                     End Sub)
        rig.Start()
        Dim reps() As String = rig.Run("ProgramFlash")
        Assert.Contains(reps, Function(r) r.Contains("Partition #02: 6 -9 *3 #1."))
        Assert.Contains(reps, Function(r) r.Contains("Verify device success."))
        Assert.Contains(reps, Function(r) r.Contains("(#1=OK, #2=OK)"))
        ' Socket #1 places partition 0's second block past its bad block 3, and partition 1's
        ' last two blocks past its bad block 7.
        Assert.Equal(Rig.Block(data, 3), ClassDll.ReadChip(0, 4))
        ' Socket #2 has no bad blocks, so data block 3 stays at block 3.
        Assert.Equal(Rig.Block(data, 3), ClassDll.ReadChip(1, 3))
        For b As Integer = 6 To 8
            ' Data blocks 6, 7 and 8 land at blocks 6, 8 and 9 on chip #1, because block 7 is
            ' skipped.
            Assert.Equal(Rig.Block(data, b), ClassDll.ReadChip(0, If(b = 6, b, b + 1)))
        Next
        ' Blocks 0 and 1 lie outside every partition, and block 9 is the unused spare of partition
        ' 1, so all three must still read erased.
        For Each b As Integer In {0, 1, 9}
            Assert.Equal(Enumerable.Repeat(CByte(&HFF), Rig.BlockSize), ClassDll.ReadChip(1, b))
        Next
    End Sub

    ''' <summary>buffer1.buf: records of start block, end block, blocks to program (Int32 each) and 4 spare bytes.</summary>
    Private Sub WritePartitionTable(ByVal ParamArray parts()() As Integer)
        Dim table As New List(Of Byte)
        For Each part As Integer() In parts
            ' The trailing -1 fills the 4 spare bytes of each record with FF, which makes each
            ' record 16 bytes. BitConverter writes in machine byte order.
            For Each v As Integer In part.Concat({-1})
                table.AddRange(BitConverter.GetBytes(v))
            Next
        Next
        File.WriteAllBytes(Path.Combine(rig.Opt.BufferPath, "buffer1.buf"), table.ToArray())
    End Sub

    <Fact>
    Public Sub APartitionPastTwoGiBIsProgrammedAndVerified()
        ' The L suffix keeps the size in Long, since the chip's byte size would not fit an Int32.
        rig.Dev.SizeNand = {32768L * Rig.BlockSize}
        rig.Dev.SizeNandBlockSum = {32768}
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        ' Buffer0.buf has the chip's size, with data in blocks 20000 and 20001 only.
        Dim data(2 * Rig.BlockSize - 1) As Byte
        Dim r As New Random(1)
        r.NextBytes(data)
        Using fs As New FileStream(rig.BufferFile, FileMode.Create)
            ' SetLength makes the file the chip's full size. Every byte outside the two written
            ' blocks stays zero.
            fs.SetLength(rig.Dev.SizeNand(0))
            ' The seek offset is multiplied as Long, so block 20000 is reached without overflow.
            fs.Seek(20000L * Rig.BlockSize, SeekOrigin.Begin)
            fs.Write(data, 0, data.Length)
        End Using
        ' Two data blocks go into blocks 20000 to 20003. Socket #2 is checked at block 20001 for
        ' data block 1.
        WritePartitionTable({20000, 20003, 2})
        rig.WriteIni(Sub(ByRef a) a.SkipBadBlockMode = 1)
        rig.Start()
        Dim reps() As String = rig.Run("ProgramFlash")
        Assert.Contains(reps, Function(x) x.Contains("Verify device success."))
        Assert.Contains(reps, Function(x) x.Contains("(#1=OK, #2=OK)"))
        Assert.Equal(Rig.Block(data, 1), ClassDll.ReadChip(1, 20001))
    End Sub

    <Fact>
    Public Sub ReadFlashWritesAParOfItsOwnBlocksForEachChipEnable()
        ' Every size array has two entries, one per chip enable, and each chip enable is 8 blocks.
        rig.Dev.SizeNand = {8L * Rig.BlockSize, 8L * Rig.BlockSize}
        rig.Dev.SizeNandBlockSum = {8, 8}
        rig.Dev.SizeNandBlock = {Rig.BlockSize, Rig.BlockSize}
        rig.Dev.SizeNandPage = {2048, 2048}
        rig.Dev.SizeNandMain = {2048, 2048}
        rig.Dev.SizeNandSpare = {0, 0}
        rig.Dev.BwNand = {8, 8}
        ClassDll.PutChip(0)
        rig.Start()
        Assert.Contains(rig.Run("ReadFlash"), Function(x) x.Contains("读取完成 (#1=OK)"))
        For ce As Integer = 0 To 1
            Dim par() As String = File.ReadAllLines(Path.Combine(rig.Opt.BufferPath, "Buffer" & ce & ".par"))
            ' Each .par file must have 8 in its fourth comma field and nine lines, one more than
            ' its eight blocks.
            Assert.Equal("8", par(0).Split(","c)(3))
            Assert.Equal(9, par.Length)
        Next
    End Sub

    <Fact>
    Public Sub ADisabledSocketIsLeftOut()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(1)
        ' Setting MdNc(0) to 2 on the options, not through WriteIni, is what leaves socket #2 out
        ' here.
        rig.Opt.MdNc(0) = 2
        rig.Start()
        Dim reps() As String = rig.Run("ProgramFlash")
        Assert.Contains(reps, Function(r) r.Contains("编程完成 (#1=OK),"))
        ' The left-out socket reports 254, and its chip stays erased.
        Assert.Equal({1, 254}, Rig.Results(reps, "StopProgram").Take(2).ToArray())
        Assert.Equal(Rig.Block(data, 0), ClassDll.ReadChip(0, 0))
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), Rig.BlockSize), ClassDll.ReadChip(1, 0))
    End Sub

    <Fact>
    Public Sub VerifyAllowsTheSwapBitsPerSector()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(1)
        rig.WriteIni(Sub(ByRef a)
                         ' One differing bit is allowed in each 512-byte sector.
                         a.SwBit = 1
                         a.SwByte = 512
                     End Sub)
        rig.Start()
        rig.Run("ProgramFlash")
        ' Flipping one bit of byte 10 puts a single error in sector 0, which is within the
        ' allowance, so both sockets still pass.
        data(10) = data(10) Xor CByte(1)
        File.WriteAllBytes(rig.BufferFile, data)
        Assert.Contains(rig.Run("VerifyFlash"), Function(r) r.Contains("(#1=OK, #2=OK)"))
        ' The earlier flip is kept, so byte 500, still in sector 0 (bytes 0 to 511), makes two
        ' differing bits. Both chips then fail at block 0 with EVP06.
        data(500) = data(500) Xor CByte(&H80)
        File.WriteAllBytes(rig.BufferFile, data)
        Dim reps() As String = rig.Run("VerifyFlash")
        Assert.Contains(reps, Function(r) r.Contains("适配器#1: 校验错误(EVP06), 在块 0(0h)"))
        Assert.Contains(reps, Function(r) r.Contains("(#1=NG, #2=NG)"))
    End Sub

    <Fact>
    Public Sub HardCopyModeReadsEveryBlockInPlace()
        ClassDll.PutChip(0, Nothing, {2})
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(4)
        ' Mode 2 programs each block at its own address and leaves the bad block 2 unwritten,
        ' without shifting later blocks.
        rig.WriteIni(Sub(ByRef a) a.SkipBadBlockMode = 2)
        rig.Start()
        Assert.Contains(rig.Run("ProgramFlash"), Function(r) r.Contains("(#1=OK, #2=OK)"))
        ' Zeroing the buffer ensures that the bytes compared afterwards come only from the chip's
        ' readback.
        File.WriteAllBytes(rig.BufferFile, New Byte(data.Length - 1) {})
        Dim reps() As String = rig.Run("ReadFlash")
        Assert.Contains(reps, Function(r) r.Contains("校验器件完成"))
        Assert.Contains(reps, Function(r) r.Contains("读取完成 (#1=OK)"))
        ' The bad block sat out the program and reads back erased, in its own place.
        Dim expected() As Byte = CType(data.Clone(), Byte())
        ' The expected image is the original data with block 2 set to FF. Block 3 stays at block
        ' 3.
        Array.Copy(Enumerable.Repeat(CByte(&HFF), Rig.BlockSize).ToArray(), 0, expected, 2 * Rig.BlockSize, Rig.BlockSize)
        Assert.Equal(expected, File.ReadAllBytes(rig.BufferFile))
    End Sub
End Class
