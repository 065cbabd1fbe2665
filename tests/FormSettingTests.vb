Imports System.IO
Imports System.Windows.Forms
Imports UP2013Module.ModuleDLL
Imports Xunit
Imports AppIni = GALNEVIA.ModuleApp.AppIniStructure

''' <summary>
''' FormSetting as the main program shows it before a job: Language, Opt, Dev, ShowType, then the
''' dialog (Show here, so the test goes on), on this thread under Xvfb. Message boxes are answered
''' by a timer.
''' </summary>
<Collection("device")>
Public Class FormSettingTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh rig and work folder.
    ''' Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly rig As New Rig()
    ''' <summary>
    ''' Each string raised by ReportApp, in order. Fields are split on "//": field 4 holds the info
    ''' text and field 6 the colour number.
    ''' </summary>
    Private ReadOnly Reports As New List(Of String)
    ''' <summary>
    ''' Ticker_Tick takes one answer for each box it meets. An empty queue gives False, which clicks
    ''' ButtonOk.
    ''' </summary>
    Private ReadOnly Answers As New Queue(Of Boolean)
    ''' <summary>Title, text and buttons of each message box answered, in order.</summary>
    Private ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' A box stays visible while its button's click is handled, so without this set the next tick
    ''' could log and click the same box twice.
    ''' </summary>
    Private ReadOnly Seen As New HashSet(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks only while this thread pumps messages. Boxes are therefore
    ''' answered while a message loop runs here, such as the one a box keeps while the test's call
    ''' waits on it.
    ''' </summary>
    Private WithEvents Ticker As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Tests that open a second dialog dispose this one first. Dispose disposes the last one.
    ''' </summary>
    Private Dialog As GALNEVIA.FormSetting

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Stop()
        Ticker.Dispose()
        If Dialog IsNot Nothing Then Dialog.Dispose()
        ' The rig goes last, so its folder is deleted only after the dialog is disposed.
        rig.Dispose()
    End Sub

    ''' <summary>The dialog as the main program sets it up; message boxes get answered from now on.</summary>
    Private Sub NewForm(ByVal dev As gDeviceStructure)
        ' The timer starts before the form is created, so a box raised while the form is built,
        ' shown or used is answered too.
        Ticker.Start()
        Dialog = New GALNEVIA.FormSetting
        Dialog.Language = "English"
        ' gOptionStructure is a structure, so this copies rig.Opt. Later changes to its fields
        ' don't reach the dialog, though the arrays stay shared.
        Dialog.Opt = rig.Opt
        Dialog.Dev = dev
    End Sub

    ''' <summary>Writes the first-run INI changed by the test (when given) and opens the dialog.</summary>
    Private Function Open(ByVal showType As String, Optional ByVal change As Rig.ChangeIni = Nothing) As GALNEVIA.FormSetting
        ' Without change no INI is written, so a fresh rig has no saved file. Two tests check
        ' afterwards that the file is still absent.
        If change IsNot Nothing Then rig.WriteIni(change)
        NewForm(rig.Dev)
        ' The tests show ShowType picks the fields the flow boxes use: Verify for Setting and
        ' MassProgram, VerifyOnce for ProgramFlash.
        Dialog.ShowType = showType
        AddHandler Dialog.ReportApp, Sub(rep As String) Reports.Add(rep)
        ' Show returns at once, leaving the dialog visible and this thread free to set controls
        ' and click buttons.
        Dialog.Show()
        Return Dialog
    End Function

    ''' <summary>The next message box is answered [Yes] (yes) or its other button ([No], or [OK] closing a message).</summary>
    Private Sub Answer(ByVal ParamArray yes() As Boolean)
        ' Each value is spent by one later box, in the order the boxes appear. Answer(False,
        ' False) covers two boxes.
        For Each y As Boolean In yes
            Answers.Enqueue(y)
        Next
    End Sub

    ''' <summary>Answers an open message box; one nobody expected is closed with [OK], and kept in Shown.</summary>
    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        Dim box As Form = Application.OpenForms.OfType(Of GALNEVIA.FormInfo)().FirstOrDefault(Function(f) f.Visible And Not Seen.Contains(f))
        If box Is Nothing Then Exit Sub
        Seen.Add(box)
        ' The record reads "title: text [button] ...", with ButtonOk's caption before ButtonYes's.
        ' A yes/no box ends "[否(&N)] [是(&Y)]", since ButtonOk plays No there.
        Shown.Add(box.Text & ": " & box.Controls.OfType(Of TextBox)().First().Text & " " &
                  String.Join(" ", box.Controls.Find("ButtonOk", True).Concat(box.Controls.Find("ButtonYes", True)).Where(Function(b) b.Visible).Select(Function(b) "[" & b.Text & "]")))
        ' AndAlso keeps an empty queue from being dequeued, so an unexpected box gets False and
        ' ButtonOk.
        Dim yes As Boolean = Answers.Count > 0 AndAlso Answers.Dequeue()
        DirectCast(box.Controls.Find(If(yes, "ButtonYes", "ButtonOk"), True)(0), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Finds the control by Name through nested containers. A missing name throws at (0) and a
    ''' wrong type throws in DirectCast, so a renamed control fails the test at once.
    ''' </summary>
    Private Function Ctl(Of T As Control)(ByVal name As String) As T
        Return DirectCast(Dialog.Controls.Find(name, True)(0), T)
    End Function

    Private Function Box(ByVal name As String) As CheckBox
        Return Ctl(Of CheckBox)(name)
    End Function

    Private Sub Click(ByVal name As String)
        Ctl(Of Button)(name).PerformClick()
    End Sub

    ''' <summary>
    ''' False reads the saved file. The True used elsewhere gives device defaults. The device is a
    ''' parameter because one test reads with another device.
    ''' </summary>
    Private Function SavedIni(ByVal dev As gDeviceStructure) As AppIni
        Dim a As New AppIni
        GALNEVIA.ModuleApp.ReadAppIni(False, a, dev, rig.Opt, rig.IniFile)
        Return a
    End Function

    Private Function Infos() As String()
        Return Reports.Select(Function(r) Rig.Field(r, 4)).ToArray()
    End Function

    ''' <summary>Boxes without a prompt of their own: loading CheckBadBlock or CheckIdOnce False asks the operator.</summary>
    <Fact>
    Public Sub SettingShowsThePersistentValuesAndAJobTheOnceValues()
        ' Setting shows the persistent fields: VerifyOnce True is written, yet the verify box
        ' follows Verify and stays unchecked.
        Open("Setting", Sub(ByRef a As AppIni)
                            a.EraseBlank = True
                            a.Verify = False
                            a.VerifyOnce = True
                            a.BlankErase = True
                            a.SkipBadBlockMode = 2
                        End Sub)
        Assert.True(Box("CheckBoxEraseBlank").Checked)
        Assert.False(Box("CheckBoxVerify").Checked)
        Assert.True(Ctl(Of RadioButton)("RadioButtonBlankErase").Checked)
        Assert.Equal(2, Ctl(Of ComboBox)("ComboBoxSkipBadBlockMode").SelectedIndex)
        Assert.False(Box("CheckBoxProgramVerify").Checked)
        ' The first dialog is disposed before Open replaces Dialog.
        Dialog.Dispose()
        ' ProgramFlash shows the once fields: VerifyOnce False leaves verify unchecked, and
        ' EraseBlankOnce True ticks the erase-blank box.
        Open("ProgramFlash", Sub(ByRef a As AppIni)
                                 a.Verify = True
                                 a.VerifyOnce = False
                                 a.EraseBlank = False
                                 a.EraseBlankOnce = True
                             End Sub)
        Assert.False(Box("CheckBoxVerify").Checked)
        Assert.True(Box("CheckBoxEraseBlank").Checked)
        Assert.Empty(Shown)
    End Sub

    ''' <summary>
    ''' MassProgram saves the unticked box into Verify and leaves VerifyOnce True. ProgramFlash
    ''' saves it into VerifyOnce and leaves Verify True.
    ''' </summary>
    <Theory>
    <InlineData("MassProgram", False, True)>
    <InlineData("ProgramFlash", True, False)>
    Public Sub OkSavesTheFieldsOfTheShowType(ByVal showType As String, ByVal verify As Boolean, ByVal verifyOnce As Boolean)
        Open(showType)
        Box("CheckBoxVerify").Checked = False
        Click("ButtonOk")
        Dim a As AppIni = SavedIni(rig.Dev)
        Assert.Equal(verify, a.Verify)
        Assert.Equal(verifyOnce, a.VerifyOnce)
        Assert.True(Dialog.Ok)
        Assert.False(Dialog.Visible)
        Assert.Contains(Infos(), Function(i) i.Contains("烧录设置与选项"))
        Assert.Contains(Infos(), Function(i) i.Contains("by press [Ok] button."))
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Public Sub AMarkPageBeyondTheBlockKeepsTheDialogOpen()
        Open("Setting")
        Answer(False, False)
        ' The rig device has 131072 / 2048 = 64 pages per block. Pages therefore run 0~63, and 64
        ' is one past the end.
        Ctl(Of TextBox)("TextBoxBadBlockMarkPage").Text = "64"
        Assert.Contains("(0~63)", Shown.Last(Function(s) s.Contains("页序号超过")))
        Answer(False)
        Click("ButtonOk")
        Assert.StartsWith("警告", Shown.Last())
        Assert.Contains("(0~63)", Shown.Last())
        Assert.EndsWith("... [确定(&O)]", Shown.Last())
        ' The bad page stops the save: Ok stays False, the dialog stays open and no INI file
        ' appears.
        Assert.False(Dialog.Ok)
        Assert.True(Dialog.Visible)
        ' Two boxes come from typing and one from OK.
        Assert.Equal(3, Shown.Count)
        Assert.False(File.Exists(rig.IniFile))
    End Sub

    <Fact>
    Public Sub TextThatIsNoNumberIsTurnedAwayOnOk()
        ' No answers are queued, so each warning is closed with its [OK] button.
        Open("Setting")
        Ctl(Of TextBox)("TextBoxBadBlockMarkPage").Text = "x"
        Click("ButtonOk")
        Assert.StartsWith("警告: 设置错误在 [指定检测Page(Dec)]", Shown.Last())
        Ctl(Of TextBox)("TextBoxBadBlockMarkPage").Text = "1"
        ' After the page is corrected, the emptied user block end gives a warning naming that
        ' field.
        Ctl(Of ComboBox)("ComboUserBlockEnd").Text = ""
        Click("ButtonOk")
        Assert.StartsWith("警告: 设置错误在 [用户数据块区域(Dec)]", Shown.Last())
        Assert.True(Dialog.Visible)
        Assert.False(File.Exists(rig.IniFile))
    End Sub

    <Fact>
    Public Sub OkKeepsTheHexMarkValueAndTheEachByteMarkAddress()
        Open("Setting", Sub(ByRef a As AppIni)
                            ' 255 shows as the hex text "FF" and comes back as 255 after OK. -1
                            ' for the address survives the round trip as well.
                            a.BadBlockMarkValue = &HFF
                            a.BadBlockMarkAddr = -1
                        End Sub)
        Assert.Equal("FF", Ctl(Of ComboBox)("ComboBadBlockMarkValue").Text)
        Click("ButtonOk")
        Dim saved As AppIni = SavedIni(rig.Dev)
        Assert.Equal(&HFF, saved.BadBlockMarkValue)
        Assert.Equal(-1, saved.BadBlockMarkAddr)
    End Sub

    <Fact>
    Public Sub CancelAndTheTitleBarCloseWithoutSaving()
        ' Writing the INI gives a file to compare against. Unticking verify would change the file
        ' if Cancel saved.
        Open("Setting", Sub(ByRef a As AppIni) a.Verify = True)
        Dim before As String = File.ReadAllText(rig.IniFile)
        Box("CheckBoxVerify").Checked = False
        Click("ButtonCancel")
        Assert.Equal(before, File.ReadAllText(rig.IniFile))
        Assert.False(Dialog.Ok)
        Assert.Contains("by press [Exit] button.", Infos().Last())
        Dialog.Dispose()
        ' Open without change leaves the file as it was.
        Open("Setting")
        Dialog.Close()
        Assert.Contains("by press [X].", Infos().Last())
        Assert.Equal(before, File.ReadAllText(rig.IniFile))
    End Sub

    <Fact>
    Public Sub DefaultShowsTheDeviceDefaultsAgain()
        ' EraseAll True and an unticked verify both differ from the defaults, so Default has to
        ' change two boxes.
        Open("Setting", Sub(ByRef a As AppIni) a.EraseAll = True)
        Box("CheckBoxVerify").Checked = False
        Click("ButtonDefault")
        Dim d As New AppIni
        GALNEVIA.ModuleApp.ReadAppIni(True, d, rig.Dev, rig.Opt, rig.IniFile)
        Assert.Equal(d.Verify, Box("CheckBoxVerify").Checked)
        Assert.Equal(d.EraseAll, Box("CheckBoxErase").Checked)
        ' These pin the defaults themselves, so the comparisons above can't pass merely because
        ' the changed values were the defaults.
        Assert.True(d.Verify)
        Assert.False(d.EraseAll)
    End Sub

    ''' <summary>The first-run flow with blank, program and verify off and erase on, so every preset changes it.</summary>
    Private Sub OpenWithoutFlow()
        Open("Setting", Sub(ByRef a As AppIni)
                            a.Blank = False
                            a.EraseAll = True
                            a.Program = False
                            a.Verify = False
                        End Sub)
    End Sub

    Private Function Flow() As String
        ' Each control gives its name without the CheckBox or RadioButton prefix when checked,
        ' else "-", for example "Blank,-,BlankErase,-,Program,Verify". Checked is late-bound
        ' through CObj because Control has none.
        Return String.Join(",", {"CheckBoxBlank", "RadioButtonBlankStop", "RadioButtonBlankErase", "CheckBoxErase", "CheckBoxProgram", "CheckBoxVerify"}.
            Select(Function(n) If(CObj(Ctl(Of Control)(n)).Checked, n.Replace("CheckBox", "").Replace("RadioButton", ""), "-")))
    End Function

    <Theory>
    <InlineData("ButtonNewProgramSetting", "Blank,BlankStop,-,-,Program,Verify")>
    <InlineData("ButtonReProgramSetting", "Blank,-,BlankErase,-,Program,Verify")>
    Public Sub ProgramPresetsTickBlankProgramAndVerify(ByVal preset As String, ByVal flowAfter As String)
        ' The Yes answer lets the preset apply, and a single shown box proves no other prompt came
        ' up.
        OpenWithoutFlow()
        Answer(True)
        Click(preset)
        Assert.Equal(flowAfter, Flow())
        Assert.Single(Shown)
    End Sub

    <Fact>
    Public Sub QcPresetLeavesOnlyVerify()
        Open("Setting", Sub(ByRef a As AppIni) a.Verify = False)
        Answer(True)
        Click("ButtonQcVerifySetting")
        Assert.False(Box("CheckBoxBlank").Checked)
        Assert.False(Box("CheckBoxErase").Checked)
        Assert.False(Box("CheckBoxProgram").Checked)
        Assert.True(Box("CheckBoxVerify").Checked)
    End Sub

    <Fact>
    Public Sub APresetAnsweredNoChangesNothing()
        OpenWithoutFlow()
        Dim before As String = Flow()
        ' False clicks ButtonOk, the No button here, and the flow stays as it was.
        Answer(False)
        Click("ButtonNewProgramSetting")
        Assert.EndsWith("是否继续？ [否(&N)] [是(&Y)]", Assert.Single(Shown))
        Assert.Equal(before, Flow())
    End Sub

    ''' <summary>The designer leaves the settings group disabled; the test enables it as an engineer would.</summary>
    <Fact>
    Public Sub SwBitButtonSetsZeroSwapBitsAndOkSavesIt()
        Open("Setting", Sub(ByRef a As AppIni) a.SwBit = 1)
        Assert.Equal("1", Ctl(Of ComboBox)("ComboSwBit").Text)
        ' PerformClick raises Click only when the button can be selected, which a disabled parent
        ' group prevents.
        Ctl(Of GroupBox)("GroupBoxSetting").Enabled = True
        Click("ButtonSwBitBySetting")
        Assert.Equal("0", Ctl(Of ComboBox)("ComboSwBit").Text)
        Click("ButtonOk")
        Assert.Equal(0, SavedIni(rig.Dev).SwBit)
    End Sub

    <Fact>
    Public Sub UpdateAppDevOptRewritesTheIniForAnotherDevice()
        rig.WriteIni(Sub(ByRef a As AppIni) a.Verify = False)
        Dim big As gDeviceStructure = rig.Dev
        ' The device has 128 blocks of 262144 bytes with 4096-byte pages. 127 is its last block
        ' index and 4096 its main page size.
        big.SizeNand = {128L * 262144}
        big.SizeNandBlockSum = {128}
        big.SizeNandBlock = {262144}
        big.SizeNandPage = {4096}
        big.SizeNandMain = {4096}
        NewForm(big)
        ' This is called without Show. It rewrites the INI for the device in Dev and keeps Verify
        ' off from the old file.
        Dialog.UpdateAppDevOpt()
        Dim saved As AppIni = SavedIni(big)
        Assert.Equal(127, saved.UserBlockEnd)
        Assert.Equal(4096, saved.BadBlockMarkAddr)
        Assert.False(saved.Verify)
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Public Sub ReportSettingReachesTheMainProgramInBlue()
        Open("Setting")
        Reports.Clear()
        ' Clearing first makes the single report the one from this call.
        Dialog.ReportSetting()
        Dim rep As String = Assert.Single(Reports)
        Assert.StartsWith("SpiNAND_DB63_UID (V3.1.08.20) 烧录设置与选项", Rig.Field(rep, 4))
        Assert.Contains("坏块管理模式 = Skip Bad Block", Rig.Field(rep, 4))
        ' gColor.Blue is 2, so field 6 must read "2".
        Assert.Equal(CStr(CInt(gColor.Blue)), Rig.Field(rep, 6))
    End Sub
End Class
