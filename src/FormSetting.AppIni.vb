' Moves operation settings between the mAppIni record and the controls of this settings form.
' DisplayAppIni loads stored values into the controls and corrects out-of-range ones, CheckAppIni
' validates the typed text, and SaveAppIni writes the controls back. A substring test on mShowType
' picks one of two parameter sets: MassProgram, AutoProgram and Setting work on the plain fields,
' and any other mode works on the fields ending in Once. Option Compare Text makes the = and <>
' string tests below case-insensitive, including the "Each byte" and "Non-FF" checks and the
' application-name check.
Option Compare Text
Imports System.IO
Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

#Region "显示与保存APP参数"
    ''' <summary>
    ''' Fills the controls from mAppIni. When a stored value is out of range, it writes the
    ''' corrected default back into mAppIni, so simply displaying the form can change the record.
    ''' The first branch loads the mass-production fields. The else branch runs for any other
    ''' mShowType: it loads the Once fields and forces the blank, erase and program boxes on. The
    ''' block-range, bad-block mark, swap and internal ECC settings after the branch apply to both
    ''' modes.
    ''' </summary>
    Private Sub DisplayAppIni()
        ' InStr returns 0 when the word is absent, so any mode name that contains one of the three
        ' words in any case selects the mass-production set; for example, "AutoProgram2" matches.
        If InStr(mShowType, "MassProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "AutoProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "Setting", CompareMethod.Text) > 0 Then
            ' 批量烧录时显示说明
            LabelMass.Text = "该页用于烧录和量产, 请根据操作要求选择相应的操作流程与选项参数。"
            CheckBoxCheckBadBlock.Text = "检测坏块(新料须勾选)"

            ' 数据整理
            If mAppIni.ProNo < 0 Or mAppIni.ProNo > 16 Then mAppIni.ProNo = 0
            ' ProNo and AdNo are clamped to 0..16 and 0..4 before they become SelectedIndex
            ' values, because setting SelectedIndex outside the item range throws. ComboBoxProNo
            ' and ComboBoxAdNo therefore need at least 17 and 5 items.
            If mAppIni.AdNo < 0 Or mAppIni.AdNo > 4 Then mAppIni.AdNo = 0

            ComboBoxProNo.SelectedIndex = mAppIni.ProNo
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNo

            CheckBoxCheckId.Checked = mAppIni.CheckId
            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlock
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockByOne
            ' The by-one option can only be used while bad-block checking is ticked. The same
            ' dependency is applied to the erase pair below and again in the Once branch.
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked

            CheckBoxBlank.Checked = mAppIni.Blank
            ' Maps the stored block count to a list position: 0 goes to item 0, 1 goes to item 1,
            ' and any other value goes to item 2, including the 8 that SaveAppIni stores for that
            ' item. A stored 5 therefore shows as item 2 and is saved back as 8.
            If mAppIni.BlankBlocks = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocks = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If

            ' The stop and erase radio choices are offered only when blank checking is ticked. The
            ' block-count combo stays disabled in both cases.
            If CheckBoxBlank.Checked = True Then
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = True
                RadioButtonBlankErase.Enabled = True
            Else
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = False
                RadioButtonBlankErase.Enabled = False
            End If
            ' Exactly one radio is set here. SaveAppIni reads back only the erase radio, so the
            ' stop radio means BlankErase = False.
            If mAppIni.BlankErase = True Then
                RadioButtonBlankErase.Checked = True
            Else
                RadioButtonBlankStop.Checked = True
            End If

            CheckBoxErase.Checked = mAppIni.EraseAll
            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlock
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlank
            ' The erase sub-options can be used only while the erase step itself is ticked.
            If CheckBoxErase.Checked = True Then
                CheckBoxEraseCheckBadBlock.Enabled = True
                CheckBoxEraseBlank.Enabled = True
            Else
                CheckBoxEraseCheckBadBlock.Enabled = False
                CheckBoxEraseBlank.Enabled = False
            End If

            CheckBoxProgram.Checked = mAppIni.Program
            CheckBoxVerify.Checked = mAppIni.Verify

            ' Only application names that contain "eraselast" keep their stored erase-last
            ' settings. Other names show the option unticked with count index 0, and the controls
            ' are hidden at the end of this method.
            If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
                '带有擦除尾数功能的型号要定制
                CheckBoxEraseLast.Checked = mAppIni.EraseLast
                ComboBoxEraseLastCount.SelectedIndex = mAppIni.EraseLastCount
            Else
                CheckBoxEraseLast.Checked = False
                ComboBoxEraseLastCount.SelectedIndex = 0
            End If

            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode

            '在量产烧录时, 编程在页单位显示和操作
            CheckBoxProgram.Text = "编程"
            CheckBoxProgramVerify.Text = "逐块校验"
            ' Hardcopy skip mode shows block verify unticked, and every other mode shows it
            ' ticked. The stored ProgramVerify value is not consulted here, but SaveAppIni still
            ' writes ProgramVerify from this box.
            If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxProgramVerify.Checked = True
            End If

            Dim file As String
            ' A data file in the dat folder beside the executable acts as a switch. When it
            ' exists, the image name is non-empty, Verify is off and VerifyA is on, the verify box
            ' is shown ticked anyway, so saving then stores Verify as True.
            file = My.Application.Info.DirectoryPath & "\dat\" & "P848PRO.DAT"
            If IO.File.Exists(file) Then
                If mOpt.ImageName <> "" And mAppIni.Verify = False And mAppIni.VerifyA = True Then CheckBoxVerify.Checked = True
            End If
        Else
            ' 单次显示说明
            LabelMass.Text = "该页的参数改动, 不影响烧录和量产。"
            CheckBoxCheckBadBlock.Text = "检测坏块"

            ' 数据整理
            If mAppIni.ProNoOnce < 0 Or mAppIni.ProNoOnce > 16 Then mAppIni.ProNoOnce = 0
            ' An out-of-range AdNoOnce defaults to 1 for read modes and 0 otherwise. SaveAppIni
            ' also raises a 0 to 1 in read modes, so a read mode never saves AdNoOnce as 0.
            If mAppIni.AdNoOnce < 0 Or mAppIni.AdNoOnce > 4 Then
                If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                    mAppIni.AdNoOnce = 1
                Else
                    mAppIni.AdNoOnce = 0
                End If
            End If

            ComboBoxProNo.SelectedIndex = mAppIni.ProNoOnce
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNoOnce
            ' The blank, erase and program steps are forced on in single-operation modes. Of
            ' these, this branch saves only BlankOnce, taken from the blank box at save time.
            CheckBoxBlank.Checked = True
            RadioButtonBlankStop.Checked = True
            CheckBoxErase.Checked = True
            CheckBoxProgram.Checked = True

            If InStr(mShowType, "CheckId", CompareMethod.Text) > 0 Then
                CheckBoxCheckId.Text = "检查器件 ID"
            Else
                CheckBoxCheckId.Text = "检查器件 (ID不符终止操作)"
            End If
            CheckBoxCheckId.Checked = mAppIni.CheckIdOnce

            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockOnceByOne
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked

            '读取操作时, 跳过坏块
            If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                ' In read modes the program box is relabelled as the read step and the second box
                ' as bad-block skipping. In both read and program modes, Hardcopy forces bad-block
                ' checking and the second box off, overriding the stored Once values. Otherwise,
                ' read modes restore ProgramVerifyOnce, while program modes always tick block
                ' verify.
                CheckBoxProgram.Text = "读取"
                CheckBoxProgramVerify.Text = "跳过坏块"
                CheckBoxProgram.Checked = True
                If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                    CheckBoxCheckBadBlock.Checked = False
                    CheckBoxCheckBadBlockByOne.Enabled = False
                    CheckBoxProgramVerify.Checked = False
                Else
                    CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
                    CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
                    CheckBoxProgramVerify.Checked = mAppIni.ProgramVerifyOnce
                End If
            Else
                CheckBoxProgram.Text = "编程"
                CheckBoxProgramVerify.Text = "逐块校验"
                If mAppIni.SkipBadBlockMode = gBadBlockMode.Hardcopy Then
                    CheckBoxCheckBadBlock.Checked = False
                    CheckBoxCheckBadBlockByOne.Enabled = False
                    CheckBoxProgramVerify.Checked = False
                Else
                    CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
                    CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
                    CheckBoxProgramVerify.Checked = True
                End If
            End If

            If mAppIni.BlankBlocksOnce = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocksOnce = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If

            If mAppIni.BlankBlocksOnce = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocksOnce = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If
            ' In single-operation modes the blank options are fixed: the count combo and both
            ' radios are disabled, and stop is selected.
            ComboBoxBlankBlocks.Enabled = False
            RadioButtonBlankStop.Enabled = False
            RadioButtonBlankErase.Enabled = False
            RadioButtonBlankStop.Checked = True

            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlockOnce
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockOnceByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlankOnce
            ' The erase sub-options are always enabled here because the erase box was forced on
            ' above.
            CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True

            ' SaveAppIni writes VerifyOnce back only when mShowType contains Program or Read, so
            ' other single-operation modes leave it unchanged.
            CheckBoxVerify.Checked = mAppIni.VerifyOnce

            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode

            If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
                '带有擦除尾数功能的型号要定制
                CheckBoxEraseLast.Checked = mAppIni.EraseLastOnce
                ComboBoxEraseLastCount.SelectedIndex = mAppIni.EraseLastCountOnce
            Else
                CheckBoxEraseLast.Checked = False
                ComboBoxEraseLastCount.SelectedIndex = 0
            End If
        End If

        ' Only visible panels are loaded, and SaveAppIni applies the same visibility test, so
        ' options in a hidden panel keep their stored values.
        If PanelOptionStop.Visible = True Then
            CheckBoxStopByGoodBlocks.Checked = mAppIni.StopByGoodBlocks
            CheckBoxStopByBadBlockCount.Checked = mAppIni.StopByBadBlockCount
            CheckBoxStopBySwapBits.Checked = mAppIni.StopBySwapBits
            CheckBoxAccessUserBlocks.Checked = mAppIni.AccessUserBlocks
        End If

        If PanelOptionBlankWrite.Visible = True Then
            CheckBoxWriteBlankBlock.Checked = mAppIni.WriteBlankBlock
            CheckBoxWriteBlankPage.Checked = mAppIni.WriteBlankPage
        End If

        Dim s As String = ""
        ' Block numbers must lie in 0..SizeNandBlockSum(0)-1. An invalid start falls back to 0 and
        ' an invalid end to the last block; for a 1024-block device the end becomes 1023, so the
        ' default user range covers the whole device.
        If mAppIni.UserBlockStart < 0 Or mAppIni.UserBlockStart >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockStart = 0
        If mAppIni.UserBlockEnd < 0 Or mAppIni.UserBlockEnd >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockEnd = mDev.SizeNandBlockSum(0) - 1
        ComboUserBlockStart.Text = mAppIni.UserBlockStart.ToString
        ComboUserBlockEnd.Text = mAppIni.UserBlockEnd.ToString

        If mAppIni.GoodBlockStart(0) < 0 Or mAppIni.GoodBlockStart(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockStart(0) = 0
        ' Unlike the user range, an invalid good-block end falls back to 0.
        If mAppIni.GoodBlockEnd(0) < 0 Or mAppIni.GoodBlockEnd(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockEnd(0) = 0
        ComboGoodBlockStart.Text = mAppIni.GoodBlockStart(0).ToString
        ComboGoodBlockEnd.Text = mAppIni.GoodBlockEnd(0).ToString

        ' The mark address must lie from 512 up to the page size minus 1. Otherwise it defaults to
        ' SizeNandMain, for example 2048 when the main area is 2048 bytes. A stored -1 (the "Each
        ' byte" choice) is kept.
        If mAppIni.BadBlockMarkAddr <> -1 And (mAppIni.BadBlockMarkAddr < 512 Or mAppIni.BadBlockMarkAddr >= CInt(mDev.SizeNandPage(0))) Then
            mAppIni.BadBlockMarkAddr = mDev.SizeNandMain(0)
        End If

        ' A stored -1 appears as the text "-1" rather than "Each byte". It still round-trips,
        ' because IsNumeric accepts "-1" and saving converts it back to -1.
        ComboBadBlockMarkAddr.Text = mAppIni.BadBlockMarkAddr.ToString

        ' Valid values are -1, shown as "Non-FF", and 0..255, shown through Hex00. Anything else
        ' falls back to 0, so CByte below cannot overflow.
        If mAppIni.BadBlockMarkValue < -1 Or mAppIni.BadBlockMarkValue >= 256 Then mAppIni.BadBlockMarkValue = 0
        If mAppIni.BadBlockMarkValue = -1 Then
            ComboBadBlockMarkValue.Text = "Non-FF"
        Else
            ComboBadBlockMarkValue.Text = Hex00(CByte(mAppIni.BadBlockMarkValue))
        End If

        ' The mark page is shown without range correction here; CheckAppIni bounds it by the pages
        ' per block before it can be saved.
        TextBoxBadBlockMarkPage.Text = mAppIni.BadBlockMarkPage.ToString

        ' An invalid maximum bad-block count falls back to 20. For a 1024-block device, the
        ' accepted stored range is 0..1023.
        If mAppIni.BadBlockMaxCound < 0 Or mAppIni.BadBlockMaxCound >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.BadBlockMaxCound = 20
        ComboBadBlockMaxCound.Text = mAppIni.BadBlockMaxCound.ToString
        CheckBoxBadBlockMaxByPart.Checked = mAppIni.BadBlockMaxByPart

        If mOpt.FileName IsNot Nothing Then
            ' The per-part maximum applies only when the first file name ends in .SMT, compared in
            ' upper case; for example, "image.smt" enables it. With no file list or any other
            ' extension the box is disabled, and the box is then cleared below.
            If UCase(Microsoft.VisualBasic.Right(mOpt.FileName(0), 4)) = ".SMT" Then
                CheckBoxBadBlockMaxByPart.Enabled = True
            Else
                CheckBoxBadBlockMaxByPart.Enabled = False
            End If
        Else
            CheckBoxBadBlockMaxByPart.Enabled = False
        End If

        If CheckBoxBadBlockMaxByPart.Enabled = False Then CheckBoxBadBlockMaxByPart.Checked = False

        If mAppIni.SwBit < 0 Or mAppIni.SwBit >= 512 Then mAppIni.SwBit = 0
        ' SwBit must be 0..511, otherwise it becomes 0. SwByte must lie between 512 and the page
        ' size minus 1, otherwise it becomes 528; for a 2112-byte page, 512..2111 is kept.
        If mAppIni.SwByte < 512 Or mAppIni.SwByte >= CInt(mDev.SizeNandPage(0)) Then mAppIni.SwByte = 528  '新签名2018.04.24
        ComboSwBit.Text = mAppIni.SwBit.ToString
        ComboSwByte.Text = mAppIni.SwByte.ToString
        ' For this one application name, the internal ECC panel is disabled and shown off with
        ' mode index 0, and SaveAppIni then stores these values.
        If mAppName = "SpiNAND_ECCB001" Then
            PanelIntEcc.Enabled = False
            CheckBoxIntEccEnable.Checked = False
            ComboBoxIntEccMode.SelectedIndex = 0
        Else
            PanelIntEcc.Enabled = True
            CheckBoxIntEccEnable.Checked = mAppIni.IntEccEnable
            ComboBoxIntEccMode.SelectedIndex = mAppIni.IntEccMode
        End If

        If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
            '带有擦除尾数功能的型号要定制
            CheckBoxEraseLast.Visible = True
            ComboBoxEraseLastCount.Visible = True
        Else
            CheckBoxEraseLast.Visible = False
            ComboBoxEraseLastCount.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Mirrors DisplayAppIni: the same mShowType test picks the plain or Once fields, and the
    ''' shared settings after the branch are written for both modes. mProNo is updated from the
    ''' program index of whichever mode is active.
    ''' </summary>
    Private Sub SaveAppIni()
        If InStr(mShowType, "MassProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "AutoProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "Setting", CompareMethod.Text) > 0 Then
            mAppIni.ProNo = ComboBoxProNo.SelectedIndex
            mAppIni.AdNo = ComboBoxAdNo.SelectedIndex
            mProNo = mAppIni.ProNo
            mAppIni.CheckId = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlock = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.Blank = CheckBoxBlank.Checked
            ' Maps the list position back to a block count: item 0 gives 0, item 1 gives 1, and
            ' item 2 gives 8.
            If ComboBoxBlankBlocks.SelectedIndex = 0 Then
                mAppIni.BlankBlocks = 0
            ElseIf ComboBoxBlankBlocks.SelectedIndex = 1 Then
                mAppIni.BlankBlocks = 1
            Else
                mAppIni.BlankBlocks = 8
            End If
            If RadioButtonBlankErase.Checked = True Then
                mAppIni.BlankErase = True
            Else
                mAppIni.BlankErase = False
            End If
            mAppIni.EraseAll = CheckBoxErase.Checked
            mAppIni.EraseCheckBadBlock = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlank = CheckBoxEraseBlank.Checked
            mAppIni.Program = CheckBoxProgram.Checked
            mAppIni.ProgramVerify = CheckBoxProgramVerify.Checked
            mAppIni.Verify = CheckBoxVerify.Checked
            mAppIni.EraseLast = CheckBoxEraseLast.Checked
            If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
                '带有擦除尾数功能的型号要定制
                mAppIni.EraseLast = CheckBoxEraseLast.Checked
                ' EraseLastCount is stored only for application names containing "eraselast".
                ' Other names keep their old count, while EraseLast takes the value of the hidden
                ' box, which DisplayAppIni set to False.
                mAppIni.EraseLastCount = ComboBoxEraseLastCount.SelectedIndex
            End If
        Else
            mAppIni.ProNoOnce = ComboBoxProNo.SelectedIndex
            mAppIni.AdNoOnce = ComboBoxAdNo.SelectedIndex
            If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                ' Read modes raise address index 0 to 1, matching the default DisplayAppIni
                ' applies in read modes.
                If mAppIni.AdNoOnce = 0 Then mAppIni.AdNoOnce = 1
            End If
            mProNo = mAppIni.ProNoOnce
            mAppIni.CheckIdOnce = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlockOnce = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockOnceByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.BlankOnce = CheckBoxBlank.Checked
            If ComboBoxBlankBlocks.SelectedIndex = 0 Then
                mAppIni.BlankBlocksOnce = 0
            ElseIf ComboBoxBlankBlocks.SelectedIndex = 1 Then
                mAppIni.BlankBlocksOnce = 1
            Else
                mAppIni.BlankBlocksOnce = 8
            End If
            mAppIni.EraseCheckBadBlockOnce = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockOnceByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlankOnce = CheckBoxEraseBlank.Checked
            mAppIni.ProgramVerifyOnce = CheckBoxProgramVerify.Checked
            '如果程序数据包含FF, 默认就可能要校验；如果写入具有唯一性, 校验的关键就是读取的速度和核对的方法
            If InStr(mShowType, "Program", CompareMethod.Text) > 0 Or InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                mAppIni.VerifyOnce = CheckBoxVerify.Checked
            End If
            If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
                '带有擦除尾数功能的型号要定制
                mAppIni.EraseLastOnce = CheckBoxEraseLast.Checked
                mAppIni.EraseLastCountOnce = ComboBoxEraseLastCount.SelectedIndex
            End If
        End If

        ' The skip mode is shared by both parameter sets. DisplayAppIni compares it with Hardcopy
        ' to decide the verify and bad-block boxes.
        mAppIni.SkipBadBlockMode = ComboBoxSkipBadBlockMode.SelectedIndex

        If PanelOptionStop.Visible = True Then
            mAppIni.StopByGoodBlocks = CheckBoxStopByGoodBlocks.Checked
            mAppIni.StopByBadBlockCount = CheckBoxStopByBadBlockCount.Checked
            mAppIni.StopBySwapBits = CheckBoxStopBySwapBits.Checked
            mAppIni.AccessUserBlocks = CheckBoxAccessUserBlocks.Checked
        End If

        If PanelOptionBlankWrite.Visible = True Then
            mAppIni.WriteBlankBlock = CheckBoxWriteBlankBlock.Checked
            mAppIni.WriteBlankPage = CheckBoxWriteBlankPage.Checked
        End If

        ' These Text-to-Integer assignments convert implicitly; CheckAppIni has already turned
        ' away empty or non-numeric text in these boxes and the ones below.
        mAppIni.UserBlockStart = ComboUserBlockStart.Text
        mAppIni.UserBlockEnd = ComboUserBlockEnd.Text

        mAppIni.GoodBlockStart(0) = ComboGoodBlockStart.Text
        mAppIni.GoodBlockEnd(0) = ComboGoodBlockEnd.Text

        ' The literal text "Each byte" maps to -1, the same value DisplayAppIni keeps unchanged
        ' when validating the address.
        If ComboBadBlockMarkAddr.Text = "Each byte" Then
            mAppIni.BadBlockMarkAddr = -1
        Else
            mAppIni.BadBlockMarkAddr = ComboBadBlockMarkAddr.Text
        End If

        If ComboBadBlockMarkValue.Text = "Non-FF" Then
            mAppIni.BadBlockMarkValue = -1
        Else
            ' The text is read as hexadecimal by prefixing &H; for example, "A5" becomes &HA5,
            ' which is 165. "Non-FF" maps back to -1.
            mAppIni.BadBlockMarkValue = CInt("&H" & ComboBadBlockMarkValue.Text)
        End If

        ' CInt throws on empty or non-numeric text, which CheckAppIni has already turned away.
        mAppIni.BadBlockMarkPage = CInt(TextBoxBadBlockMarkPage.Text)

        ' The remaining texts use CInt, which rounds rather than truncates numeric text that has a
        ' fraction.
        mAppIni.BadBlockMaxCound = CInt(ComboBadBlockMaxCound.Text)
        mAppIni.BadBlockMaxByPart = CheckBoxBadBlockMaxByPart.Checked

        mAppIni.SwBit = CInt(ComboSwBit.Text)
        mAppIni.SwByte = CInt(ComboSwByte.Text)
        mAppIni.IntEccEnable = CheckBoxIntEccEnable.Checked
        mAppIni.IntEccMode = ComboBoxIntEccMode.SelectedIndex
    End Sub

    ''' <summary>
    ''' Runs the checks in sequence and stops at the first failure, because each later check runs
    ''' only while Info is still empty. On failure it shows the message in a locked FormInfo dialog
    ''' with its list hidden and returns False. Format checks come before range checks, so the CInt
    ''' calls in the range checks only see text that has already passed IsNumeric.
    ''' </summary>
    Private Function CheckAppIni() As Boolean
        '封装增加功能
        Dim infoForm As New FormInfo
        infoForm.Text = "警告"
        Dim Info As String = ""
        Dim isCtrlC As Boolean = False
        '根据报错的严重性排序, 最严重的优先报告, 选择最后有效
        If Info = "" Then
            ' The empty-flow check applies only to Setting, Mass and Auto modes: with the ID,
            ' bad-block, erase, program and verify boxes all unticked, there is no step to run.
            If InStr(mShowType, "Setting", CompareMethod.Text) > 0 Or InStr(mShowType, "Mass", CompareMethod.Text) > 0 Or InStr(mShowType, "Auto", CompareMethod.Text) > 0 Then
                If CheckBoxCheckId.Checked = False And CheckBoxCheckBadBlock.Checked = False And CheckBoxErase.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = False Then
                    Info = "没有选择烧录流程！ " & vbCrLf & "请重新选择..."
                End If
            End If
        End If

        If Info = "" Then
            If InStr(mShowType, "Setting", CompareMethod.Text) > 0 Or InStr(mShowType, "Mass", CompareMethod.Text) > 0 Or InStr(mShowType, "Auto", CompareMethod.Text) > 0 Then
                If CheckBoxCheckId.Checked = False And CheckBoxCheckBadBlock.Checked = False And CheckBoxErase.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = False Then
                    Info = "没有选择烧录流程！" & vbCrLf & "请重新选择..."
                End If
            End If
        End If

        If Info = "" Then
            If Not IsNumeric(ComboUserBlockStart.Text) Or Not IsNumeric(ComboUserBlockEnd.Text) Then
                Info = "设置错误在 [" & LabelUserBlock.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ElseIf Not IsNumeric(ComboGoodBlockStart.Text) Or Not IsNumeric(ComboGoodBlockEnd.Text) Then
                Info = "设置错误在 [" & LabelGoodBlocks.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ElseIf Not IsNumeric(ComboBadBlockMarkAddr.Text) And ComboBadBlockMarkAddr.Text <> "Each byte" Then
                Info = "设置错误在 [" & LabelBadBlockMarkAddr.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ElseIf Not IsNumeric("&H" & ComboBadBlockMarkValue.Text) And ComboBadBlockMarkValue.Text <> "Non-FF" Then
                Info = "设置错误在 [" & LabelBadBlockMarkValue.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ElseIf Not IsNumeric(ComboBadBlockMaxCound.Text) Then
                Info = "设置错误在 [" & LabelBadBlockMaxCound.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ElseIf Not IsNumeric(ComboSwBit.Text) Or Not IsNumeric(ComboSwByte.Text) Then
                Info = "设置错误在 [" & LabelSw.Text & "]！" & vbCrLf & "请重新输入有效值..."
            End If
        End If

        If Info = "" Then
            If CheckBoxStopByGoodBlocks.Checked = True Then
                ' With stop-by-good-blocks ticked, the good-block start must not be above 0, and
                ' the end must not exceed the last block index. For 1024 blocks, an end of 1023
                ' passes and 1024 fails.
                If CInt(ComboGoodBlockStart.Text) > 0 Or CInt(ComboGoodBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1) Then
                    Info = "设置错误在 [" & LabelGoodBlocks.Text & "]！" & vbCrLf & "请重新输入有效值..."
                End If
            End If
        End If

        If Info = "" Then
            If CheckBoxStopByBadBlockCount.Checked = True Then
                ' With stop-by-bad-block-count ticked, the maximum may be at most half the block
                ' count, using integer division: for 1024 blocks, 512 passes and 513 fails.
                If CInt(ComboBadBlockMaxCound.Text) > CInt(mDev.SizeNandBlockSum(0) \ 2) Then
                    Info = "设置错误在 [" & LabelBadBlockMaxCound.Text & "]！" & vbCrLf & "请重新输入有效值..."
                End If
            End If
        End If

        If Info = "" Then
            Dim v As Integer
            ' Pages per block are the block size divided by the page size; for example, 135168 \
            ' 2112 = 64, so pages 0..63 are accepted. TryParse also rejects empty or non-integer
            ' text.
            Dim k As Integer = CInt(mDev.SizeNandBlock(0) \ mDev.SizeNandPage(0))
            If Not Integer.TryParse(TextBoxBadBlockMarkPage.Text, v) OrElse v >= k Then
                Info = "设置错误在 [" & LabelBadBlockMarkPage.Text & "]！" & vbCrLf & "输入的页序号超过当前芯片的每块页数目！请重新输入有效值(0~" & (k - 1).ToString & ")..."
            End If
        End If

        If Info <> "" Then
            infoForm.Info = Info
            infoForm.Lock = True
            infoForm.ListVisible = False
            infoForm.ShowDialog()
            infoForm.Dispose()
            ' isCtrlC is never set True in this method, so any reported message makes the function
            ' return False, however the dialog is closed.
            If isCtrlC = True And (infoForm.Yes = True Or infoForm.Ok = True) Then
            Else
                Return False
            End If
        End If
        infoForm.Dispose()

        Return True
    End Function
#End Region

    Private Sub ComboSpareAreaUsage_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Replaces every typed character with Chr(0), so the keyboard does not enter text.
        e.KeyChar = Chr(0)
    End Sub

    Private Sub ComboBadBlockMaxCound_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBadBlockMaxCound.KeyPress
        ' The typed character is replaced by whatever GetKeyCharNumeral returns for it.
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub

    Private Sub ComboBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _
        ComboSwByte.KeyPress, _
        ComboSwBit.KeyPress, _
        ComboBadBlockMarkValue.KeyPress, _
        ComboBadBlockMarkAddr.KeyPress, _
        ComboGoodBlockEnd.KeyPress, _
        ComboGoodBlockStart.KeyPress, _
        ComboUserBlockEnd.KeyPress, _
        ComboUserBlockStart.KeyPress
        ' One handler covers the eight numeric combo boxes and applies the same character filter
        ' as the maximum-count box. CheckAppIni still validates the resulting text before saving.
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub

    Private Sub ComboBoxSkipBadBlockMode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxSkipBadBlockMode.KeyPress, _
        ComboBoxIntEccMode.KeyPress
        ' The skip-mode and ECC-mode combos cannot be typed into, so their values change only by
        ' choosing an item, which keeps SelectedIndex meaningful for SaveAppIni.
        e.KeyChar = Chr(0)
    End Sub

    Private Sub ComboBadBlockMarkAddr_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBadBlockMarkAddr.SelectedIndexChanged
        ' Choosing "Each byte" resets the mark value to "00" and locks it. Choosing any other
        ' address re-enables the value box and keeps its current text.
        If ComboBadBlockMarkAddr.Text = "Each byte" Then
            ComboBadBlockMarkValue.Text = "00"
            ComboBadBlockMarkValue.Enabled = False
        Else
            ComboBadBlockMarkValue.Enabled = True
        End If
    End Sub

End Class
