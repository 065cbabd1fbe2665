Option Compare Text
Imports System.IO
Imports UP2013Module.ModuleDLL
Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Public ReadOnly Property AppName() As String
        Get
            Return mAppName
        End Get
    End Property

    ''' <summary>
    ''' Picks the area names from the number of NAND sizes in the device. One size gives USER and
    ''' PART. Two sizes give CE0, CE1 and PART. Any other count, including zero, gives CE0 to CE3
    ''' and PART. The array always has nine entries, and the unused ones are empty strings.
    ''' </summary>
    Public WriteOnly Property Dev() As UP2013Module.ModuleDLL.gDeviceStructure
        Set(ByVal Value As UP2013Module.ModuleDLL.gDeviceStructure)
            mDev = Value
            If mDev.SizeNand.Length = 1 Then
                gAreaName = New String() {"USER", "PART", "", "", "", "", "", "", ""}
            ElseIf mDev.SizeNand.Length = 2 Then
                gAreaName = New String() {"CE0", "CE1", "PART", "", "", "", "", "", ""}
            Else
                gAreaName = New String() {"CE0", "CE1", "CE2", "CE3", "PART", "", "", "", ""}
            End If
        End Set
    End Property

    Public WriteOnly Property Master() As Boolean
        Set(ByVal Value As Boolean)
            mMaster = Value
        End Set
    End Property
    ''' <summary>
    ''' Opt has to be set before the form loads or UpdateAppDevOpt runs, because this setter builds
    ''' mAppIniFileName and sizes mRep.Res. The ini path drops the last four characters of
    ''' BufferPath, so "C:\ProgBuff" gives "C:\Prog\INI\" &amp; AppName &amp; ".ini". A BufferPath
    ''' shorter than four characters makes Strings.Left throw. Setting Opt also overwrites any
    ''' Language set earlier.
    ''' </summary>
    Public WriteOnly Property Opt() As UP2013Module.ModuleDLL.gOptionStructure
        Set(ByVal Value As UP2013Module.ModuleDLL.gOptionStructure)
            mOpt = Value
            mLanguage = mOpt.Language
            mAppIniFileName = Strings.Left(mOpt.BufferPath, mOpt.BufferPath.Length - 4) & "\INI\" & mAppName & ".ini"
            mRep.AppId = mOpt.AppId
            mRep.MdNc = mOpt.MdNc(mRep.AppId)
            ' ReDim without Preserve clears the arrays to 16 empty entries. Report reads Res(0) to
            ' Res(7), so this must come before any report is sent.
            ReDim mRep.Res(15)
            ReDim mRep.Tip(15)
            gcUser = GetOemUserName()
        End Set
    End Property
    Public ReadOnly Property Ok() As Boolean
        Get
            Return mOk
        End Get
    End Property
    Public ReadOnly Property ProNo() As Integer
        Get
            Return mProNo
        End Get
    End Property

    Public WriteOnly Property Language() As String
        Set(ByVal Value As String)
            mLanguage = Value
        End Set
    End Property
    ''' <summary>
    ''' Option Compare Text makes the test case-insensitive. So "english" also picks eng, while any
    ''' other value, including an empty one, picks chi.
    ''' </summary>
    Public Function Lang(ByVal chi As String, ByVal eng As String) As String
        If mLanguage = "English" Then Return eng Else Return chi
    End Function    '依据mLanguage返回字符串信息

    Private Sub AppComm(ByVal OperType As String)
        mRep.Oper = OperType
        Report()
    End Sub

    ''' <summary>
    ''' Joins Res(0)..Res(7) with "++", adds ResAll, then joins every field with "//". With AppId 3
    ''' the command starts "3//Nornal//r0++r1++...++r7++ResAll//". Times uses the format "#0.00", so
    ''' 1.5 becomes "1.50".
    ''' </summary>
    Private Sub Report()
        Dim Cmd As String
        Dim ResStr As String
        ResStr = ""
        For i As Integer = 0 To 6
            ResStr = ResStr & mRep.Res(i) & "++"
        Next
        ResStr = ResStr & mRep.Res(7)

        Cmd = CStr(mRep.AppId) & "//" & mRep.Oper & "//" & ResStr & "++" & mRep.ResAll & "//" & mRep.TipAll & "//" & mRep.Info & "//" & mRep.Log & "//" & mRep.Color & "//" & mRep.Prog & "//" & mRep.ProgText & "//" & Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportApp(Cmd)
        ' After the event, the one-shot fields go back to their defaults so the next report
        ' doesn't repeat them. Res, ResAll, Prog, Times and Ts are kept.
        mRep.Oper = "Nornal"
        mRep.Color = gColor.Black
        mRep.Info = ""
        mRep.Log = ""
        mRep.TipAll = ""
        mRep.ProgText = ""
    End Sub

    ''' <summary>
    ''' Marks all eight results as Open1 and clears the per-report fields. It relies on Res having
    ''' been sized by the Opt setter.
    ''' </summary>
    Private Sub InitReport()
        mRep.Oper = "Nornal"
        For i As Integer = 0 To 7
            mRep.Res(i) = gRes.Open1
        Next
        mRep.TipAll = ""
        mRep.Info = ""
        mRep.Log = ""
        mRep.Color = gColor.Black
        mRep.Prog = 0
        mRep.ProgText = ""
        mRep.Times = 0
        mRep.Ts = ""
    End Sub

    Private Sub ReportAlarm(ByVal info As String)
        ' The eight leading spaces indent alarm text, and the text is shown in red.
        mRep.Info = "        " & info
        mRep.Color = gColor.Red
        Report()
    End Sub

    ''' <summary>
    ''' normal routes the text to Info and mass routes it to Log. With both False the
    ''' SaveLogNormalMass report is still sent, with empty text.
    ''' </summary>
    Private Sub ReportSaveLog(ByVal info As String, normal As Boolean, mass As Boolean)
        If normal Then mRep.Info = info
        If mass Then mRep.Log = info
        mRep.Oper = "SaveLogNormalMass"
        Report()
    End Sub

    ''' <summary>
    ''' Msg(info) shows a message; Msg(info, title, question) asks and returns True on [Yes].
    ''' </summary>
    Private Function Msg(ByVal info As String, Optional ByVal title As String = mAppName, Optional ByVal question As String = "") As Boolean
        frmMsg = New FormMsgBox
        frmMsg.Text = title
        ' With no question, the box shows info alone and is locked. With a question, it is added
        ' after a blank line.
        frmMsg.Info = info & If(question = "", "", vbCrLf & vbCrLf & question)
        frmMsg.Lock = (question = "")
        frmMsg.ShowDialog(Me)
        frmMsg.Dispose()
        Return frmMsg.Yes
    End Function

    Public Sub UpdateAppDevOpt()
        Try
            Dim mainSize As Integer
            Dim SwBit As Integer
            Dim SwByte As Integer
            Dim BadBlockMaxCound As Integer
            ' Reloads the stored settings (False, unlike the True that ButtonDefault passes for
            ' defaults). Only the fields derived from the device are overwritten, and the result
            ' is written back.
            mUpdateAppDevOpt = True
            ReadAppIni(False, mAppIni, mDev, mOpt, mAppIniFileName)
            With mAppIni
                ' Only these three manufacturer names, compared in upper case, turn off stopping
                ' on a chip ID mismatch.
                If UCase(mDev.Manu) = "GENERAL" Or UCase(mDev.Manu) = "NAND" Or UCase(mDev.Manu) = "SPINAND" Then
                    .StopByIdOnce = False
                    .StopById = False
                Else
                    .StopByIdOnce = True
                    .StopById = True
                End If
                .StopIdm = mDev.IdManuNand
                .StopIdv = mDev.IdDevNand
                ' The last user block is the block count minus one, so 1024 blocks gives 1023.
                .UserBlockEnd = mDev.SizeNandBlockSum(0) - 1

                mainSize = mDev.SizeNandMain(0)
                ' A 512-byte main area puts the bad block mark at byte 517. Other sizes put it at
                ' the first spare byte, for example 2048.
                If mainSize = 512 Then
                    .BadBlockMarkAddr = mainSize + 5
                Else
                    .BadBlockMarkAddr = mainSize
                End If
                .BadBlockMarkValue = -1
                .BadBlockMarkPage = 1
                GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, SwBit, SwByte, BadBlockMaxCound)
                ' SwBit keeps its stored value when SwBitByPart is set. SwByte and
                ' BadBlockMaxCound are always replaced.
                If Not .SwBitByPart Then .SwBit = SwBit
                .SwByte = SwByte
                .BadBlockMaxCound = BadBlockMaxCound

                If .DataFileType = gDataFileType.Partition Or .DataFileType = gDataFileType.SmtImage Then
                    .SkipBadBlockMode = gBadBlockMode.Partition
                ElseIf Not mOpt.FileName Is Nothing AndAlso mOpt.FileName.Length > mDev.SizeNand.Length AndAlso File.Exists(mOpt.FileName(mDev.SizeNand.Length)) Then
                    .SkipBadBlockMode = gBadBlockMode.Partition
                End If
                ' A zero spare size overrides the SwBit set above with 0 and enables internal ECC.
                If mDev.SizeNandSpare(0) = 0 Then
                    .SwBit = 0
                    .IntEccEnable = True
                Else
                    .IntEccEnable = False
                End If
                .SpareFileEnable = True
                .SpareChipEnable = True

                ' Whether the last block is erased depends on the application name containing
                ' "EraseLast" in any case.
                If InStr(mAppName, "EraseLast", CompareMethod.Text) > 0 Then
                    .EraseLast = True
                    .EraseLastCount = 0
                Else
                    .EraseLast = False
                    .EraseLastCount = 0
                End If
            End With


            WriteAppIni(mAppIni, mAppIniFileName)
        Catch ex As Exception
            Msg("SpiNAND Error！" & vbCrLf & ex.ToString)
        End Try
    End Sub
    Public ReadOnly Property AddOper() As String
        Get
            Return ""
        End Get
    End Property
    Public ReadOnly Property DecOper() As String
        Get
            Return "tsbScanMaster//tsbScanMaster"
        End Get
    End Property
    Public WriteOnly Property ShowType() As String
        Set(ByVal Value As String)
            mShowType = Value
        End Set
    End Property
    Public ReadOnly Property FormFileName() As String
        Get
            Return "FileNand848Pro//Option848Pro//Edit848Pro//Select848Pro//Touch848Pro"
        End Get
    End Property
    ''' <summary>
    ''' Clearing the close type on activation makes the Closed handler report [X] unless a button
    ''' sets the type before closing.
    ''' </summary>
    Private Sub FormSetting_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        mFormCloseType = ""
    End Sub

    Private Sub FormSetting_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Dim info As String
        info = Lang("关闭窗口", "Closed window") & " [" & Me.Text & "] "
        If mFormCloseType = "Ok" Then
            info = info & Lang("(通过按[确定])", "by press [Ok] button.")
            ' The mass log gets the acceptance text only when the form is closed with [Ok] and
            ' ShowType contains "Mass".
            If InStr(mShowType, "Mass", CompareMethod.Text) > 0 Then ReportSaveLog("点击【确定】按钮即表示你已阅读并同意如下的算法信息、软件版权和责任声明：" & vbCrLf & GetAppAbout(), False, True)
        ElseIf mFormCloseType = "Cancel" Then
            info = info & Lang("(通过按[退出])", "by press [Exit] button.")
        Else
            info = info & Lang("(通过按[X])", "by press [X].")
        End If
        info = info & "   (" & Now.ToString & ")"
        If InStr(mShowType, "Mass", CompareMethod.Text) > 0 Then ReportSaveLog(info, False, True)
        ' Info is set again here because ReportSaveLog's Report cleared it. The close message
        ' always reaches the host in red.
        mRep.Info = info
        mRep.Color = gColor.Red
        Report()
    End Sub

    Private Sub FormSetting_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' InitReport runs before the settings are read and shown, so any report sent while loading
        ' starts from clean fields.
        InitReport()
        ReadAppIni(False, mAppIni, mDev, mOpt, mAppIniFileName)
        DisplayAppIni()
        DisplayAppControl()
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        ' If the check fails the form stays open and nothing is saved.
        If CheckAppIni() = False Then Exit Sub
        SaveAppIni()
        WriteAppIni(mAppIni, mAppIniFileName)
        mOk = True
        ' The close type is set before Close because the Closed handler reads it.
        mFormCloseType = "Ok"
        ReportSetting()
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        mOk = False
        mFormCloseType = "Cancel"
        Me.Close()
    End Sub

    Private Sub ButtonDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonDefault.Click
        ' Reloads the defaults (True) into the controls only. Nothing is written unless [Ok] is
        ' then pressed.
        ReadAppIni(True, mAppIni, mDev, mOpt, mAppIniFileName)
        DisplayAppIni()
    End Sub

End Class
