' Declares the controls and private state of a Windows Forms settings dialog built on
' System.Windows.Forms.Form. The controls are tab pages, OK, Cancel and Default buttons, and group
' boxes, flow layout panels and panels holding check boxes, combo boxes, radio buttons, labels and
' text boxes. Option Strict On rejects implicit narrowing conversions and late binding, so combo
' box or text box text must be converted explicitly before it is stored in Integer or Boolean
' fields. Each control is declared Friend WithEvents, so event handlers attach to it through
' Handles clauses. The private fields hold device, option, report and INI data together with
' status flags, and they live for the lifetime of each form instance.
Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because each control field is WithEvents, assigning a new control to it detaches
    ''' Handles-bound handlers from the old instance and attaches them to the new one.
    ''' </summary>
    Friend WithEvents TabControlAlgo As System.Windows.Forms.TabControl
    Friend WithEvents TabPageAuto As System.Windows.Forms.TabPage
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonDefault As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents TabPageAbout As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxSetting As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxCheckBadBlock As System.Windows.Forms.CheckBox
    Friend WithEvents LabelAbout As System.Windows.Forms.Label
    Friend WithEvents GroupBoxAbout As System.Windows.Forms.GroupBox
    Friend WithEvents txtAbout As System.Windows.Forms.RichTextBox
    Friend WithEvents ComboSwByte As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSw As System.Windows.Forms.Label
    Friend WithEvents ComboSwBit As System.Windows.Forms.ComboBox
    Friend WithEvents LabelBadBlockMarkAddr As System.Windows.Forms.Label
    Friend WithEvents LabelGoodBlocks As System.Windows.Forms.Label
    Friend WithEvents LabelUserBlock As System.Windows.Forms.Label
    Friend WithEvents LabelBadBlockMaxCound As System.Windows.Forms.Label
    Friend WithEvents ComboBadBlockMaxCound As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBadBlockMarkValue As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBadBlockMarkAddr As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboGoodBlockEnd As System.Windows.Forms.ComboBox
    Friend WithEvents ComboGoodBlockStart As System.Windows.Forms.ComboBox
    Friend WithEvents ComboUserBlockEnd As System.Windows.Forms.ComboBox
    Friend WithEvents ComboUserBlockStart As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSelectSector As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LabelReadMode As System.Windows.Forms.Label
    ''' <summary>
    ''' An ErrorProvider shows an icon beside a control after SetError is called with non-empty
    ''' text, and passing an empty string clears that icon.
    ''' </summary>
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    ''' <summary>
    ''' One ToolTip component serves every control, with its hover text set per control through
    ''' SetToolTip.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents LabelMass As System.Windows.Forms.Label
    Friend WithEvents GroupBoxOptions As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxWriteBlankPage As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAccessUserBlocks As System.Windows.Forms.CheckBox
    Friend WithEvents LabelBadBlockMarkValue As System.Windows.Forms.Label
    Friend WithEvents ButtonReProgramSetting As System.Windows.Forms.Button
    Friend WithEvents GroupBoxFlow As System.Windows.Forms.GroupBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents PanelCheckId As System.Windows.Forms.Panel
    Friend WithEvents LabelProNo As System.Windows.Forms.Label
    Friend WithEvents CheckBoxCheckId As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxProNo As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxAdNo As System.Windows.Forms.ComboBox
    Friend WithEvents LabelAdNo As System.Windows.Forms.Label
    Friend WithEvents PanelBlank As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxBlank As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxBlankBlocks As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' These two radio buttons are only mutually exclusive if they share a parent container,
    ''' because WinForms groups automatic radio buttons by their parent.
    ''' </summary>
    Friend WithEvents RadioButtonBlankStop As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonBlankErase As System.Windows.Forms.RadioButton
    Friend WithEvents PanelErase As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxEraseCheckBadBlock As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxErase As System.Windows.Forms.CheckBox
    Friend WithEvents PanelProgram As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxProgramVerify As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxProgram As System.Windows.Forms.CheckBox
    Friend WithEvents PanelVerify As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxVerify As System.Windows.Forms.CheckBox
    Friend WithEvents PanelOptionBlankWrite As System.Windows.Forms.Panel
    Friend WithEvents PanelCheckBadBlock As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxEraseBlank As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSwBitBySetting As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSkipBadBlockMode As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSkipBadBlockMode As System.Windows.Forms.Label
    Friend WithEvents PanelBadBlockMax As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxBadBlockMaxByPart As System.Windows.Forms.CheckBox
    Friend WithEvents PanelSwBit As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxSwBitByPart As System.Windows.Forms.CheckBox
    Friend WithEvents PanelIntEcc As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxIntEccEnable As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxIntEccMode As System.Windows.Forms.ComboBox
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents PanelOptionStop As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxStopBySwapBits As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStopByGoodBlocks As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStopByBadBlockCount As System.Windows.Forms.CheckBox
    Friend WithEvents PanelEraseLast As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxEraseLast As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxWriteBlankBlock As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ButtonQcVerifySetting As System.Windows.Forms.Button
    Friend WithEvents ButtonNewProgramSetting As System.Windows.Forms.Button
    Friend WithEvents CheckBoxCheckBadBlockByOne As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEraseCheckBadBlockByOne As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxEraseLastCount As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Unlike the combo boxes nearby, this is free text entry, so its contents need explicit
    ''' parsing under Option Strict.
    ''' </summary>
    Friend WithEvents TextBoxBadBlockMarkPage As System.Windows.Forms.TextBox
    Friend WithEvents LabelBadBlockMarkPage As System.Windows.Forms.Label

    ''' <summary>
    ''' RaiseEvent on this event does nothing when no handler is subscribed, so raising it needs no
    ''' Nothing check.
    ''' </summary>
    Public Event ReportApp As ReportAppEventHandler

    ''' <summary>
    ''' This can be declared Const only because gcAppName is itself a compile-time constant; any
    ''' other value would fail to compile.
    ''' </summary>
    Private Const mAppName As String = gcAppName
    ''' <summary>
    ''' The device, option and report fields are typed from UP2013Module.ModuleDLL, so their layout
    ''' is set by that module and not by this form.
    ''' </summary>
    Private mDev As UP2013Module.ModuleDLL.gDeviceStructure
    Private mMaster As Boolean
    Private mAppIniFileName As String
    Private mOpt As UP2013Module.ModuleDLL.gOptionStructure
    ''' <summary>
    ''' A Boolean field starts as False, so mOk stays False until code explicitly sets it.
    ''' </summary>
    Private mOk As Boolean
    ''' <summary>
    ''' The Integer field starts at 0 until it is assigned.
    ''' </summary>
    Private mProNo As Integer
    Private mLanguage As String
    Private mRep As UP2013Module.ModuleDLL.gReportStructure
    Private mUpdateAppDevOpt As Boolean
    Private mShowType As String
    ''' <summary>
    ''' mBusy also starts False, and it is a plain field with no locking, so it is only consistent
    ''' when read and written on the UI thread.
    ''' </summary>
    Private mBusy As Boolean
    Private mAppIni As ModuleApp.AppIniStructure
    Private mTipType As String
    ''' <summary>
    ''' String fields such as mShowType, mTipType and mFormCloseType start as Nothing rather than an
    ''' empty string, so a comparison with = "" succeeds but calling a method on them throws.
    ''' </summary>
    Private mFormCloseType As String
    Private mShowAbout As Boolean
    ''' <summary>
    ''' frmMsg is Nothing until a FormMsgBox instance is assigned, so code must create it before
    ''' using it.
    ''' </summary>
    Private frmMsg As FormMsgBox
End Class
