Imports System.IO
Imports System.Threading
Imports UP2013Module.ModuleDLL
Imports UP2013DLL

''' <summary>
''' What the main program does around the plug-in, for the tests: a work folder (BUF, INI, LOG),
''' one small SPI NAND device, the options, Buffer0.buf, and a ClassApp whose reports are kept.
''' </summary>
Friend Class Rig
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "galnevia-" & Guid.NewGuid().ToString("N"))
    Public Dev As New gDeviceStructure With {.Md = 2, .Manu = "DEMO", .Device = "SPINAND-8M", .IdManuNand = "9A", .IdDevNand = "B1",
        .types = "SPINAND", .BlockFormat = "X", .SizeNand = {64L * 131072}, .SizeNandBlockSum = {64}, .SizeNandBlock = {131072},
        .SizeNandPage = {2048}, .SizeNandMain = {2048}, .SizeNandSpare = {0}, .BwNand = {8}}
    Public Opt As gOptionStructure
    Public App As GALNEVIA.ClassApp
    Public ReadOnly Reports As New List(Of String)
    Public Const BlockSize As Integer = 131072

    Public Sub New()
        For Each folder As String In {"BUF", "INI", "LOG"}
            Directory.CreateDirectory(Path.Combine(Work, folder))
        Next
        Opt = New gOptionStructure With {.BufferPath = Path.Combine(Work, "BUF"), .LogPath = Path.Combine(Work, "LOG"),
            .Language = "English", .MdNc = New Integer(7) {}, .SelectArea = {True, False, False, False, False}}
        For s As Integer = 0 To 7
            ClassDll.TakeChip(s)
        Next
    End Sub

    Public Sub Dispose()
        Directory.Delete(Work, True)
    End Sub

    ''' <summary>Creates the ClassApp as the main program does: Dev, Opt, then GetAppIni.</summary>
    Public Function Start() As GALNEVIA.ClassApp
        App = New GALNEVIA.ClassApp
        AddHandler App.ReportApp, Sub(rep As String)
                                      SyncLock Reports
                                          Reports.Add(rep)
                                      End SyncLock
                                  End Sub
        App.Dev = Dev
        App.Opt = Opt
        App.GetAppIni(False)
        Return App
    End Function

    Public ReadOnly Property IniFile As String
        Get
            Return Path.Combine(Work, "INI", "SpiNAND_DB63_UID.ini")
        End Get
    End Property

    ''' <summary>The first-run settings, changed by the test, written where GetAppIni reads them.</summary>
    Public Sub WriteIni(ByVal change As ChangeIni)
        Dim a As New GALNEVIA.ModuleApp.AppIniStructure
        GALNEVIA.ModuleApp.ReadAppIni(True, a, Dev, Opt, IniFile)
        change(a)
        GALNEVIA.ModuleApp.WriteAppIni(a, IniFile)
    End Sub
    Friend Delegate Sub ChangeIni(ByRef a As GALNEVIA.ModuleApp.AppIniStructure)

    ''' <summary>Buffer0.buf: blocks of a pattern that differs per block, the rest FF.</summary>
    Public Function FillBuffer(ByVal blocks As Integer) As Byte()
        Dim data(CInt(Dev.SizeNand(0)) - 1) As Byte
        Dim r As New Random(blocks)
        r.NextBytes(data)
        For i As Integer = blocks * BlockSize To data.Length - 1
            data(i) = &HFF
        Next
        File.WriteAllBytes(BufferFile, data)
        Return data
    End Function

    Public ReadOnly Property BufferFile As String
        Get
            Return Path.Combine(Opt.BufferPath, "Buffer0.buf")
        End Get
    End Property

    ''' <summary>Runs a job to its end, on this thread, as FlashDoWork's thread does.</summary>
    Public Function Run(ByVal job As String) As String()
        SyncLock Reports
            Reports.Clear()
        End SyncLock
        App.ThreadDowork(job)
        SyncLock Reports
            Return Reports.ToArray()
        End SyncLock
    End Function

    ''' <summary>Waits until a report holds the text (FlashDoWork jobs).</summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Integer = 30) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do While Now < until
            SyncLock Reports
                If Reports.Any(Function(r) r.Contains(text)) Then Return True
            End SyncLock
            Thread.Sleep(50)
        Loop
        Return False
    End Function

    ''' <summary>Socket results 0..7 of the last report with this Oper.</summary>
    Public Shared Function Results(ByVal reports() As String, ByVal oper As String) As Integer()
        Dim rep As String = reports.Last(Function(r) Field(r, 1) = oper)
        Return Field(rep, 2).Split({"++"}, StringSplitOptions.None).Take(8).Select(Function(s) CInt(s)).ToArray()
    End Function

    Public Shared Function Block(ByVal data() As Byte, ByVal b As Integer) As Byte()
        Return data.Skip(b * BlockSize).Take(BlockSize).ToArray()
    End Function

    Public Shared Function Field(ByVal rep As String, ByVal index As Integer) As String
        Return rep.Split({"//"}, StringSplitOptions.None)(index)
    End Function
End Class

''' <summary>A test class with a fresh rig per test, its work folder removed afterwards.</summary>
Public MustInherit Class RigTests
    Implements IDisposable

    Friend ReadOnly rig As New Rig()

    Public Sub Dispose() Implements IDisposable.Dispose
        rig.Dispose()
    End Sub
End Class
