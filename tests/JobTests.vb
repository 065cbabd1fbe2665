Imports System.IO
Imports UP2013DLL
Imports Xunit

''' <summary>Each ClassApp job once, on the stand-in device, as the main program starts it.</summary>
<Collection("device")>
Public Class JobTests
    Inherits RigTests

    <Fact>
    Public Sub CheckIdFindsBothChipsAndTheEmptySocket()
        ' Dev is a field of the rig, so Md changes in place. Start copies Dev into App, so it must
        ' be set first. Only two of the three sockets get chips, leaving #3 empty.
        rig.Dev.Md = 3
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.Start()
        Dim reps() As String = rig.Run("CheckId")
        Assert.Contains(reps, Function(r) r.Contains("适配器#1: 器件ID正确, MID=9Ah, DID=B1h"))
        Assert.Contains(reps, Function(r) r.Contains("适配器#2: 器件ID正确, MID=9Ah, DID=B1h"))
        Assert.Contains(reps, Function(r) r.Contains("适配器#3: 检查器件错误(ERD03)"))
        ' Results reads the socket field of the last StopProgram report. 1 is gRes.Ok and 0 is
        ' gError, so only #3 failed.
        Assert.Equal({1, 1, 0}, Rig.Results(reps, "StopProgram").Take(3).ToArray())
        Assert.Contains(reps, Function(r) r.Contains("(#1=OK, #2=OK, #3=NG)"))
    End Sub

    <Fact>
    Public Sub ProgramFlashWritesTheBufferAroundFactoryBadBlocks()
        ' The third argument marks factory bad blocks, here block 2 on socket #1.
        ClassDll.PutChip(0, Nothing, {2})
        ClassDll.PutChip(1)
        ' Four pattern blocks are followed by FF.
        Dim data() As Byte = rig.FillBuffer(4)
        rig.Start()
        Dim reps() As String = rig.Run("ProgramFlash")
        Assert.Contains(reps, Function(r) r.Contains("内含逐块校验"))
        Assert.Contains(reps, Function(r) r.Contains("(#1=OK, #2=OK)"))
        ' Socket #1 skips its bad block 2: buffer blocks 2 and 3 land in chip blocks 3 and 4.
        For b As Integer = 0 To 3
            Assert.Equal(Rig.Block(data, b), ClassDll.ReadChip(0, If(b < 2, b, b + 1)))
            Assert.Equal(Rig.Block(data, b), ClassDll.ReadChip(1, b))
        Next
    End Sub

    <Fact>
    Public Sub VerifyFlashFailsOnlyTheChipThatDiffers()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.FillBuffer(3)
        rig.Start()
        rig.Run("ProgramFlash")
        ' Putting chip 1 again gives socket #2 a chip without the programmed data, while socket #1
        ' keeps its chip.
        ClassDll.PutChip(1)
        Dim reps() As String = rig.Run("VerifyFlash")
        Assert.Contains(reps, Function(r) r.Contains("适配器#2: 校验错误(EVP06)"))
        Assert.Equal({1, 0}, Rig.Results(reps, "StopProgram").Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub ReadFlashReadsTheGoodBlocksBackAndVerifies()
        ClassDll.PutChip(0, Nothing, {2})
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(5)
        rig.Start()
        rig.Run("ProgramFlash")
        ' Zeroing the buffer file means the equality below holds only if ReadFlash wrote the chip
        ' data back.
        File.WriteAllBytes(rig.BufferFile, New Byte(data.Length - 1) {})
        Dim reps() As String = rig.Run("ReadFlash")
        Assert.Equal(data, File.ReadAllBytes(rig.BufferFile))
        Assert.True(File.Exists(Path.Combine(rig.Opt.BufferPath, "Buffer0.par")))
        Assert.Contains(reps, Function(r) r.Contains("Verify device success."))
        Assert.Contains(reps, Function(r) r.Contains("读取完成 (#1=OK)"))
        ' GetOpt returns the options as ReadFlash changed them: the file name is replaced and a
        ' USER checksum line is added.
        Dim opt As UP2013Module.ModuleDLL.gOptionStructure
        Assert.Contains(reps, Function(r) Rig.Field(r, 1) = "GetOptFromApp")
        Assert.True(rig.App.GetOpt(opt))
        Assert.Equal("已被读入数据代替", opt.FileName(0))
        Assert.StartsWith("USER    : ", opt.ChecksumValue(0))
    End Sub

    <Fact>
    Public Sub EraseFlashErasesTheGoodBlocksAndKeepsTheFactoryMarks()
        ClassDll.PutChip(0, Nothing, {3})
        ClassDll.PutChip(1)
        ' Programming first gives the erase data to clear.
        rig.FillBuffer(6)
        rig.Start()
        rig.Run("ProgramFlash")
        Dim reps() As String = rig.Run("EraseFlash")
        Assert.Contains(reps, Function(r) r.Contains("擦除完成 (#1=OK, #2=OK)"))
        Dim erased() As Byte = Enumerable.Repeat(CByte(&HFF), Rig.BlockSize).ToArray()
        ' Block 3 of socket #1 is its factory bad block, which the erase leaves out.
        For b As Integer = 0 To 7
            Assert.Equal(erased, ClassDll.ReadChip(1, b))
            If b <> 3 Then Assert.Equal(erased, ClassDll.ReadChip(0, b))
        Next
        ' The bad-block check after the erase still finds the factory bad block.
        Assert.Contains(reps, Function(r) r.Contains("适配器#1: 检测到芯片坏块数目共 1块: 3h."))
    End Sub

    <Fact>
    Public Sub BlankFlashPassesTheErasedChipAndFailsTheProgrammedOne()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        ' Block 0 stays erased, so the programmed chip is found at block 1.
        Dim data() As Byte = rig.FillBuffer(2)
        ' Block 0 becomes FF, and the file is written again because FillBuffer wrote it with the
        ' pattern.
        Array.Copy(Enumerable.Repeat(CByte(&HFF), Rig.BlockSize).ToArray(), data, Rig.BlockSize)
        File.WriteAllBytes(rig.BufferFile, data)
        rig.Start()
        rig.Run("ProgramFlash")
        ' Socket #1 gets a fresh chip with bad block 4, so it passes the blank check while #2
        ' keeps its data.
        ClassDll.PutChip(0, Nothing, {4})
        Dim reps() As String = rig.Run("BlankFlash")
        Assert.Contains(reps, Function(r) r.Contains("适配器#2: 查空错误(EBC06), 在块 1(1h)"))
        Assert.Contains(reps, Function(r) r.Contains("查空完成 (#1=OK, #2=NG)"))
    End Sub

    <Fact>
    Public Sub AutoProgramRunsTheFlowOfTheIni()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        Dim data() As Byte = rig.FillBuffer(3)
        rig.Start()
        ' The flow comes from the first-run INI that GetAppIni read in Start.
        Dim reps() As String = rig.Run("AutoProgram")
        For Each stage As String In {"适配器#2: 器件ID正确", "检测坏块完成", "Program device success.", "Verify device success.", "烧录完成 (#1=OK, #2=OK)"}
            Assert.Contains(reps, Function(r) r.Contains(stage))
        Next
        Assert.Equal(Rig.Block(data, 2), ClassDll.ReadChip(1, 2))
        ' The INI's blank check stops on chips that already hold data.
        reps = rig.Run("AutoProgram")
        Assert.Contains(reps, Function(r) r.Contains("查空错误(EBB02)"))
        Assert.Contains(reps, Function(r) r.Contains("烧录失败 (#1=NG, #2=NG)"))
    End Sub

    <Fact>
    Public Sub MassProgramWaitsForTheChipsToBeTakenAndCancelEndsIt()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.FillBuffer(2)
        ' FlashDoWork runs the job on its own thread, so WaitFor polls the reports.
        rig.Start().FlashDoWork("MassProgram")
        Assert.True(rig.WaitFor("烧录完成 (#1=OK, #2=OK)"))
        Assert.True(rig.WaitFor("wait for pick up devices"))
        ' Taking both chips ends the wait for pickup.
        ClassDll.TakeChip(0)
        ClassDll.TakeChip(1)
        Assert.True(rig.WaitFor("Already picked up device"))
        rig.App.FlashDoWork("Cancel")
        Assert.True(rig.WaitFor("停止量产烧录"))
        Assert.Contains(rig.Reports.ToArray(), Function(r) r.Contains("用户取消"))
    End Sub

    <Fact>
    Public Sub MassProgramByHandlerStartsOnItsSignals()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.FillBuffer(2)
        rig.Opt.StartByAuto = True
        rig.Start().FlashDoWork("MassProgram")
        Assert.True(rig.WaitFor("Notifyed by peripheral equipment to start program"))
        ' The failed one-second wait shows nothing was programmed before App.StartByAuto is set to
        ' 3.
        Assert.False(rig.WaitFor("烧录完成", 1))
        rig.App.StartByAuto = 3
        Assert.True(rig.WaitFor("烧录完成 (#1=OK, #2=OK)"))
        ' StopByAuto False doesn't count as a pickup, and True does.
        rig.App.StopByAuto = False
        Assert.False(rig.WaitFor("Devices are already picked up by peripheral equipment", 1))
        rig.App.StopByAuto = True
        Assert.True(rig.WaitFor("Devices are already picked up by peripheral equipment"))
        rig.App.FlashDoWork("Cancel")
        Assert.True(rig.WaitFor("停止量产烧录"))
    End Sub

    <Fact>
    Public Sub CancelStopsARunningJob()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.FillBuffer(1)
        rig.Start().FlashDoWork("MassProgram")
        Assert.True(rig.WaitFor("wait for pick up devices"))
        ' Cancel arrives while the job waits for pickup, and GetCancel reads True afterwards.
        rig.App.FlashDoWork("Cancel")
        Assert.True(rig.WaitFor("用户取消"))
        Assert.True(rig.App.GetCancel)
    End Sub

    <Fact>
    Public Sub GetAppIniTakesTheDefaultsThenTheSavedIni()
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.Start()
        Assert.Contains(rig.Run("CheckId"), Function(r) r.Contains("(#1=OK, #2=OK)"))
        ' AdNoOnce 2 is written after Start, so it takes effect only when GetAppIni(True) rereads
        ' the file. After that, CheckId checks only socket #2.
        rig.WriteIni(Sub(ByRef a) a.AdNoOnce = 2)
        Assert.True(rig.App.GetAppIni(True))
        Dim reps() As String = rig.Run("CheckId")
        Assert.Contains(reps, Function(r) r.Contains("正在检查器件 (#2)"))
        Assert.Contains(reps, Function(r) r.Contains("(#2=OK)"))
    End Sub
End Class
