' Drives the settings form of a NAND Flash programming algorithm: it reports the chosen flow,
' options and bad-block settings, fills the About tab, and keeps the flow checkboxes consistent
' with one another. ReportSetting reads most values from mAppIni and some straight from control
' states, then sends one text block down one of three output paths chosen by mShowType. The event
' handlers share the mBusy flag: a handler that changes other controls sets it first, so guarded
' handlers fired by those changes return at once and skip their warnings and enable updates. The
' three preset buttons rely on this to set a whole flow in one step. Option Compare Text makes
' string comparisons, and InStr calls without an explicit method, ignore letter case.
Option Compare Text

Imports UP2013Module.ModuleDLL

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Public Delegate Sub ReportAppEventHandler(ByVal rep As String)

    ''' <summary>
    ''' Builds one multi-line text of the flow, options and settings, each line a control's caption,
    ''' " = " and its value, indented four spaces per nesting level; most values come from mAppIni,
    ''' while the option checkboxes, several combo boxes and the mark-page text box are read
    ''' directly from the controls.
    ''' </summary>
    Public Sub ReportSetting()
        Dim done As Boolean = True
        Dim rep As String

        rep = mAppName & " (" & gcAppVersion & ") 烧录设置与选项" & vbCrLf
        rep = rep & Me.GroupBoxFlow.Text & "：" & vbCrLf
        rep = rep & "    " & Me.LabelProNo.Text & " = " & Me.ComboBoxProNo.Text & vbCrLf
        ' An AdNo of 0 is reported as 全部 (all) instead of a number.
        If mAppIni.AdNo = 0 Then
            rep = rep & "    " & Me.LabelAdNo.Text & " = 全部" & vbCrLf
        Else
            rep = rep & "    " & Me.LabelAdNo.Text & "  = " & mAppIni.AdNo.ToString & vbCrLf
        End If
        rep = rep & "    " & Me.CheckBoxCheckId.Text & " = " & CStr(mAppIni.CheckId) & vbCrLf
        rep = rep & "    " & Me.CheckBoxCheckBadBlock.Text & " = " & CStr(mAppIni.CheckBadBlock) & ", " & Me.CheckBoxCheckBadBlockByOne.Text & " = " & CStr(mAppIni.CheckBadBlockByOne) & vbCrLf

        rep = rep & "    " & Me.CheckBoxBlank.Text & " = " & CStr(mAppIni.Blank) & vbCrLf
        ' Both radio lines are derived from mAppIni.BlankErase alone, not from the radio buttons:
        ' True gives Stop = False and Erase = True, False gives the reverse.
        If mAppIni.BlankErase Then
            rep = rep & "        " & Me.RadioButtonBlankStop.Text & " = False" & vbCrLf
            rep = rep & "        " & Me.RadioButtonBlankErase.Text & " = True" & vbCrLf
        Else
            rep = rep & "        " & Me.RadioButtonBlankStop.Text & " = True" & vbCrLf
            rep = rep & "        " & Me.RadioButtonBlankErase.Text & " = False" & vbCrLf
        End If

        rep = rep & "    " & Me.CheckBoxErase.Text & " = " & CStr(mAppIni.EraseAll) & vbCrLf
        rep = rep & "        " & Me.CheckBoxEraseCheckBadBlock.Text & " = " & CStr(mAppIni.EraseCheckBadBlock) & ", " & Me.CheckBoxEraseCheckBadBlockByOne.Text & " = " & CStr(mAppIni.EraseCheckBadBlockByOne) & vbCrLf
        rep = rep & "        " & Me.CheckBoxEraseBlank.Text & " = " & CStr(mAppIni.EraseBlank) & vbCrLf

        rep = rep & "    " & Me.CheckBoxProgram.Text & " = " & CStr(mAppIni.Program) & vbCrLf
        rep = rep & "        " & Me.CheckBoxProgramVerify.Text & " = " & CStr(mAppIni.ProgramVerify) & vbCrLf

        rep = rep & "    " & Me.CheckBoxVerify.Text & " = " & CStr(mAppIni.Verify) & vbCrLf

        ' The erase-last line appears only for app names containing eraselast in any letter case,
        ' since LCase and the text comparison both ignore case; the count shown is the combo's
        ' displayed text.
        If InStr(LCase(mAppName), "eraselast", CompareMethod.Text) > 0 Then
            rep = rep & "    " & Me.CheckBoxEraseLast.Text & " = " & CStr(mAppIni.EraseLast) & "，擦除次数 = " & Me.ComboBoxEraseLastCount.Text & vbCrLf
        End If

        rep = rep & GroupBoxOptions.Text & "：" & vbCrLf
        ' Unlike the flow section, these option lines show the checkboxes' live Checked state.
        rep = rep & "    " & Me.CheckBoxStopByGoodBlocks.Text & " = " & CStr(Me.CheckBoxStopByGoodBlocks.Checked) & vbCrLf
        rep = rep & "    " & Me.CheckBoxStopByBadBlockCount.Text & " = " & CStr(Me.CheckBoxStopByBadBlockCount.Checked) & vbCrLf
        rep = rep & "    " & Me.CheckBoxStopBySwapBits.Text & " = " & CStr(Me.CheckBoxStopBySwapBits.Checked) & vbCrLf
        rep = rep & "    " & Me.CheckBoxAccessUserBlocks.Text & " = " & CStr(Me.CheckBoxAccessUserBlocks.Checked) & vbCrLf
        ' The blank-block write option is listed only while its panel is visible.
        If Me.PanelOptionBlankWrite.Visible Then
            rep = rep & "    " & Me.CheckBoxWriteBlankBlock.Text & " = " & CStr(Me.CheckBoxWriteBlankBlock.Checked) & vbCrLf
        End If

        rep = rep & Me.GroupBoxSetting.Text & "：" & vbCrLf
        rep = rep & "    " & Me.LabelSkipBadBlockMode.Text & " = " & Me.ComboBoxSkipBadBlockMode.Text & vbCrLf
        rep = rep & "    " & Me.LabelUserBlock.Text & " = " & mAppIni.UserBlockStart.ToString & " - " & mAppIni.UserBlockEnd.ToString & vbCrLf
        ' Only the first good-block range, index 0, is reported.
        rep = rep & "    " & Me.LabelGoodBlocks.Text & " = " & mAppIni.GoodBlockStart(0).ToString & " - " & mAppIni.GoodBlockEnd(0).ToString & vbCrLf
        ' A stored value of -1 means the address is shown as the combo box's text; any other value
        ' is printed as the stored number.
        If mAppIni.BadBlockMarkAddr = -1 Then
            rep = rep & "    " & Me.LabelBadBlockMarkAddr.Text & " = " & Me.ComboBadBlockMarkAddr.Text & vbCrLf
        Else
            rep = rep & "    " & Me.LabelBadBlockMarkAddr.Text & " = " & mAppIni.BadBlockMarkAddr.ToString & vbCrLf
        End If
        If mAppIni.BadBlockMarkValue = -1 Then
            rep = rep & "    " & Me.LabelBadBlockMarkValue.Text & " = " & Me.ComboBadBlockMarkValue.Text & vbCrLf
        Else
            ' CByte needs the stored value in 0..255, otherwise it raises an OverflowException;
            ' Hex00 then formats the byte.
            rep = rep & "    " & Me.LabelBadBlockMarkValue.Text & " = " & Hex00(CByte(mAppIni.BadBlockMarkValue)) & vbCrLf
        End If
        rep = rep & "    " & Me.LabelBadBlockMarkPage.Text & " = " & Me.TextBoxBadBlockMarkPage.Text & vbCrLf
        rep = rep & "    " & Me.LabelBadBlockMaxCound.Text & " = " & mAppIni.BadBlockMaxCound.ToString & vbCrLf
        ' Per-part lines are added only when the checkbox is both visible and enabled.
        If Me.CheckBoxBadBlockMaxByPart.Visible And Me.CheckBoxBadBlockMaxByPart.Enabled Then
            rep = rep & "        " & Me.CheckBoxBadBlockMaxByPart.Text & " = " & mAppIni.BadBlockMaxByPart.ToString & vbCrLf
        End If
        ' Printed as bit count / byte count, e.g. SwBit 4 and SwByte 1 give "4 / 1".
        rep = rep & "    " & Me.LabelSw.Text & " = " & mAppIni.SwBit.ToString & " / " & mAppIni.SwByte.ToString & vbCrLf
        If Me.CheckBoxSwBitByPart.Visible And Me.CheckBoxSwBitByPart.Enabled Then
            rep = rep & "        " & Me.CheckBoxSwBitByPart.Text & " = " & mAppIni.SwBitByPart.ToString & vbCrLf
        End If
        rep = rep & "    " & Me.CheckBoxIntEccEnable.Text & " = " & mAppIni.IntEccEnable.ToString

        ' The note is appended to the same line when internal ECC is checked, a verify option is
        ' checked and the first device reports a spare area larger than zero; the following vbCrLf
        ' then ends the line.
        If Me.CheckBoxIntEccEnable.Checked And (Me.CheckBoxVerify.Checked Or Me.CheckBoxProgramVerify.Checked) And (mDev.SizeNandSpare(0) > 0) Then
            rep = rep & " (校验操作将忽略 Internal ECC Code)"
        End If
        rep = rep & vbCrLf
        rep = rep & mAppName & " (" & gcAppVersion & ") " & Me.TabPageAuto.Text & "等参数如上。" & vbCrLf
        ' Strips the trailing vbCrLf added by the closing line, so the text ends without a line
        ' break.
        rep = Strings.Left(rep, rep.Length - 2)

        ' Show types are tested in order, so one containing both Mass and CheckId takes the Mass
        ' path: Mass saves the text and also sets it as both Info and Log in blue before Report;
        ' CheckId only saves it, with the two flags reversed; any other type shows it as blue Info
        ' without setting Log.
        If InStr(mShowType, "Mass", CompareMethod.Text) > 0 Then
            ReportSaveLog(rep, False, True)
            mRep.Info = rep
            mRep.Log = rep
            mRep.Color = gColor.Blue
            Report()
        ElseIf InStr(mShowType, "CheckId", CompareMethod.Text) > 0 Then
            ReportSaveLog(rep, True, False)
        Else
            mRep.Info = rep
            mRep.Color = gColor.Blue
            Report()
        End If
    End Sub
    ''' <summary>
    ''' Returns the About text: a version header, dated change notes, then the numbered usage and
    ''' liability notices; the result is assigned through the function name.
    ''' </summary>
    Private Function GetAppAbout() As String
        Dim info As String
        info = mAppName & " (" & gcAppVersion & "): " & vbCrLf
        info = info & "  20200611: 支持指定坏块检测Page。" & vbCrLf
        info = info & "  20200526: 支持备用区域用户数据与内部ECC。" & vbCrLf
        ' The blank-block write note is included only when the app name contains EraseLast,
        ' matched without regard to case.
        If InStr(mAppName, "EraseLast", CompareMethod.Text) > 0 Then
            info = info & "  20190820: 支持可选烧录选项功能[空块写操作]。" & vbCrLf
        End If
        info = info & "  20190615: Initial release。" & vbCrLf
        info = info & "  1）本算法为免费算法, 用户须在使用合法资料前提下烧录芯片。" & vbCrLf
        info = info & "  2）本算法为NAND Flash通用算法, 适用简单跳过坏块管理的方案; 支持同步烧录最多4颗芯片。" & vbCrLf
        info = info & "  3）支持打开二进制格式文件、打开本软件保存的镜像文件等不同数据来源。" & vbCrLf
        info = info & "  4）无论什么方式打开待烧录文件, 务必检查文件名、校验码等确保数据正确导入, 务必核对算法设置值正确无误后再烧录操作。" & vbCrLf
        info = info & "  5）新增或更新算法, 务必测试烧录, 如有问题请即反馈, 根据反馈与需求再行优化与升级。" & vbCrLf
        info = info & "  6）每次批量生产烧录, 务必先行试产与验证(100PCS料件), 制定完善的编程器、自动化与生产环节的安全标准生产流程, 确保烧录成功。" & vbCrLf
        info = info & "  7）软件厂商对没有经过试产就批量生产所产生的损失与风险不承担责任。" & vbCrLf
        info = info & "  8）本算法及其拷贝均为本公司的产品, 其知识产权归本公司所有。" & vbCrLf
        info = info & "  9）您明确了解并且同意:您因为使用本算法所造成之任何损失和风险将由您独自承担, 在相关法律所允许最大范围内, 生产厂商及其经销商不承担任何瑕疵担保责任, 不论其为明示或默示者, 其中包括但不限于适合某特定用途以及不侵害他人权益之默示担保责任。" & vbCrLf
        info = info & "  10）生产厂商不能保证本算法的功能完全符合您的需要, 亦不能保证其没有错误或缺陷, 或者这种错误和缺陷能被及时纠正。生产厂商不保证本算法在任何情况下在任何计算机上均有效。" & vbCrLf
        info = info & "  11）本算法的软件升级是义务而非责任, 因软件升级或者延迟升级所造成的直接或间接损失, 生产厂商不承担任何责任。" & vbCrLf
        info = info & "  12）在相关法律所允许之最大范围内, 生产厂商或其经销商对于您因使用或不能使用本算法而遭受之特别、衍生性、直接或间接损害（包括但不限于营业利益之损失、营业中断、业务信息、文档、数据丢失或其他有限或无形损失）不负责任何损害赔偿责任。此项规定不因您事先告知生产厂商或其经销商该损害发生之可能性而有所不同。" & vbCrLf
        info = info & "  13）更多信息请参看《THE END USER'S PERMISSION AGREEMENT》。"
        GetAppAbout = info
    End Function
    ''' <summary>
    ''' Fills the About tab's captions through Lang, which is given a Chinese and an English variant
    ''' of each, and loads the About text; it returns True in every case.
    ''' </summary>
    Private Function DisplayAppControl() As Boolean
        Me.TabPageAbout.Text = Lang("关于", "About")
        Me.LabelAbout.Text = Lang("下文为算法信息、软件版权和责任声明, 使用本算法前请务必清楚阅读, 点击【确定】按钮即表示你已同意, 并可继续查看或设置算法选项。", "Please be sure to read this algorithm's information, the copyright and declaration of responsibility. If you Click ""Ok"" to indicate that you have agreed.")
        Me.GroupBoxAbout.Text = Lang("算法信息、软件版权和责任声明", "Information, Copyright and declaration of responsibility ")
        Me.txtAbout.Text = GetAppAbout()
        DisplayAppControl = True
    End Function

    ''' <summary>
    ''' Re-checks the box whenever it is cleared, so it cannot stay unchecked through this handler.
    ''' </summary>
    Private Sub CheckBoxCheckId_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.CheckBoxCheckId.Checked = False Then
            Me.CheckBoxCheckId.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Replacing the typed character with ChrW(0) means keystrokes insert nothing, so the value can
    ''' be changed only by picking an item.
    ''' </summary>
    Private Sub ComboBoxCheckAdNo_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = ChrW(0)
    End Sub
    ''' <summary>
    ''' Also attached to ComboBoxAdNo.KeyPress, so both handlers run for each keystroke with the
    ''' same effect.
    ''' </summary>
    Private Sub ComboBoxAdNo_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = ChrW(0)
    End Sub
    ''' <summary>
    ''' Shared by two combo boxes; typed characters are dropped the same way.
    ''' </summary>
    Private Sub ComboBoxBlankBlocks_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBoxBlankBlocks.KeyPress, ComboBoxEraseLastCount.KeyPress
        e.KeyChar = ChrW(0)
    End Sub
    ''' <summary>
    ''' Blank check depends on the bad-block check. While mBusy is set, as during the preset
    ''' buttons, the handler returns at once and the radio buttons keep their enabled state.
    ''' </summary>
    Private Sub CheckBoxBlank_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxBlank.CheckedChanged
        Dim warning As String
        If mBusy Then Exit Sub
        If Me.CheckBoxBlank.Checked Then
            ' If bad-block check is off the user is asked: accepting turns it on, which fires its
            ' own handler, and enables the one-by-one option; declining clears the blank check,
            ' which re-enters this handler and disables the radio buttons, and then leaves.
            If Me.CheckBoxCheckBadBlock.Checked = False Then
                warning = "选择【" & Me.CheckBoxBlank.Text & "】操作，需要先〖检测坏块〗操作。"
                Beep()
                If Msg(warning, "警告！", "是否继续？") Then
                    Me.CheckBoxCheckBadBlock.Checked = True
                    Me.CheckBoxCheckBadBlockByOne.Enabled = True
                Else
                    Me.CheckBoxBlank.Checked = False
                    Exit Sub
                End If
            End If
            ' The blank-block count combo stays disabled whichever branch runs; only the
            ' stop/erase choice follows the checkbox.
            Me.ComboBoxBlankBlocks.Enabled = False
            Me.RadioButtonBlankStop.Enabled = True
            Me.RadioButtonBlankErase.Enabled = True
        Else
            Me.ComboBoxBlankBlocks.Enabled = False
            Me.RadioButtonBlankStop.Enabled = False
            Me.RadioButtonBlankErase.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Has no mBusy guard, so presets that set or clear erase still update the two erase
    ''' sub-options; the erase one-by-one option is handled by the erase bad-block handler.
    ''' </summary>
    Private Sub CheckBoxErase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxErase.CheckedChanged
        If Me.CheckBoxErase.Checked Then
            Me.CheckBoxEraseCheckBadBlock.Enabled = True
            Me.CheckBoxEraseBlank.Enabled = True
        Else
            Me.CheckBoxEraseCheckBadBlock.Enabled = False
            Me.CheckBoxEraseBlank.Enabled = False
        End If
    End Sub
    Private Sub ComboBoxAdNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxAdNo.SelectedIndexChanged
        ' For Read show types index 0 is not allowed: selecting it moves to index 1, which
        ' re-fires this handler once and then passes.
        If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
            If Me.ComboBoxAdNo.SelectedIndex = 0 Then
                Me.ComboBoxAdNo.SelectedIndex = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets mBusy so the checkbox handlers fired below return early: no warning dialogs appear and
    ''' the one-by-one checkboxes' enabled state is not re-synced here.
    ''' </summary>
    Private Sub ComboBoxSkipBadBlockMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxSkipBadBlockMode.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True
        If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
            ' Index 2 turns the checks off, any other index turns them on; for Read show types the
            ' bad-block check follows too, otherwise only program-verify does.
            If Me.ComboBoxSkipBadBlockMode.SelectedIndex = 2 Then
                Me.CheckBoxCheckBadBlock.Checked = False
                Me.CheckBoxProgramVerify.Checked = False
            Else
                Me.CheckBoxCheckBadBlock.Checked = True
                Me.CheckBoxProgramVerify.Checked = True
            End If
        Else
            If Me.ComboBoxSkipBadBlockMode.SelectedIndex = 2 Then
                Me.CheckBoxProgramVerify.Checked = False
            Else
                Me.CheckBoxProgramVerify.Checked = True
            End If
        End If
        mBusy = False
    End Sub
    Private Sub ComboBoxIntEccMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxIntEccMode.SelectedIndexChanged
    End Sub
    Private Sub GroupBoxFlow_Enter(sender As Object, e As EventArgs) Handles GroupBoxFlow.Enter

    End Sub
    Private Sub ComboBoxProNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxProNo.SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Preset for new chips: ID check, bad-block check, blank check that stops on non-blank data,
    ''' no erase, program and verify. mBusy is held for the whole click so guarded handlers do not
    ''' prompt for each change; ReportAlarm is called with the warning only when the user confirms,
    ''' and the Auto tab is shown afterwards.
    ''' </summary>
    Private Sub ButtonNewProgramSetting_Click(sender As Object, e As EventArgs) Handles ButtonNewProgramSetting.Click
        Dim warning As String
        If mBusy Then Exit Sub
        mBusy = True
        warning = "选择【" & Me.ButtonNewProgramSetting.Text & "】，后续的烧录将按照全新芯片烧录设置进行：选择了〖查空>非空后停止〗操作。" & vbCrLf
        warning = warning & "    注意：如果需要烧录已有数据芯片(旧料)，请选择【" & Me.ButtonReProgramSetting.Text & "】！"
        Beep()
        If Msg(warning, "警告！", "是否继续？") Then
            ReportAlarm(warning)
            Me.CheckBoxCheckId.Checked = True
            Me.CheckBoxCheckBadBlock.Checked = True
            Me.CheckBoxBlank.Checked = True
            Me.RadioButtonBlankStop.Checked = True
            If True Then
                Me.CheckBoxErase.Checked = False
                Me.CheckBoxProgram.Checked = True
                If Me.CheckBoxVerify.Checked = False Then
                    Me.CheckBoxVerify.Checked = True
                End If
            End If
            Me.TabControlAlgo.SelectTab(Me.TabPageAuto)
        End If
        mBusy = False
    End Sub
    ''' <summary>
    ''' Preset for checking already programmed chips: ID and bad-block checks plus verify, with
    ''' blank check, erase and program turned off.
    ''' </summary>
    Private Sub ButtonQcVerifySetting_Click(sender As Object, e As EventArgs) Handles ButtonQcVerifySetting.Click
        Dim warning As String
        If mBusy Then Exit Sub
        mBusy = True
        warning = "选择【" & Me.ButtonQcVerifySetting.Text & "】，后续烧录将按照已烧录芯片的校验设置进行：选择了〖整片校验〗操作。"
        Beep()
        If Msg(warning, "警告！", "是否继续？") Then
            ReportAlarm(warning)
            Me.CheckBoxCheckId.Checked = True
            Me.CheckBoxCheckBadBlock.Checked = True
            Me.CheckBoxBlank.Checked = False
            Me.CheckBoxErase.Checked = False
            Me.CheckBoxProgram.Checked = False
            If True Then
                Me.CheckBoxVerify.Checked = True
            End If
            Me.TabControlAlgo.SelectTab(Me.TabPageAuto)
        End If
        mBusy = False
    End Sub
    ''' <summary>
    ''' Preset for chips that already hold data; like the new-chip preset except that the blank
    ''' check erases instead of stopping and verify is set unconditionally.
    ''' </summary>
    Private Sub ButtonReProgramSetting_Click(sender As Object, e As EventArgs) Handles ButtonReProgramSetting.Click
        Dim warning As String
        If mBusy Then Exit Sub
        mBusy = True
        warning = "选择【" & Me.ButtonReProgramSetting.Text & "】，后续的烧录将按照已有数据芯片(旧料)烧录设置进行：选择了〖查空>非空后擦除〗操作。" & vbCrLf
        warning = warning & "    注意：如果需要烧录全新芯片，请选择【" & Me.ButtonNewProgramSetting.Text & "】！"
        Beep()
        If Msg(warning, "警告！", "是否继续？") Then
            ReportAlarm(warning)
            Me.CheckBoxCheckId.Checked = True
            Me.CheckBoxCheckBadBlock.Checked = True
            Me.CheckBoxBlank.Checked = True
            ' Blank with erase is the re-program preset: a chip holding data is erased first.
            Me.RadioButtonBlankErase.Checked = True
            Me.CheckBoxErase.Checked = False
            Me.CheckBoxProgram.Checked = True
            Me.CheckBoxVerify.Checked = True
            Me.TabControlAlgo.SelectTab(Me.TabPageAuto)
        End If
        mBusy = False
    End Sub
    Private Sub ButtonSwBitBySetting_Click(sender As Object, e As EventArgs) Handles ButtonSwBitBySetting.Click
        Me.ComboSwBit.Text = "0"
    End Sub
    ''' <summary>
    ''' Keeps the erase-stage one-by-one option enabled only while the erase bad-block check is on;
    ''' under mBusy this sync is skipped.
    ''' </summary>
    Private Sub CheckBoxEraseCheckBadBlock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEraseCheckBadBlock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Me.CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Unchecking bad-block check while erase or program is selected asks for confirmation, because
    ''' those steps could wipe the chip's bad-block marks; declining re-checks the box, and that
    ''' nested event returns early on mBusy.
    ''' </summary>
    Private Sub CheckBoxCheckBadBlock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxCheckBadBlock.CheckedChanged
        Dim warning As String
        If mBusy Then Exit Sub
        mBusy = True
        If Me.CheckBoxCheckBadBlock.Checked = False And (Me.CheckBoxErase.Checked Or Me.CheckBoxProgram.Checked) Then
            warning = "不勾选【" & Me.CheckBoxCheckBadBlock.Text & "】，后续的擦除/编程操作将可能把芯片的坏块标志擦掉，请慎重选择与确认。"
            Beep()
            If Msg(warning, "警告！", "确定不勾选该项吗？") = False Then
                Me.CheckBoxCheckBadBlock.Checked = True
            End If
        End If
        ' Runs after any prompt, so the one-by-one option follows the final state of the box.
        Me.CheckBoxCheckBadBlockByOne.Enabled = Me.CheckBoxCheckBadBlock.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Clearing the ID check needs confirmation; declining restores it, the nested event returning
    ''' at once because mBusy is set.
    ''' </summary>
    Private Sub CheckBoxCheckId_CheckedChanged_1(sender As Object, e As EventArgs) Handles CheckBoxCheckId.CheckedChanged
        Dim warning As String
        If mBusy Then Exit Sub
        mBusy = True
        If Me.CheckBoxCheckId.Checked = False Then
            warning = "不勾选【" & Me.CheckBoxCheckId.Text & "】，将不能识别该选型芯片，请慎重选择与确认。"
            Beep()
            If Msg(warning, "警告！", "确定不勾选该项吗？") = False Then
                Me.CheckBoxCheckId.Checked = True
            End If
        End If
        mBusy = False
    End Sub
    ''' <summary>
    ''' Prompts in two cases decided by the first device's spare size: clearing internal ECC when
    ''' there is no spare area, and setting it when there is one, since verify then skips the
    ''' internal ECC code and may clash with OOB data. Declining reverses the change; clearing with
    ''' a spare area or setting without one passes silently.
    ''' </summary>
    Private Sub CheckBoxIntEccEnable_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxIntEccEnable.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim warning As String
        If Me.CheckBoxIntEccEnable.Checked = False And mDev.SizeNandSpare(0) = 0 Then
            warning = "不勾选【" & Me.CheckBoxIntEccEnable.Text & "】，后续的编程操作将不启用芯片内部ECC功能，请慎重选择与确认。"
            Beep()
            If Msg(warning, "警告！", "确定不勾选该项吗？") = False Then
                Me.CheckBoxIntEccEnable.Checked = True
            End If
        ElseIf Me.CheckBoxIntEccEnable.Checked And mDev.SizeNandSpare(0) > 0 Then
            warning = "勾选了【" & Me.CheckBoxIntEccEnable.Text & "】，后续的编程操作将启用芯片内部ECC功能，校验操作将忽略 Internal ECC Code，这可能与所选器件/文件数据包含OOB有冲突，请慎重选择与确认。"
            Beep()
            If Msg(warning, "警告！", "确定勾选该项吗？") = False Then
                Me.CheckBoxIntEccEnable.Checked = False
            End If
        End If
        mBusy = False
    End Sub
    ''' <summary>
    ''' The typed character is replaced by what GetKeyCharNumeral returns for it; the replacement is
    ''' skipped while mBusy is set.
    ''' </summary>
    Private Sub TextBoxBadBlockMarkPage_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBoxBadBlockMarkPage.KeyPress
        If mBusy Then Exit Sub
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub
    ''' <summary>
    ''' An empty or all-blank box becomes 1 on leaving it, which also raises TextChanged.
    ''' </summary>
    Private Sub TextBoxBadBlockMarkPage_LostFocus(sender As Object, e As EventArgs) Handles TextBoxBadBlockMarkPage.LostFocus
        If Me.TextBoxBadBlockMarkPage.Text.Trim = "" Then
            Me.TextBoxBadBlockMarkPage.Text = "1"
        End If
    End Sub
    ''' <summary>
    ''' Checks the bad-block mark page against the first device's pages per block and adjusts
    ''' related checks. It exits when mBusy is set or mDev.SizeNandBlock is Nothing, and holds mBusy
    ''' so its own text change and checkbox changes do not re-enter it.
    ''' </summary>
    Private Sub TextBoxBadBlockMarkPage_TextChanged(sender As Object, e As EventArgs) Handles TextBoxBadBlockMarkPage.TextChanged
        Dim value As Integer, count As Integer
        Dim pageText As String
        If mBusy Or mDev.SizeNandBlock Is Nothing Then Exit Sub
        mBusy = True
        pageText = Me.TextBoxBadBlockMarkPage.Text.Trim
        ' Text that is not a number that fits in an Integer is left for CheckAppIni to turn away.
        If Integer.TryParse(pageText, value) Then
            ' Pages per block by integer division, e.g. a 131072-byte block and 2048-byte page
            ' give 64, so the message offers 0 to 63; entering 64 warns and selects the text for
            ' retyping but leaves it in place.
            count = CInt(mDev.SizeNandBlock(0) \ mDev.SizeNandPage(0))
            If value >= count Then
                Msg("输入的页序号超过当前芯片的每块页数目！请重新输入有效值(0~" & (count - 1).ToString & ")...")
                Me.TextBoxBadBlockMarkPage.SelectAll()
                Me.TextBoxBadBlockMarkPage.Focus()
            ElseIf value = 0 Then '检查Page是否大于0！
                ' Zero is replaced with 1, and the nested TextChanged returns on mBusy; negative
                ' numbers match none of these tests and stay as typed.
                Me.TextBoxBadBlockMarkPage.Text = "1"
            End If
            ' Tested separately from the range check, so an out-of-range page above 1 is handled
            ' here too. Each bad-block check that is on but not one by one is collected as
            ' "[caption],"; if any, the trailing comma is cut for the message and every active
            ' check gets its one-by-one option ticked. E.g. page 5 with only the initial check on
            ' names that check and ticks CheckBoxCheckBadBlockByOne.
            If value > 1 Then
                Dim tmp As String = ""
                If CheckBoxCheckBadBlock.Checked And CheckBoxCheckBadBlockByOne.Checked = False Then
                    tmp &= "[" & CheckBoxCheckBadBlock.Text & "],"
                End If
                If CheckBoxEraseCheckBadBlock.Checked And CheckBoxEraseCheckBadBlockByOne.Checked = False Then
                    tmp &= "[" & CheckBoxEraseCheckBadBlock.Text & "],"
                End If
                If tmp <> "" Then
                    Msg("输入的页序号>1！自动勾选【逐个检测】by " & Strings.Left(tmp, tmp.Length - 1))
                    If CheckBoxCheckBadBlock.Checked Then
                        CheckBoxCheckBadBlockByOne.Checked = True
                    End If
                    If CheckBoxEraseCheckBadBlock.Checked Then
                        CheckBoxEraseCheckBadBlockByOne.Checked = True
                    End If
                End If
            End If
        End If
        mBusy = False
    End Sub
    Private Sub CheckBoxCheckBadBlockByOne_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCheckBadBlockByOne.CheckedChanged
    End Sub
    Private Sub CheckBoxEraseCheckBadBlockByOne_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxEraseCheckBadBlockByOne.CheckedChanged
    End Sub
End Class
