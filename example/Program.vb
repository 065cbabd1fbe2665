Imports System.IO
Imports System.Threading
Imports UP2013Module.ModuleDLL

''' <summary>
''' Plays the main program's part: Example.exe workFolder dataFile job... where a job is one of
''' ClassApp.FlashDoWork's jobs or Setting:ShowType (opens FormSetting for that ShowType).
''' </summary>
Module Program
    ' The reports of the running job.
    Private ReadOnly Reports As New List(Of String)

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe workFolder dataFile [job | Setting:ShowType]...")
            Return 2
        End If
        Dim work As String = Path.GetFullPath(args(0))
        For Each folder As String In {"BUF", "INI", "LOG"}
            Directory.CreateDirectory(Path.Combine(work, folder))
        Next

        ' One small SPI NAND: 64 blocks of 64 pages of 2048 bytes (its 64 spare bytes a page are left to the chip).
        Dim dev As New gDeviceStructure With {.Md = 2, .Manu = "DEMO", .Device = "SPINAND-8M", .IdManuNand = "9A", .IdDevNand = "B1",
            .types = "SPINAND", .BlockFormat = "X", .SizeNand = {64L * 131072}, .SizeNandBlockSum = {64}, .SizeNandBlock = {131072},
            .SizeNandPage = {2048}, .SizeNandMain = {2048}, .SizeNandSpare = {0}, .BwNand = {8}}
        Dim opt As New gOptionStructure With {.BufferPath = Path.Combine(work, "BUF"), .LogPath = Path.Combine(work, "LOG"),
            .Language = "English", .MdNc = New Integer(7) {}, .SelectArea = {True, False, False, False, False},
            .FileName = {args(1)}, .ChecksumAlgo = "CheckSum32", .PulseNand = 10, .TimeOutNand = 1000, .TimeEraseNand = 3000}

        ' Buffer0.buf: the data file, padded with FF to the chip's size.
        Dim buffer(CInt(dev.SizeNand(0)) - 1) As Byte
        For i As Integer = 0 To buffer.Length - 1
            buffer(i) = &HFF
        Next
        Dim data() As Byte = File.ReadAllBytes(args(1))
        Array.Copy(data, buffer, Math.Min(data.Length, buffer.Length))
        File.WriteAllBytes(Path.Combine(opt.BufferPath, "Buffer0.buf"), buffer)

        Dim app As New GALNEVIA.ClassApp
        AddHandler app.ReportApp, AddressOf Print
        app.Dev = dev
        app.Opt = opt
        app.GetAppIni(False)

        Dim jobs() As String = args.Skip(2).ToArray()
        Dim nextArg As Integer = 0
        Do While nextArg < jobs.Length
            Dim job As String = jobs(nextArg)
            nextArg += 1
            If job.StartsWith("Setting:") Then
                Dim form As New GALNEVIA.FormSetting
                AddHandler form.ReportApp, AddressOf Print
                form.Language = opt.Language
                form.Opt = opt
                form.Dev = dev
                form.ShowType = job.Substring(8)
                form.ShowDialog()
                If form.Ok Then app.GetAppIni(True)
            ElseIf job = "Cancel" Then
                ' A Cancel that follows no job (a job takes the one after it, below) only sets the flag and reports nothing.
                app.FlashDoWork(job)
            Else
                SyncLock Reports
                    Reports.Clear()
                End SyncLock
                app.FlashDoWork(job)
                If nextArg < jobs.Length AndAlso jobs(nextArg) = "Cancel" Then
                    nextArg += 1
                    ' The job clears its cancel flags just after its StartProgram report: Cancel waits for the next one.
                    WaitFor(Function(r) r.SkipWhile(Function(x) Oper(x) <> "StartProgram").Any(Function(x) Oper(x) <> "StartProgram"))
                    app.FlashDoWork("Cancel")
                ElseIf job = "MassProgram" Then
                    ' MassProgram runs until Cancel stops it: here after its first pass.
                    WaitFor(Function(r) r.Exists(Function(x) Oper(x) = "StopProgram"))
                    app.FlashDoWork("Cancel")
                End If
                ' A job ends with its StopProgram report, MassProgram with 停止量产.
                WaitFor(Function(r) r.Exists(Function(x) If(job = "MassProgram", Field(x, 8) = "停止量产", Oper(x) = "StopProgram")))
                Thread.Sleep(500)
            End If
        Loop
        Return 0
    End Function

    Private Sub Print(ByVal rep As String)
        SyncLock Reports
            Console.WriteLine(rep)
            Reports.Add(rep)
            Monitor.PulseAll(Reports)
        End SyncLock
    End Sub

    ''' <summary>Waits until the reports of the running job pass the test.</summary>
    Private Sub WaitFor(ByVal test As Predicate(Of List(Of String)))
        SyncLock Reports
            Do Until test(Reports)
                Monitor.Wait(Reports)
            Loop
        End SyncLock
    End Sub

    Private Function Field(ByVal rep As String, ByVal index As Integer) As String
        Return rep.Split({"//"}, StringSplitOptions.None)(index)
    End Function

    Private Function Oper(ByVal rep As String) As String
        Return Field(rep, 1)
    End Function
End Module
