Imports System.IO
Imports System.Threading
Imports UP2013Module.ModuleDLL

''' <summary>
''' Plays the main program's part: Example.exe workFolder dataFile job... where a job is one of
''' ClassApp.FlashDoWork's jobs or Setting:ShowType (opens FormSetting for that ShowType).
''' </summary>
Module Program
    Private ReadOnly Stops As New SemaphoreSlim(0)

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

        For Each job As String In args.Skip(2)
            If job.StartsWith("Setting:") Then
                Dim form As New GALNEVIA.FormSetting
                AddHandler form.ReportApp, AddressOf Print
                form.Language = opt.Language
                form.Opt = opt
                form.Dev = dev
                form.ShowType = job.Substring(8)
                form.ShowDialog()
                If form.Ok Then app.GetAppIni(True)
            Else
                ' A job ends with its StopProgram report; MassProgram runs until Cancel stops it.
                app.FlashDoWork(job)
                Stops.Wait()
                If job = "MassProgram" Then
                    app.FlashDoWork("Cancel")
                    Stops.Wait()
                End If
                Thread.Sleep(500)
            End If
        Next
        Return 0
    End Function

    Private Sub Print(ByVal rep As String)
        SyncLock Stops
            Console.WriteLine(rep)
        End SyncLock
        If rep.Split({"//"}, StringSplitOptions.None)(1) = "StopProgram" Then Stops.Release()
    End Sub
End Module
