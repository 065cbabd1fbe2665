' Loads and saves the settings held in AppIniStructure as a plain Key=Value text file, and derives
' first-run defaults from the device record supplied by UP2013Module. ReadAppIni fills the
' structure from the file, or from device geometry when the file is missing or init is set, and
' calls GetInitSwbit for the swap-bit, sector-size and bad-block defaults. WriteAppIni writes the
' same keys back, but it needs the four per-group arrays that ReadAppIni allocates. The other
' helpers copy or find master folders marked by a BUFFER0.PAR file and pick the edition from
' marker files under gcBasePath. Option Compare Text makes every = and InStr string comparison in
' the module case-insensitive, and this includes key lookups.
Option Compare Text

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports UP2013Module


Module ModuleApp
    ''' <summary>
    ''' ReadAppIni also tests this name. It applies the EraseLast fields and the WriteBlankBlock
    ''' default only when the name contains "eraselast", and the current value does not.
    ''' </summary>
    Public Const gcAppName As String = "SpiNAND_DB63_UID"
    Public Const gcAppVersion As String = "V3.1.08.20"
    ' The program's folder, which holds the DAT\*.DAT edition marker files.
    Public ReadOnly gcBasePath As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' GetOemUserName returns a value of this enum. UpUser (0) is the fallback when no marker file
    ''' is found.
    ''' </summary>
    Public Enum gUserName
        UpUser = 0
        ProShenzhen = 1
        ProEvdatro = 2
        ProSuzhou = 3
        ProHuabei = 4
        UpQuarara = 5
        GaldetraSz = 6
        ProTeltaFen = 7
        GaldetraLanralin = 8
        GaldetraAoc = 9

    End Enum
    ''' <summary>
    ''' Each field maps to one Key=Value line of the same name in the settings file. Section headers
    ''' are ignored on reading, so key names must be unique across all sections. The four arrays
    ''' stay Nothing until ReadAppIni sizes them to 32 entries, and WriteAppIni writes one numbered
    ''' key per element.
    ''' </summary>
    <Serializable()>
    Public Structure AppIniStructure
        Dim AppVersion As Integer

        Dim ProNo As Integer
        Dim AdNo As Integer
        Dim CheckId As Boolean
        Dim CheckBadBlock As Boolean
        Dim CheckBadBlockByOne As Boolean
        Dim Blank As Boolean
        Dim BlankBlocks As Integer
        Dim BlankErase As Boolean
        Dim EraseAll As Boolean
        Dim EraseCheckBadBlock As Boolean
        Dim EraseCheckBadBlockByOne As Boolean
        Dim EraseBlank As Boolean
        Dim EraseBlankBlocks As Integer
        Dim Program As Boolean
        Dim ProgramVerify As Boolean
        Dim Verify As Boolean
        Dim VerifyA As Boolean
        Dim EraseLast As Boolean '(eraseOTP)
        Dim EraseLastCount As Integer  '(eraseBlankBlocks)

        'once
        Dim ProNoOnce As Integer
        Dim AdNoOnce As Integer
        Dim CheckIdOnce As Boolean
        Dim CheckBadBlockOnce As Boolean
        Dim CheckBadBlockOnceByOne As Boolean
        Dim BlankOnce As Boolean
        ''' <summary>
        ''' This field is declared Long, but ReadAppIni fills it through CInt, so a stored value
        ''' outside the Integer range makes the whole read fail.
        ''' </summary>
        Dim BlankBlocksOnce As Long
        Dim BlankEraseOnce As Boolean
        Dim EraseCheckBadBlockOnce As Boolean
        Dim EraseCheckBadBlockOnceByOne As Boolean
        Dim EraseBlankOnce As Boolean
        Dim EraseBlankBlocksOnce As Integer
        Dim ProgramVerifyOnce As Boolean
        Dim VerifyOnce As Boolean
        Dim EraseLastOnce As Boolean '(eraseOTP)
        Dim EraseLastCountOnce As Integer  '(eraseBlankBlocks)

        Dim StopByIdOnce As Boolean
        Dim StopById As Boolean
        ''' <summary>
        ''' At first run, ReadAppIni copies these from the device's NAND ID fields unless the
        ''' manufacturer is one of the generic names.
        ''' </summary>
        Dim StopIdm As String
        Dim StopIdv As String
        Dim StopByGoodBlocks As Boolean
        Dim StopByBadBlockCount As Boolean
        Dim StopBySwapBits As Boolean

        Dim AccessUserBlocks As Boolean
        Dim WriteBlankBlock As Boolean
        Dim WriteBlankPage As Boolean
        Dim SetBadBlock As Boolean
        Dim SetBadBlockValue As String

        Dim SkipBadBlockMode As Integer
        Dim SpareChipEnable As Boolean
        Dim SpareEnableSize As Integer
        Dim SpareFileEnable As Boolean

        Dim UserBlockStart As Integer
        Dim UserBlockEnd As Integer
        Dim GoodBlockGroups As Integer
        Dim GoodBlockStart() As Integer
        Dim GoodBlockEnd() As Integer

        Dim BadBlockMarkAddr As Integer
        Dim BadBlockMarkValue As Integer
        Dim BadBlockMarkPage As Integer
        Dim BadBlockMaxCound As Integer
        Dim SwBit As Integer
        Dim SwByte As Integer

        Dim IntEccEnable As Boolean
        Dim IntEccMode As Integer '00=internal,02=external
        Dim DataFileType As Integer '3=smt image
        Dim BadBlockMaxByPart As Boolean
        Dim BadBlockMaxCoundByPart() As Integer
        Dim SwBitByPart As Boolean
        Dim SwBitValByPart() As Integer
    End Structure

    ''' <summary>
    ''' These are the values stored in SkipBadBlockMode. At first run, ReadAppIni picks one from the
    ''' data file type and the device name.
    ''' </summary>
    Public Enum gBadBlockMode
        Skip = 0
        Partition = 1
        Hardcopy = 2
    End Enum
    ''' <summary>
    ''' These are the values stored in DataFileType. At first run, ReadAppIni turns the per-part
    ''' bad-block and swap-bit switches off unless the type is SmtImage.
    ''' </summary>
    Public Enum gDataFileType
        Normal = 0
        Partition
        UpImage
        SmtImage
    End Enum
    ''' <summary>
    ''' Holds nine entries: four CE labels, one PART label and four empty strings. Each non-empty
    ''' entry begins with a space.
    ''' </summary>
    Public gAreaName() As String = {" CE0", " CE1", " CE2", " CE3", " PART", "", "", "", ""}
    ''' <summary>
    ''' New on an enum gives its zero value, so this starts as UpUser.
    ''' </summary>
    Public gcUser As New gUserName


    ''' <summary>
    ''' Builds the file in an 8192-slot line buffer and advances icount once per line, then trims
    ''' the buffer so only filled lines are written. Booleans are concatenated as the text True or
    ''' False, which ReadAppIni converts back. Any exception, such as an array left Nothing or an
    ''' unwritable path, is swallowed and reported as False.
    ''' </summary>
    Public Function WriteAppIni(ByVal a As AppIniStructure, ByVal fn As String) As Boolean
        Try
            Dim buf(8191) As String
            Dim ii, icount As Integer
            icount = 0

            buf(icount) = "[AppVersion]"
            icount += 1
            buf(icount) = "Version=" & a.AppVersion
            icount += 1

            buf(icount) = "[Auto]"
            icount += 1
            buf(icount) = "ProNo=" & a.ProNo
            icount += 1
            buf(icount) = "AdNo=" & a.AdNo
            icount += 1
            buf(icount) = "CheckId=" & a.CheckId
            icount += 1
            buf(icount) = "CheckBadBlock=" & a.CheckBadBlock
            icount += 1
            buf(icount) = "CheckBadBlockByOne=" & a.CheckBadBlockByOne
            icount += 1
            buf(icount) = "Blank=" & a.Blank
            icount += 1
            buf(icount) = "BlankBlocks=" & a.BlankBlocks
            icount += 1
            buf(icount) = "BlankErase=" & a.BlankErase
            icount += 1
            buf(icount) = "EraseAll=" & a.EraseAll
            icount += 1
            buf(icount) = "EraseCheckBadBlock=" & a.EraseCheckBadBlock
            icount += 1
            buf(icount) = "EraseCheckBadBlockByOne=" & a.EraseCheckBadBlockByOne
            icount += 1
            buf(icount) = "EraseBlank=" & a.EraseBlank
            icount += 1
            buf(icount) = "EraseBlankBlocks=" & a.EraseBlankBlocks
            icount += 1
            buf(icount) = "Program=" & a.Program
            icount += 1
            buf(icount) = "ProgramVerify=" & a.ProgramVerify
            icount += 1
            buf(icount) = "Verify=" & a.Verify
            icount += 1
            buf(icount) = "VerifyA=" & a.VerifyA
            icount += 1
            buf(icount) = "EraseLast=" & a.EraseLast
            icount += 1
            buf(icount) = "EraseLastCount=" & a.EraseLastCount
            icount += 1

            buf(icount) = "[Once]"
            icount += 1
            buf(icount) = "ProNoOnce=" & a.ProNoOnce
            icount += 1
            buf(icount) = "AdNoOnce=" & a.AdNoOnce
            icount += 1
            buf(icount) = "CheckIdOnce=" & a.CheckIdOnce
            icount += 1
            buf(icount) = "CheckBadBlockOnce=" & a.CheckBadBlockOnce
            icount += 1
            buf(icount) = "CheckBadBlockOnceByOne=" & a.CheckBadBlockOnceByOne
            icount += 1
            buf(icount) = "BlankOnce=" & a.BlankOnce
            icount += 1
            buf(icount) = "BlankBlocksOnce=" & a.BlankBlocksOnce
            icount += 1
            buf(icount) = "BlankEraseOnce=" & a.BlankEraseOnce
            icount += 1
            buf(icount) = "EraseCheckBadBlockOnce=" & a.EraseCheckBadBlockOnce
            icount += 1
            buf(icount) = "EraseCheckBadBlockOnceByOne=" & a.EraseCheckBadBlockOnceByOne
            icount += 1
            buf(icount) = "EraseBlankOnce=" & a.EraseBlankOnce
            icount += 1
            buf(icount) = "EraseBlankBlocksOnce=" & a.EraseBlankBlocksOnce
            icount += 1
            buf(icount) = "ProgramVerifyOnce=" & a.ProgramVerifyOnce
            icount += 1
            buf(icount) = "VerifyOnce=" & a.VerifyOnce
            icount += 1
            buf(icount) = "EraseLastOnce=" & a.EraseLastOnce
            icount += 1
            buf(icount) = "EraseLastCountOnce=" & a.EraseLastCountOnce
            icount += 1
            buf(icount) = "StopByIdOnce=" & a.StopByIdOnce
            icount += 1

            buf(icount) = "[Setting]"
            icount += 1
            buf(icount) = "StopById=" & a.StopById
            icount += 1
            buf(icount) = "StopIdm=" & a.StopIdm
            icount += 1
            buf(icount) = "StopIdv=" & a.StopIdv
            icount += 1
            buf(icount) = "StopByGoodBlocks=" & a.StopByGoodBlocks
            icount += 1
            buf(icount) = "StopByBadBlockCount=" & a.StopByBadBlockCount
            icount += 1
            buf(icount) = "StopBySwapBits=" & a.StopBySwapBits
            icount += 1
            buf(icount) = "AccessUserBlocks=" & a.AccessUserBlocks
            icount += 1
            buf(icount) = "WriteBlankBlock=" & a.WriteBlankBlock
            icount += 1
            buf(icount) = "WriteBlankPage=" & a.WriteBlankPage
            icount += 1
            buf(icount) = "SetBadBlock=" & a.SetBadBlock
            icount += 1
            buf(icount) = "SetBadBlockValue=" & a.SetBadBlockValue
            icount += 1

            buf(icount) = "[Option]"
            icount += 1
            buf(icount) = "SkipBadBlockMode=" & a.SkipBadBlockMode
            icount += 1
            buf(icount) = "SpareChipEnable=" & a.SpareChipEnable
            icount += 1
            buf(icount) = "SpareEnableSize=" & a.SpareEnableSize
            icount += 1
            buf(icount) = "SpareFileEnable=" & a.SpareFileEnable
            icount += 1
            buf(icount) = "UserBlockStart=" & a.UserBlockStart
            icount += 1
            buf(icount) = "UserBlockEnd=" & a.UserBlockEnd
            icount += 1
            buf(icount) = "GoodBlockGroups=" & a.GoodBlockGroups
            ' GoodBlockGroups sits at the current index. Each loop below advances icount before
            ' writing, so the numbered keys follow with no gap. For 32-entry arrays this gives
            ' GoodBlockStart0 through GoodBlockStart31, then GoodBlockEnd0 through GoodBlockEnd31.
            For ii = 0 To a.GoodBlockStart.Length - 1
                icount += 1
                buf(icount) = "GoodBlockStart" & ii & "=" & a.GoodBlockStart(ii)
            Next
            For ii = 0 To a.GoodBlockEnd.Length - 1
                icount += 1
                buf(icount) = "GoodBlockEnd" & ii & "=" & a.GoodBlockEnd(ii)
            Next

            icount += 1
            buf(icount) = "BadBlockMarkAddr=" & a.BadBlockMarkAddr
            icount += 1
            buf(icount) = "BadBlockMarkValue=" & a.BadBlockMarkValue
            icount += 1
            buf(icount) = "BadBlockMarkPage=" & a.BadBlockMarkPage
            icount += 1
            buf(icount) = "BadBlockMaxCound=" & a.BadBlockMaxCound
            icount += 1
            buf(icount) = "SwBit=" & a.SwBit
            icount += 1
            buf(icount) = "SwByte=" & a.SwByte

            icount += 1
            buf(icount) = "IntEccEnable=" & a.IntEccEnable
            icount += 1
            buf(icount) = "IntEccMode=" & a.IntEccMode
            icount += 1
            buf(icount) = "DataFileType=" & a.DataFileType
            icount += 1
            buf(icount) = "BadBlockMaxByPart=" & a.BadBlockMaxByPart
            For ii = 0 To a.BadBlockMaxCoundByPart.Length - 1
                icount += 1
                buf(icount) = "BadBlockMaxCoundByPart" & ii & "=" & a.BadBlockMaxCoundByPart(ii)
            Next
            icount += 1
            buf(icount) = "SwBitByPart=" & a.SwBitByPart
            For ii = 0 To a.SwBitValByPart.Length - 1
                icount += 1
                buf(icount) = "SwBitValByPart" & ii & "=" & a.SwBitValByPart(ii)
            Next

            ' icount is the index of the last line written, so the array keeps exactly icount + 1
            ' lines.
            ReDim Preserve buf(icount)
            File.WriteAllLines(fn, buf)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the value from the first line of the form key=value whose key matches, compared
    ''' case-insensitively. Lines that do not split into exactly two parts are skipped, including
    ''' section headers and any line whose value contains '='. A missing key gives "0", which
    ''' callers convert to 0 or False. A line such as "StopIdm=" returns an empty string.
    ''' </summary>
    Private Function GetS(ByVal key As String, ByVal s() As String) As String
        Dim ii As Integer
        Dim s1() As String
        For ii = 0 To s.Length - 1
            s1 = Split(s(ii), "=")
            If s1.Length = 2 Then
                If key = s1(0) Then Return s1(1)
            End If
        Next
        Return "0"
    End Function
    ''' <summary>
    ''' Each field is read with GetS and converted implicitly, and when init is set it is then
    ''' overwritten with a default. A missing file forces init. The dev record supplies defaults and
    ''' the limits used to clamp block ranges. On any exception the message is shown and False is
    ''' returned. Because a is ByRef, fields assigned before the failure keep their new values. Text
    ''' that is neither True, False nor a number in a Boolean field, or an empty value in a numeric
    ''' field, throws and ends the read.
    ''' </summary>
    Public Function ReadAppIni(ByVal init As Boolean, ByRef a As AppIniStructure, ByVal dev As UP2013Module.ModuleDLL.gDeviceStructure, ByRef opt As UP2013Module.ModuleDLL.gOptionStructure, ByVal fn As String) As Boolean
        Dim buf(0) As String
        Dim tt As String
        Dim ii As Integer
        Try
            If File.Exists(fn) Then
                buf = File.ReadAllLines(fn)
            Else
                init = True
            End If
            ' With a one-element buffer holding Nothing, Split yields a single part, so every GetS
            ' call returns "0". The init defaults below then take over, and any field without a
            ' default ends as 0 or False.
            If init Then
                ReDim buf(0)
            End If
            'add
            a.GoodBlockGroups = 32
            ' The four per-group arrays are reallocated to 32 zeroed entries on every call, before
            ' any key is read. WriteAppIni depends on these arrays existing.
            ReDim a.GoodBlockStart(31)
            ReDim a.GoodBlockEnd(31)
            ReDim a.BadBlockMaxCoundByPart(31)
            ReDim a.SwBitValByPart(31)

            a.AppVersion = GetS("Version", buf)
            If init Then a.AppVersion = 100

            a.ProNo = GetS("ProNo", buf)
            a.AdNo = GetS("AdNo", buf)
            a.CheckId = GetS("CheckId", buf)
            If init Then a.CheckId = True
            a.CheckBadBlock = GetS("CheckBadBlock", buf)
            If init Then a.CheckBadBlock = True
            a.CheckBadBlockByOne = GetS("CheckBadBlockByOne", buf)
            If init Then a.CheckBadBlockByOne = False
            a.Blank = GetS("Blank", buf)
            If init Then a.Blank = True
            a.BlankBlocks = GetS("BlankBlocks", buf)
            If init Then a.BlankBlocks = 0
            a.BlankErase = GetS("BlankErase", buf)
            If init Then a.BlankErase = False
            a.EraseAll = GetS("EraseAll", buf)
            a.EraseCheckBadBlock = GetS("EraseCheckBadBlock", buf)
            If init Then a.EraseCheckBadBlock = True
            a.EraseCheckBadBlockByOne = GetS("EraseCheckBadBlockByOne", buf)
            a.EraseBlank = GetS("EraseBlank", buf)
            a.Program = GetS("Program", buf)
            If init Then a.Program = True
            a.ProgramVerify = GetS("ProgramVerify", buf)
            If init Then a.ProgramVerify = True
            a.Verify = GetS("Verify", buf)
            If init Then a.Verify = True

            tt = GetS("VerifyA", buf)
            ' A missing key returns "0", so VerifyA is True both at first run and for files
            ' without the key. A stored False still reads as False.
            If init Or tt = "0" Then
                a.VerifyA = True
            Else
                a.VerifyA = tt
            End If

            tt = GetS("EraseLast", buf)
            ' The EraseLast keys are read but applied only when gcAppName contains "eraselast".
            ' Otherwise the four EraseLast fields keep the values a held on entry.
            If InStr(LCase(gcAppName), "eraselast", CompareMethod.Text) > 0 Then
                If init Or tt = "0" Then
                    a.EraseLast = True
                Else
                    a.EraseLast = tt
                End If
            End If


            tt = GetS("EraseLastCount", buf)
            If InStr(LCase(gcAppName), "eraselast", CompareMethod.Text) > 0 Then
                If init Or tt = "0" Then
                    a.EraseLastCount = 0
                Else
                    a.EraseLastCount = tt
                End If
            End If

            a.ProNoOnce = GetS("ProNoOnce", buf)
            a.AdNoOnce = GetS("AdNoOnce", buf)
            a.CheckIdOnce = GetS("CheckIdOnce", buf)
            If init Then a.CheckIdOnce = True
            a.CheckBadBlockOnce = GetS("CheckBadBlockOnce", buf)
            If init Then a.CheckBadBlockOnce = True
            a.CheckBadBlockOnceByOne = GetS("CheckBadBlockOnceByOne", buf)
            a.BlankOnce = GetS("BlankOnce", buf)
            a.BlankBlocksOnce = CInt(GetS("BlankBlocksOnce", buf))
            If init Then a.BlankBlocksOnce = 0
            a.BlankEraseOnce = GetS("BlankEraseOnce", buf)
            If init Then a.BlankEraseOnce = True
            a.EraseCheckBadBlockOnce = GetS("EraseCheckBadBlockOnce", buf)
            If init Then a.EraseCheckBadBlockOnce = True
            a.EraseCheckBadBlockOnceByOne = GetS("EraseCheckBadBlockOnceByOne", buf)
            a.EraseBlankOnce = GetS("EraseBlankOnce", buf)
            a.EraseBlankBlocksOnce = GetS("EraseBlankBlocksOnce", buf)
            If init Then a.EraseBlankBlocksOnce = 1
            a.ProgramVerifyOnce = GetS("ProgramVerifyOnce", buf)
            If init Then a.ProgramVerifyOnce = True
            a.VerifyOnce = GetS("VerifyOnce", buf)
            If init Then a.VerifyOnce = True

            tt = GetS("EraseLastOnce", buf)
            If InStr(LCase(gcAppName), "eraselast", CompareMethod.Text) > 0 Then
                If init Or tt = "0" Then
                    a.EraseLastOnce = True
                Else
                    a.EraseLastOnce = tt
                End If
            End If


            tt = GetS("EraseLastCountOnce", buf)
            If InStr(LCase(gcAppName), "eraselast", CompareMethod.Text) > 0 Then
                If init Or tt = "0" Then
                    a.EraseLastCountOnce = 0
                Else
                    a.EraseLastCountOnce = tt
                End If
            End If

            a.StopByIdOnce = GetS("StopByIdOnce", buf)
            a.StopById = GetS("StopById", buf)
            a.StopIdm = GetS("StopIdm", buf)
            a.StopIdv = GetS("StopIdv", buf)
            If init Then
                ' At first run, a generic device (manufacturer GENERAL, NAND or SPINAND) gets no
                ' ID stop. Any other device turns both ID stops on and takes the expected IDs from
                ' the device record.
                If UCase(dev.Manu) = "GENERAL" Or UCase(dev.Manu) = "NAND" Or UCase(dev.Manu) = "SPINAND" Then
                    a.StopByIdOnce = False
                    a.StopById = False
                Else
                    a.StopByIdOnce = True
                    a.StopById = True
                    a.StopIdm = dev.IdManuNand
                    a.StopIdv = dev.IdDevNand
                End If
            End If

            a.StopByGoodBlocks = GetS("StopByGoodBlocks", buf)
            If init Then a.StopByGoodBlocks = True
            a.StopByBadBlockCount = GetS("StopByBadBlockCount", buf)
            If init Then a.StopByBadBlockCount = True
            a.StopBySwapBits = GetS("StopBySwapBits", buf)
            a.AccessUserBlocks = GetS("AccessUserBlocks", buf)
            a.WriteBlankBlock = GetS("WriteBlankBlock", buf)
            If init Then
                If InStr(LCase(gcAppName), "eraselast", CompareMethod.Text) > 0 Then
                    a.WriteBlankBlock = True
                Else
                    a.WriteBlankBlock = False
                End If
            End If
            a.WriteBlankPage = GetS("WriteBlankPage", buf)
            a.SetBadBlock = GetS("SetBadBlock", buf)
            a.SetBadBlockValue = GetS("SetBadBlockValue", buf)
            a.SkipBadBlockMode = GetS("SkipBadBlockMode", buf)
            a.SpareChipEnable = GetS("SpareChipEnable", buf)
            ' And does not short-circuit, so dev.SizeNandSpare(0) is read even when init is False,
            ' and the device record must carry a spare-size array. When init is set and the spare
            ' size is 0, the value stays at the "0" lookup result, False.
            If init And dev.SizeNandSpare(0) > 0 Then a.SpareChipEnable = True
            a.SpareEnableSize = GetS("SpareEnableSize", buf)
            If init Then a.SpareEnableSize = 64
            a.SpareFileEnable = GetS("SpareFileEnable", buf)
            If init And dev.SizeNandSpare(0) > 0 Then a.SpareFileEnable = True
            a.UserBlockStart = GetS("UserBlockStart", buf)
            a.UserBlockEnd = GetS("UserBlockEnd", buf)
            ' UserBlockEnd defaults to the last block, and any stored value past the last block is
            ' clamped. With 1024 blocks, for example, both cases give at most 1023. UserBlockStart
            ' is not clamped.
            If init Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1
            If a.UserBlockEnd > dev.SizeNandBlockSum(0) - 1 Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1
            ' The stored group count is read but then replaced by 32, matching the array size, so
            ' the loop below always reads 32 pairs.
            a.GoodBlockGroups = GetS("GoodBlockGroups", buf)
            a.GoodBlockGroups = 32
            For ii = 0 To a.GoodBlockStart.Length - 1
                a.GoodBlockStart(ii) = 0
                a.GoodBlockEnd(ii) = 0
            Next
            Dim jj As Integer
            ' At first run only group 0 is set, to blocks 0 through 1, and every other group stays
            ' 0 to 0. Otherwise each stored end is clamped to the last block, while starts are
            ' taken as stored.
            If init Then
                a.GoodBlockStart(0) = 0
                a.GoodBlockEnd(0) = 1
            Else
                For jj = 0 To a.GoodBlockGroups - 1
                    a.GoodBlockStart(jj) = GetS("GoodBlockStart" & jj, buf)
                    a.GoodBlockEnd(jj) = GetS("GoodBlockEnd" & jj, buf)
                    If a.GoodBlockEnd(jj) > dev.SizeNandBlockSum(0) - 1 Then a.GoodBlockEnd(jj) = dev.SizeNandBlockSum(0) - 1
                Next
            End If

            a.BadBlockMarkAddr = GetS("BadBlockMarkAddr", buf)
            ' The default marker position is an offset equal to the main-area page size, just past
            ' the main area.
            If init Then a.BadBlockMarkAddr = dev.SizeNandMain(0)
            a.BadBlockMarkValue = GetS("BadBlockMarkValue", buf)
            If init Then a.BadBlockMarkValue = -1
            a.BadBlockMarkPage = GetS("BadBlockMarkPage", buf)
            If init Then a.BadBlockMarkPage = 1
            a.BadBlockMaxCound = GetS("BadBlockMaxCound", buf)
            ' This is integer division, so 1024 blocks give 20. GetInitSwbit below recomputes the
            ' value with rounding division and can differ by one: 2048 blocks give 40 here and 41
            ' there.
            If init Then a.BadBlockMaxCound = dev.SizeNandBlockSum(0) \ 50
            a.SwBit = GetS("SwBit", buf)
            a.SwByte = GetS("SwByte", buf)
            If init Then
                ' GetInitSwbit overwrites SwBit, SwByte and BadBlockMaxCound together, using the
                ' geometry and the block format. A SPINAND device without a spare area then has
                ' swap bits turned off.
                Call GetInitSwbit(dev.SizeNand(0), dev.SizeNandPage(0), dev.SizeNandBlockSum(0), dev.BlockFormat, a.SwBit, a.SwByte, a.BadBlockMaxCound)
                If UCase(dev.types) = "SPINAND" And dev.SizeNandSpare(0) = 0 Then
                    a.SwBit = 0
                End If
            End If

            a.IntEccEnable = GetS("IntEccEnable", buf)
            a.IntEccMode = GetS("IntEccMode", buf)
            If init Then
                ' Internal ECC is on by default exactly when the device reports no spare area.
                If dev.SizeNandSpare(0) = 0 Then
                    a.IntEccEnable = True
                Else
                    a.IntEccEnable = False
                End If
            End If

            a.DataFileType = GetS("DataFileType", buf)
            a.BadBlockMaxByPart = GetS("BadBlockMaxByPart", buf)
            For ii = 0 To a.BadBlockMaxCoundByPart.Length - 1
                a.BadBlockMaxCoundByPart(ii) = GetS("BadBlockMaxCoundByPart" & ii, buf)
            Next
            a.SwBitByPart = GetS("SwBitByPart", buf)

            For ii = 0 To a.SwBitValByPart.Length - 1
                a.SwBitValByPart(ii) = GetS("SwBitValByPart" & ii, buf)
            Next
            If init Then
                ' At first run every lookup returned "0", so DataFileType is Normal here and the
                ' device name decides. A name containing PART selects Partition; otherwise a name
                ' containing HARD selects Hardcopy; otherwise Skip applies. PART is tested first,
                ' so a name containing both selects Partition.
                If a.DataFileType = gDataFileType.SmtImage Or a.DataFileType = gDataFileType.Partition OrElse InStr(UCase(dev.Device), "PART") > 0 Then
                    a.SkipBadBlockMode = gBadBlockMode.Partition
                Else
                    If InStr(UCase(dev.Device), "HARD") > 0 Then
                        a.SkipBadBlockMode = gBadBlockMode.Hardcopy
                    Else
                        a.SkipBadBlockMode = gBadBlockMode.Skip
                    End If
                End If
                ' At first run this test always holds, because the type is Normal, so the per-part
                ' switches start off.
                If a.DataFileType <> gDataFileType.SmtImage Then
                    a.BadBlockMaxByPart = False
                    a.SwBitByPart = False
                End If
            End If

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each file directly inside masterPath into bufferPath, overwriting files of the same
    ''' name; subfolders are not copied. It returns False only when masterPath is missing.
    ''' Exceptions from File.Copy, such as one for a missing bufferPath, reach the caller.
    ''' </summary>
    Public Function OpenMasterPar(ByVal bufferPath As String, ByVal masterPath As String) As Boolean
        If Directory.Exists(masterPath) = False Then
            Return False
        Else
            For Each s In My.Computer.FileSystem.GetFiles(masterPath, FileIO.SearchOption.SearchTopLevelOnly)
                File.Copy(s, bufferPath & "\" & Path.GetFileName(s), True)
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Searches p and all its subfolders for files named BUFFER0.PAR and collects the name of the
    ''' folder holding each one that qualifies. A file qualifies when its first line has exactly
    ''' five comma-separated fields, the third is ScanMaster, and the fourth equals cid whenever cid
    ''' is not empty. masterName is reset first, so after a False result it holds one unset entry.
    ''' </summary>
    Public Function ScanMasterPar(ByVal p As String, ByRef masterName() As String, ByVal cid As String) As Boolean
        If Directory.Exists(p) = False Then
            Return False
        Else
            Dim ss() As String
            Dim ss1() As String
            ReDim masterName(0)
            Dim ii As Integer = 0
            For Each s In My.Computer.FileSystem.GetFiles(p, FileIO.SearchOption.SearchAllSubDirectories)
                ss = Split(s, "\")
                If UCase(Path.GetFileName(s)) = "BUFFER0.PAR" Then
                    ss1 = File.ReadAllLines(s)
                    If ss1.Length = 0 Then Continue For
                    Dim sss() As String
                    sss = Split(ss1(0), ",")
                    If sss.Length <> 5 Then
                        Continue For
                    End If
                    If sss(2) <> "ScanMaster" Then
                        Continue For
                    End If
                    If cid <> "" Then
                        If sss(3) <> cid Then
                            Continue For
                        End If
                    End If
                    ReDim Preserve masterName(ii)
                    ' Splitting the path on backslashes puts the file name last, so the element
                    ' before it is the parent folder: p\Job1\BUFFER0.PAR yields Job1.
                    masterName(ii) = ss(ss.Length - 2)
                    ii += 1
                End If
            Next
            If ii = 0 Then
                Return False
            Else
                Return True
            End If
        End If

    End Function


    ''' <summary>
    ''' Derives the default swap-bit count, sector byte size and maximum bad-block count from device
    ''' geometry, then lets the block format string override them. It always returns True;
    ''' unparsable format text throws to the caller instead.
    ''' </summary>
    Public Function GetInitSwbit(ByVal sizeNand As Long, ByVal sizePage As Long, ByVal blockSum As Long, ByVal blockFormat As String, ByRef swBit As Integer, ByRef swByte As Integer, ByRef badBlockMax As Integer) As Boolean
        ' size: /1024
        ' format:0/4+0;8/8+0,x
        Dim s1(), s2() As String

        ' Devices below this size get 1 swap bit and larger ones get 4. The same threshold selects
        ' the tiered bad-block value further down.
        If sizeNand < 276824064 Then
            swBit = 1
        Else
            swBit = 4
        End If

        ' swByte is kept at 528 when 528 divides the page size, as for a 2112-byte page. Otherwise
        ' the page is cut into 16, 8 or 4 equal parts, depending on its size, with halves as the
        ' last fallback. A 2048-byte page gives 512, a 4320-byte page 540, and a 16384-byte page
        ' 1024.
        swByte = 528

        If sizePage Mod swByte > 0 Then
            If sizePage > 8192 Then
                swByte = sizePage / 16
                If sizePage Mod swByte > 0 Then
                    swByte = sizePage / 8
                End If
                If sizePage Mod swByte > 0 Then
                    swByte = sizePage / 4
                End If
                If sizePage Mod swByte > 0 Then
                    swByte = sizePage / 2
                End If
            Else
                If sizePage > 4096 Then
                    swByte = sizePage / 8
                    If sizePage Mod swByte > 0 Then
                        swByte = sizePage / 4
                    End If
                    If sizePage Mod swByte > 0 Then
                        swByte = sizePage / 2
                    End If
                Else
                    If sizePage = 2160 Then
                        swByte = 540
                    Else
                        swByte = sizePage / 4
                        If sizePage Mod swByte > 0 Then
                            swByte = sizePage / 2
                        End If
                    End If

                End If
 
            End If
        End If

        If sizeNand < 276824064 Then
            badBlockMax = 20
        ElseIf sizeNand < 553648128 Then
            badBlockMax = 40
        Else
            badBlockMax = 82
        End If
        ' The tiered value above is replaced here. The result is blockSum / 50, rounded to the
        ' nearest integer by the conversion to Integer, so 1024 blocks give 20 and 4096 blocks
        ' give 82.
        badBlockMax = blockSum / 50

        ' A format "a/b+c" overrides all three results: "8/512+40" gives swBit 8, swByte 512 and
        ' badBlockMax 40. Without "+c" the computed maximum stays, and with no "/" nothing is
        ' overridden. Non-numeric parts throw InvalidCastException.
        If blockFormat <> "X" Then ' format 0/4+32
            ' The "X" test is case-insensitive under Option Compare Text, so a lowercase x also
            ' leaves the computed values in place.
            s1 = Split(blockFormat, "/")
            If s1.Length >= 2 Then
                swBit = s1(0)
                s2 = Split(s1(1), "+")
                swByte = s2(0)
                If s2.Length >= 2 Then badBlockMax = s2(1)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks edition marker files in the DAT folder under gcBasePath in a fixed order and returns
    ''' the edition of the first one found, or UpUser when none exists. Suffixed markers are tested
    ''' before the plain marker with the same stem, so when several are present the earlier test
    ''' wins.
    ''' </summary>
    Public Function GetOemUserName() As gUserName
        GetOemUserName = gUserName.UpUser

        If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") Then
            GetOemUserName = gUserName.ProHuabei
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") Then
            GetOemUserName = gUserName.ProEvdatro
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") Then
            GetOemUserName = gUserName.ProTeltaFen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") Then
            GetOemUserName = gUserName.ProShenzhen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_LANRALIN.DAT") Then
            GetOemUserName = gUserName.GaldetraLanralin
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") Then
            GetOemUserName = gUserName.GaldetraSz
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_UZ.DAT") Then
            GetOemUserName = gUserName.UpQuarara
        End If
    End Function

End Module
