' Drives one programming run of a multi-slot device programmer through a wrapped DLL object, and
' turns status into one delimited string raised as the ReportFlash event. The Dev and Opt setters
' push the device and option structures into both this class and the DLL object; Opt must be set
' before any reporting or partition parsing because it allocates the result and tip arrays.
' StartProgram clears cancel state, checks adapter contact, loads a library, powers the slots and
' marks them as programming. Every stage writes status into the shared mRep record and calls
' Report, which emits it and resets the transient fields. Slot state is a bitmask in which bit i
' stands for slot i, from 0 to 7, and Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text

Imports Module848Pro.ModulePublic
Imports UP2013Module.ModuleDLL
Imports UP2013SpiAdapter.ClassSpiAdapter
Imports UP2013Spi
Imports UP2013DLL

Imports GALNEVIA.ModuleApp.XlsStructure
Imports GALNEVIA.ModuleApp.XlsClass
Imports Scripting
Imports System.Threading
Imports System.Math
Imports GALNEVIA.ModuleApp
Imports UP2013Module
Imports libUP2013SpiBb64


Partial Friend Class ClassFlash
    Private mSpiReg(63) As Byte
    Private mSpiUid(16383) As Byte  '128*128

    Private mIdm(7) As String
    Private mIdv(7) As String
    Private mPsn(7) As String

    Private mBBT() As Byte
    Private mBadBlocks(7) As Integer
    ''' <summary>
    ''' Filled by CalcPar for each area and partition: 0 when the partition checksum is zero, 255
    ''' when the checksum equals size times 255, and 1 otherwise.
    ''' </summary>
    Private mParData00FF01(7, 0) As Integer
    Private mErrorByAdapter As Boolean = False
    Private mMdErrorByCid As Integer
    Private mMdErrorByOtp As Integer
    Private mMdErrorByBlank As Integer

    ''' <summary>
    ''' GetDirectoryRoot yields the drive root of the application folder, so an application in
    ''' C:\Tools\App logs under C:\Up848ProLog\.
    ''' </summary>
    Private cLogPathRoot As String = IO.Directory.GetDirectoryRoot(My.Application.Info.DirectoryPath) + "Up848ProLog\"


    Private mRep As UP2013Module.ModuleDLL.gReportStructure

    ''' <summary>
    ''' WithEvents is what lets ReportDll attach to the DLL object's ReportDll event and forward it.
    ''' </summary>
    Private WithEvents clsDll As New UP2013DLL.ClassDll

    Public Event ReportFlash As ReportFlashEventHandler

    Private mDev As UP2013Module.ModuleDLL.gDeviceStructure
    Private mPar As UP2013Module.ModuleDLL.gPartStructure
    ''' <summary>
    ''' CalcPar sets an entry to 1 when that area's .par file holds only its header line.
    ''' </summary>
    Private mParCountArea(4) As Integer
    Private mOpt As UP2013Module.ModuleDLL.gOptionStructure

    Private mBusy As Boolean = False
    Private mCanHighSpeed As Boolean

    Private mLBA(1, 19) As Byte
    Private mPBA(1, 19) As Byte
    Private mSR(23) As Byte
    Private mLUTF(7) As Boolean

    Private mPart() As Integer
    Private mPartLen As Integer = 6
    Private mPartCount As Integer = 1

    Private mDBT_Count As Integer
    Private mDBT_FF(0) As Integer

    Public Property Dev As UP2013Module.ModuleDLL.gDeviceStructure
        Get
            Return mDev
        End Get
        Set(ByVal value As UP2013Module.ModuleDLL.gDeviceStructure)
            ' The DLL object gets the same structure so both sides work on one device description;
            ' the area names then follow the count of NAND sizes, and the array always has nine
            ' entries.
            mDev = value
            clsDll.Dev = value
            If mDev.SizeNand.Length = 1 Then
                gAreaName = New String() {" USER", " PART", "", "", "", "", "", "", ""}
            ElseIf mDev.SizeNand.Length = 2 Then
                gAreaName = New String() {" CE0", " CE1", " PART", "", "", "", "", "", ""}
            Else
                gAreaName = New String() {" CE0", " CE1", " CE2", " CE3", " PART", "", "", "", ""}
            End If
        End Set
    End Property

    Public Property Opt As UP2013Module.ModuleDLL.gOptionStructure
        Get
            Return mOpt
        End Get
        Set(ByVal value As UP2013Module.ModuleDLL.gOptionStructure)
            mOpt = value
            mLanguage = mOpt.Language
            ' AppId has to be in place before MdNc is indexed with it below.
            mRep.AppId = mOpt.AppId
            clsDll.Opt = value

            mRep.AppId = mOpt.AppId
            mRep.MdNc = mOpt.MdNc(mRep.AppId)
            ' Res and Tip get 16 entries, while the report loops only use indexes 0 to 7.
            mRep.Res = New UP2013Module.ModuleDLL.gRes(15) {}
            mRep.Tip = New String(15) {}

            ' The partition arrays are reset to five areas (0 to 4) with one partition each until
            ' CalcPar grows them.
            ReDim mPar.ParAddrFile(4, 0)
            ReDim mPar.ParAddrCard(4, 0)
            ReDim mPar.ParAddrChip(4, 0)
            ReDim mPar.ParSize(4, 0)
            ReDim mPar.ParCheckSum(4, 0)
            ReDim mPar.DataSize(4)
            ReDim mPar.AreaCheckSum(4)
            ReDim mParCountArea(4)

            gcUser = GetOemUserName()
        End Set
    End Property

    Private mAppIni As ModuleApp.AppIniStructure
    Public WriteOnly Property AppIni As ModuleApp.AppIniStructure
        Set(ByVal value As ModuleApp.AppIniStructure)
            mAppIni = value
        End Set
    End Property

    Public WriteOnly Property Oper As String
        Set(ByVal value As String)
            mRep.OperByUpMain = value
        End Set
    End Property

    Private mOk As Boolean
    Public Property Ok As Boolean
        Get
            Return mOk
        End Get
        Set(ByVal value As Boolean)
            mOk = value
        End Set
    End Property

    Public mCancel As Boolean = False
    Public Property Cancel As Boolean
        Get
            Return mCancel
        End Get
        Set(ByVal value As Boolean)
            clsDll.Cancel = True
            mCancel = True
            mBusy = False
        End Set
    End Property

    Public Property StartByAuto As Integer
        Get
            Return mRep.StartByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.StartByAuto = value
        End Set
    End Property

    Public Property RetryByAuto As Integer
        Get
            Return mRep.RetryByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.RetryByAuto = value
        End Set
    End Property

    Public Property RetryStartByAuto As Integer
        Get
            Return mRep.RetryByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.RetryByAuto = value
            mRep.StartByAuto = value
        End Set
    End Property

    Public Property VerifyByAuto As Integer
        Get
            Return mRep.VerifyByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.VerifyByAuto = value
        End Set
    End Property

    Public Property StopByAuto As Boolean
        Get
            Return mRep.StopByAuto
        End Get
        Set(ByVal value As Boolean)
            mRep.StopByAuto = value
        End Set
    End Property

    Private mShowTouch As Boolean
    Public WriteOnly Property ShowTouch As Boolean
        Set(ByVal value As Boolean)
            mShowTouch = value
        End Set
    End Property

    Public WriteOnly Property ReConnect As Boolean
        Set(ByVal value As Boolean)
            ' Only True triggers the reconnect; assigning False does nothing.
            If value = True Then clsDll.rc()
        End Set
    End Property

    Public Function GetDev() As Boolean
        GetDev = clsDll.GetDev
        ' The device structure is copied back only on success, so a failed read keeps the previous
        ' mDev; writing the field directly skips the Dev setter, so gAreaName is not recomputed
        ' here.
        If GetDev Then mDev = clsDll.Dev
    End Function

    Public Function GetOpt() As Boolean
        GetOpt = clsDll.GetOpt
        If GetOpt Then mOpt = clsDll.Opt
    End Function

    Public Function GetDat() As Boolean
        GetDat = clsDll.GetDat
    End Function

    Private mLanguage As String 'Language as string
    Public Function Lang(ByVal chi As String, ByVal eng As String) As String
        ' With Option Compare Text, "chinese" also matches; any other value, including an unset
        ' one, selects the English text.
        If mLanguage = "Chinese" Then
            Return chi
        Else
            Return eng
        End If
    End Function

    Private Sub ReportDll(ByVal rep As String) Handles clsDll.ReportDll
        ' The DLL's report string is forwarded to listeners unchanged.
        RaiseEvent ReportFlash(rep)
    End Sub

    Private Sub CreateNewPar(ByVal area As Integer)
        Dim files As String = mOpt.BufferPath & "\Buffer" & area.ToString & ".par"
        If IO.File.Exists(files) Then IO.File.Delete(files)
        Dim s(0) As String
        ' The header has the same five comma fields CalcPar expects; because the file has no
        ' partition lines, CalcPar treats it as an area with zero partitions.
        s(0) = mDev.Manu & "," & mDev.Device & ",NewPar,0,0"
        IO.File.WriteAllLines(files, s)
    End Sub

    Private mErrorMassCont(7) As Integer
    ''' <summary>
    ''' Emits
    ''' AppId//Oper//Res0++...++Res7++ResAll//Tip0++...++Tip7//Info//Log//Color//Prog//ProgText//Times//Ts
    ''' as a single event string. It then clears the one-shot text fields so the next report does
    ''' not repeat them.
    ''' </summary>
    Public Sub Report()
        Dim v, vv As String
        Dim i As Integer

        v = ""
        vv = ""
        For i = 0 To 6
            v = v & mRep.Res(i) & "++"
            vv = vv & mRep.Tip(i) & "++"
        Next i
        v = v & mRep.Res(7)
        vv = vv & mRep.Tip(7)

        ' Progress is capped so that listeners never see more than 100.
        If mRep.Prog > 100 Then mRep.Prog = 100
        Dim s As String
        s = mRep.AppId & "//" & mRep.Oper & "//" + v & "++" & mRep.ResAll & "//" + vv & "//" & mRep.Info & "//" & mRep.Log & "//" & mRep.Color & "//" & mRep.Prog & "//" & mRep.ProgText & "//" & Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportFlash(s)

        mRep.Color = 7
        mRep.Info = ""
        mRep.Log = ""
        mRep.TipAll = ""
        mRep.ProgText = ""

        '转换错误字符串
        For i = 0 To 7
            ' Codes other than 0 to 3 are shown once and then reset to 8; for example, 254 for an
            ' idle slot or 11 from ReportErrorByMd becomes 8 after this report.
            If (mRep.Res(i) = 1) Or (mRep.Res(i) = 0) Or (mRep.Res(i) = 2) Or (mRep.Res(i) = 3) Then
            Else
                mRep.Res(i) = 8
            End If
            mRep.Tip(i) = ""
        Next
    End Sub

    Public Sub InitReport()
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        Dim i As Integer
        ' Every slot and the overall result start at 8, and progress starts at 1.
        For i = 0 To 7
            mRep.Res(i) = 8
            mRep.Tip(i) = ""
        Next
        mRep.ResAll = 8
        mRep.Info = ""
        mRep.Log = ""
        mRep.Prog = 1
        mRep.ProgText = ""
        mRep.Times = 0
        mRep.Ts = ""
    End Sub

    ''' <summary>
    ''' Slots flagged in MdNc are always forced to 254, whatever res is; other slots change only
    ''' when their bit is set in Md. For example, MdNc=4, Md=3, res=8 gives Res(0)=Res(1)=8 and
    ''' Res(2)=254, and the rest keep their values.
    ''' </summary>
    Public Sub ResAllByMd(ByVal res As UP2013Module.ModuleDLL.gRes)
        For i = 0 To 7
            ' 2 ^ i yields a Double, so CInt turns it into the integer bit mask for slot i.
            If (mRep.MdNc And CInt(2 ^ i)) <> 0 Then
                '排除空闲
                mRep.Res(i) = 254
            Else
                If (mRep.Md And CInt(2 ^ i)) <> 0 Then
                    mRep.Res(i) = res
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as ResAllByMd except that Md is ignored: every slot that is not idle gets res.
    ''' </summary>
    Public Sub ResAll(ByVal res As UP2013Module.ModuleDLL.gRes)
        For i = 0 To 7
            If (mRep.MdNc And CInt(2 ^ i)) <> 0 Then
                '排除空闲
                mRep.Res(i) = 254
            Else
                mRep.Res(i) = res
            End If
        Next
    End Sub

    Public Sub ReportStartMass(ByVal progtext As String, ByVal info As String)
        ' The start tick stored here is what the two-argument ReportSuccess subtracts to get the
        ' elapsed time.
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo"
        mRep.Prog = 0
        ' With empty info, only the timer, Oper and progress are reset; nothing is reported, and
        ' Oper stays DisplayInfo.
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        '----
        mRep.Info = "    " & info
        mRep.Log = "    " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 7
        For i As Integer = 0 To 7
            ' Only slots still pending (8) or already passing (1) get the step text; failed or
            ' idle slots keep their own tip.
            If (mRep.Res(i) = 1) Or (mRep.Res(i) = 8) Then
                mRep.Tip(i) = progtext
            End If
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub

    ''' <summary>
    ''' Like ReportStartMass, but it writes no Log line and resets the overall result to 8.
    ''' </summary>
    Public Sub ReportStart(ByVal progtext As String, ByVal info As String)
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo"
        mRep.Prog = 0
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        '----
        mRep.Info = "    " & info
        mRep.Color = 7
        mRep.ResAll = 8
        For i As Integer = 0 To 7
            If (mRep.Res(i) = 1) Or (mRep.Res(i) = 8) Then
                mRep.Tip(i) = progtext
            End If
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub

    Public Sub ReportAlarmSdk(ByVal info As String)
        ' Forwards to ReportAlarm only when IsVbSdk returns True; otherwise the alarm is dropped.
        If IsVbSdk() = True Then ReportAlarm(info)
    End Sub
    Public Sub ReportAlarm(ByVal info As String)
        mRep.Oper = "DisplayInfo"
        mRep.Info = "        " & info
        ' Colour 1 marks an alarm; unlike ReportAlarmMass, no Log line is written.
        mRep.Color = 1
        Report()
        mRep.Oper = "Programming"
    End Sub
    Public Sub ReportAlarmMass(ByVal info As String)
        mRep.Oper = "DisplayInfo"
        mRep.Info = "        " & info
        mRep.Log = "        " & info
        mRep.Color = 1
        Report()
        mRep.Oper = "Programming"
    End Sub

    Public Sub ReportSuccess(ByVal progtext As String, ByVal info As String)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        '-----
        mRep.Info = "        " & info & Lang(", 耗时 ", ", Elapsed Time ") & Format((My.Computer.Clock.TickCount - mRep.Times) / 1000, "#0.00") & "s   " & "(" & Now.ToString & ")"
        mRep.Color = 6
        mRep.ResAll = 1
        For i As Integer = 0 To 7
            If mRep.Res(i) = 1 Then
                mRep.Tip(i) = progtext
            End If
        Next
        Report()
    End Sub

    ''' <summary>
    ''' This overload takes the elapsed milliseconds from the caller instead of reading mRep.Times.
    ''' </summary>
    Public Sub ReportSuccess(ByVal progtext As String, ByVal info As String, ByVal Times As Single)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        '-----
        mRep.Info = "        " & info & Lang(", 耗时 ", ", Elapsed Time ") & Format(Times / 1000, "#0.00") & "s   " & "(" & Now.ToString & ")"
        mRep.Color = 6
        mRep.ResAll = 1
        For i As Integer = 0 To 7
            If mRep.Res(i) = 1 Then
                mRep.Tip(i) = progtext
            End If
        Next
        Report()
    End Sub

    Public Sub ReportError(ByVal progtext As String, ByVal info As String)
        ' All slots that are not idle are marked failed (0); idle slots become 254.
        mRep.ResAll = 0
        ResAll(0)
        mRep.ProgText = progtext
        '-----
        mRep.Info = "        " & info & "   " & "(" & Now.ToString & ")"
        mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info & "   " & "(" & Now.ToString & ")"
        mRep.Color = 5
        Report()
    End Sub
    Public Sub ReportError(ByVal d As Integer, ByVal progtext As String, ByVal info As String)
        ' Only slot d is marked failed and the overall result is left alone; d must be within the
        ' Res array set up by Opt.
        mRep.Res(d) = 0
        mRep.ProgText = progtext
        '-----
        mRep.Info = "        " & info & "   " & "(" & Now.ToString & ")"
        mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info & "   " & "(" & Now.ToString & ")"
        mRep.Color = 5
        Report()
    End Sub
    Public Sub ReportErrorByMd(ByVal md As Integer, ByVal progtext As String, ByVal info As String)
        For i As Integer = 0 To 7
            ' Slots whose bit is clear in md get 11 and slots with a set bit keep their result;
            ' for example, md=5 marks slots 1 and 3 to 7. Report turns the 11s back into 8
            ' afterwards.
            If (md And CInt(2 ^ i)) = 0 Then
                mRep.Res(i) = 11
            End If
        Next
        mRep.ProgText = progtext
        '-----
        mRep.Info = "        " & info & "   " & "(" & Now.ToString & ")"
        mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info & "   " & "(" & Now.ToString & ")"
        mRep.Color = 5
        Report()
    End Sub

    ''' <summary>
    ''' Returns True when the caller should stop. A result of 3 means a communication failure and is
    ''' reported with errcode in the text; otherwise only a pending cancel stops the run.
    ''' </summary>
    Public Function isCancel(ByVal res As UP2013Module.ModuleDLL.gRes, ByVal errcode As String) As Boolean
        If res = 3 Then
            mRep.CommError = True
            ' Clearing Md keeps later stages from driving any slot, and all slots are reported
            ' with code 3.
            mRep.Md = 0
            For i As Integer = 0 To 7
                mRep.Tip(i) = Lang("通信错误", "Comm Error")
            Next
            mRep.TipAll = Lang("通信错误", "Comm Error")
            mRep.ProgText = mRep.TipAll
            mRep.Info = "    数据通信错误(" + errcode + ")! 请重新启动设备 @ " & mRep.Oper & " (" & Now.ToString & ")"
            mRep.Log = Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & mRep.Info
            mRep.ResAll = 3
            ResAll(3)
            mRep.Color = 5
            Report()
            Threading.Thread.Sleep(50)
            Return True
        Else
            If mCancel = True Then
                ' An overall result of 128 is turned into 8 and reported once before stopping.
                If mRep.ResAll = 128 Then
                    mRep.ResAll = 8
                    Report()
                End If
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function isCancel(ByVal res As UP2013Module.ModuleDLL.gRes) As Boolean
        If res = 3 Then
            mRep.CommError = True
            mRep.Md = 0
            For i As Integer = 0 To 7
                mRep.Tip(i) = Lang("通信错误", "Comm Error")
            Next
            mRep.TipAll = Lang("通信错误", "Comm Error")
            mRep.ProgText = mRep.TipAll
            mRep.Info = "    数据通信错误! 请重新启动设备 @ " & mRep.Oper & " (" & Now.ToString & ")"
            mRep.Log = Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & mRep.Info
            mRep.ResAll = 3
            ResAll(3)
            mRep.Color = 5
            Report()
            Threading.Thread.Sleep(50)
            Return True
        Else
            If mCancel = True Then
                If mRep.ResAll = 128 Then
                    mRep.ResAll = 8
                    Report()
                End If
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function CalcPar(ByRef par As UP2013Module.ModuleDLL.gPartStructure, ByVal SelectArea() As Boolean) As Boolean
        Dim maxcount, partsum As Integer
        Dim s As String
        Try
            ReDim par.ParAddrFile(4, 0)
            ReDim par.ParAddrCard(4, 0)
            ReDim par.ParAddrChip(4, 0)
            ReDim par.ParSize(4, 0)
            ReDim par.ParCheckSum(4, 0)
            ReDim par.DataSize(4)
            ReDim par.AreaCheckSum(4)
            ReDim mParCountArea(4)
            ' Every write to par goes to the caller's structure, while mParCountArea and
            ' mParData00FF01 are the class fields.
            ReDim mParData00FF01(4, mDev.SizeNandBlockSum(0) - 1)
            For i As Integer = 0 To UBound(mDev.SizeNand)
                If SelectArea(i) = False Then Continue For
                s = mOpt.BufferPath & "\Buffer" & i.ToString & ".par"
                If IO.File.Exists(s) = False Then Continue For
                Dim parfile() As String = IO.File.ReadAllLines(s)
                If parfile.Length = 0 Then
                    ReportError("分区表错误", "分区表格式错误" & i & "!")
                    CalcPar = False
                    Exit Function
                End If

                Dim spt() As String = Split(parfile(0), ",")
                ' The partition count is the line count minus the header line.
                partsum = parfile.Length - 1

                '初始化数组
                If partsum > maxcount Then
                    ' VB can only resize the last dimension with Preserve, so the area dimension
                    ' stays 0 to 4 and the partition dimension grows to the largest count seen.
                    ' For example, areas with 3 and then 5 partitions end with a second bound of
                    ' 5.
                    ReDim Preserve par.ParAddrFile(4, partsum)
                    ReDim Preserve par.ParAddrCard(4, partsum)
                    ReDim Preserve par.ParAddrChip(4, partsum)
                    ReDim Preserve par.ParSize(4, partsum)
                    ReDim Preserve par.ParCheckSum(4, partsum)
                    maxcount = partsum
                End If

                If partsum = 0 Then
                    par.ParAddrFile(i, 0) = 0
                    par.ParAddrCard(i, 0) = 0
                    par.ParAddrChip(i, 0) = 0
                    par.ParSize(i, 0) = 0
                    par.DataSize(i) = 0

                    par.ParCheckSum(i, 0) = 0
                    mParData00FF01(i, 0) = 0
                    mParCountArea(i) = 1
                Else
                    par.DataSize(i) = 0
                    For j As Integer = 0 To partsum - 1
                        spt = Split(parfile(j + 1), ",")
                        ' Lines with any other field count are skipped, so their slots stay zero
                        ' and do not add to the data size.
                        If spt.Length = 5 Then
                            ' CLng of "&h" plus the text parses hexadecimal; for example, "1F"
                            ' gives 31.
                            par.ParAddrFile(i, j) = CLng("&h" + spt(0))
                            par.ParAddrCard(i, j) = CLng("&h" + spt(1))
                            par.ParAddrChip(i, j) = CLng("&h" + spt(2))
                            par.ParSize(i, j) = CLng("&h" + spt(3))
                            par.DataSize(i) += par.ParSize(i, j)
                            par.ParCheckSum(i, j) = CLng("&h" + spt(4))
                            ' For example, a size of 100h with checksum FF00h (256*255) marks the
                            ' partition as all-FF data.
                            If par.ParCheckSum(i, j) = 0 Then
                                mParData00FF01(i, j) = 0
                            ElseIf par.ParCheckSum(i, j) = par.ParSize(i, j) * 255 Then
                                mParData00FF01(i, j) = 255
                            Else
                                mParData00FF01(i, j) = 1
                            End If
                        End If
                    Next
                    If par.DataSize(i) = 0 Then
                        ReportError("分区表错误", "解析分区表" & i.ToString & "错误[ECP3]! max=" & partsum.ToString)
                        CalcPar = False
                        Exit Function
                    End If

                    '----检查校验和
                    spt = Split(parfile(0), ",")
                    If spt.Length = 5 Then
                        Dim checksum As Long = CLng("&H" & spt(4))
                        Dim s1 As Long = 0
                        For ii As Integer = 0 To partsum - 1
                            s1 += par.ParCheckSum(i, ii)
                        Next
                        If s1 <> checksum Then
                            ReportError("分区表错误", "解析分区表" & i & "错误[ECP01]! Area=" & i.ToString)
                            CalcPar = False
                            Exit Function
                        End If
                        par.AreaCheckSum(i) = checksum
                        ' ParType is shared across areas, so the last area with a non-empty type
                        ' field wins.
                        If spt(2) <> "" Then par.ParType = spt(2)
                    Else
                        ReportError("分区表错误", "解析分区表" & i & "错误[ECP02]!")
                        CalcPar = False
                        Exit Function
                    End If
                End If
            Next i
            CalcPar = True
        Catch ex As Exception
            ' Any exception, such as non-hex text reaching CLng, cancels the run and drops all
            ' slots before reporting.
            mCancel = True
            mRep.Md = 0
            ReportError("", "分区表错误(ex): " & ex.ToString)
            CalcPar = False
        End Try
    End Function

    ''' <summary>
    ''' Lists the 1-based numbers of slots set in both MdStart and smd; for example, MdStart=FFh and
    ''' smd=5 give " (#1, #3)".
    ''' </summary>
    Public Function CalcAdNo(ByVal smd As Integer) As String
        Dim s As String = " ("
        For i As Integer = 0 To 7
            Dim md As Integer = CInt(2 ^ i)
            If (mRep.MdStart And md) = 0 Then
            Else
                If (smd And md) <> 0 Then
                    s = s + "#" + (i + 1).ToString + ", "
                End If
            End If
        Next
        ' The initial " (" is two characters long, so a length above 2 means at least one slot was
        ' added; the trailing ", " is then cut off, and with no slots the result is "*".
        If s.Length > 2 Then
            s = Mid(s, 1, s.Length - 2) + ")"
        Else
            s = "*"
        End If
        CalcAdNo = s
    End Function

    Public Function StartProgram(ByVal libNo As Integer, ByVal checkTouchMaster As Boolean) As Boolean
        StartProgram = False

        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ' The previous run's slots are shown as 11 before InitReport resets every slot to 8.
        ResAllByMd(11)
        Report()

        mOk = False
        mCancel = False
        mRep.CommError = False
        clsDll.Cancel = False
        InitReport()
        clsDll.LedOff(1)

        mRep.Oper = "CheckAd" '检查适配器
        ' If the adapter check fails, all slots are reported as communication errors and the run
        ' stops with False.
        If CheckForTouchSub(mRep.Md) = False Then
            ResAll(3)
            Report()
            Exit Function
        End If
        ' The contact check runs only when the option is set or in mass mode; otherwise every slot
        ' in Md counts as touched.
        If (mOpt.CheckTouch Or (mRep.MassMode = True)) = True Then
            If CheckTouch(mRep.TouchOk, checkTouchMaster) = False Then
                mRep.Md = 0
                Exit Function
            Else
                If (mRep.Md And mRep.TouchOk) <> mRep.Md Then '有防呆不良，需要取消
                    ' 511 has the low nine bits set, so subtracting TouchOk gives the slots that
                    ' did not make contact. For example, Md=0Fh and TouchOk=5 report slots #2 and
                    ' #4 (if they were started), and Md then shrinks to 5.
                    Dim s As String = CalcAdNo(mRep.Md And (511 - mRep.TouchOk))
                    mRep.Info = "        适配器接触不良" & s & "   " & "(" & Now.ToString & ")"
                    mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " 适配器接触不良" & s & "   " & "(" & Now.ToString & ")"
                    mRep.Color = 5
                    Report()
                    mRep.Md = mRep.Md And mRep.TouchOk
                End If
            End If
        Else
            mRep.TouchOk = mRep.Md
        End If

        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        Dim res As UP2013Module.ModuleDLL.gRes = clsDll.dlOne(libNo)
        If isCancel(res, "ECM001") Then Exit Function
        ' Power is applied only if at least one slot survived the contact check; otherwise the run
        ' still succeeds with nothing powered.
        If mRep.Md <> 0 Then
            If PowerOn(False) = False Then Exit Function
        End If


        mRep.Oper = "Programming"
        ResAllByMd(8)
        Report()

        Return True
    End Function


    Public Function PowerOn(ByVal vpp As Boolean) As Boolean
        Dim voltage As Integer
        Dim v(4) As Byte
        ' The slots in Md are powered; whatever the call leaves in voltage and v is passed on to
        ' DisplayOver for display.
        Dim ret As UP2013Module.ModuleDLL.gRes = clsDll.PowerOnOneByOne(mRep.Md, vpp, voltage, v)
        If isCancel(ret, "ECM002") Then Return False

        DisplayOver(voltage, v)

        ret = clsDll.ResetHard
        If isCancel(ret, "ECM003") Then Return False
        ' Any reset result other than pass, apart from communication failures already handled by
        ' isCancel, is reported as an alarm-coloured message and stops the run.
        If ret <> UP2013Module.ModuleDLL.gRes.ps Then
            mRep.Info = Lang("复位硬件错误", "Reset hardware error.")
            mRep.Log = mRep.Info
            mRep.Color = 5
            Report()
            Return False
        End If
        Return True
    End Function

End Class
