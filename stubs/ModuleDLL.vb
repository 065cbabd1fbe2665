' Stand-in for UP2013Module.ModuleDLL, the shared types of the programmer's main program, which
' can't be had here. Only the members the plug-in uses, with the values its callers rely on.
Namespace UP2013Module
    Public Module ModuleDLL
        Public Enum gRes As Integer
            gError = 0
            Ok = 1
            Pass = 1
            Success = 1
            GOOD = 1
            gOk = 1
            ps = 1
            Warning = 2
            gOkTouch = 4
            gNoTouch = 5
            gTouchError = 6
            PrgGang = 7
            gNone = 8
            Open1 = 8
            gCancel = 254
        End Enum

        Public Enum gColor As Integer
            Orange = 1
            Blue = 2
            DarkRed = 3
            DARKGRAY = 4
            Red = 5
            Green = 6
            OperPass = 6
            Black = 7
        End Enum

        <Serializable()>
        Public Structure gDeviceStructure
            Public Md As Integer
            Public SizeNand() As Long
            Public SizeNandBlockSum() As Long
            Public SizeNandBlock() As Long
            Public SizeNandPage() As Long
            Public SizeNandMain() As Long
            Public SizeNandSpare() As Long
            Public BwNand() As Long
            Public Manu As String
            Public Device As String
            Public IdManuNand As String
            Public IdDevNand As String
            Public types As String
            Public BlockFormat As String
        End Structure

        <Serializable()>
        Public Structure gOptionStructure
            Public PulseNand As Integer
            Public TimeOutNand As Integer
            Public TimeEraseNand As Integer
            Public AppId As Integer
            Public StartByWaitTimes As Integer
            Public MdNc() As Integer
            Public SelectArea() As Boolean
            Public FileName() As String
            Public ChecksumValue() As String
            Public BufferPath As String
            Public LogPath As String
            Public Language As String
            Public ImageName As String
            Public ProjectName As String
            Public ChecksumAlgo As String
            Public StartByWait As Boolean
            Public StartByAuto As Boolean
            Public NoneBuffer As Boolean
            Public MassMode As Boolean
            Public CheckTouch As Boolean
            Public Beep As Boolean
        End Structure

        <Serializable()>
        Public Structure gReportStructure
            Public AppId As Integer
            Public Prog As Integer
            Public TotalTimes As Integer
            Public Md As Integer
            Public MdStart As Integer
            Public MdNc As Integer
            Public TouchOk As Integer
            Public RunByStart As Integer
            Public RunByRetry As Integer
            Public RunByVerify As Integer
            Public Rmd As Integer
            Public StartByAuto As Integer
            Public RetryByAuto As Integer
            Public VerifyByAuto As Integer
            Public Oper As String
            Public OperByUpMain As String
            Public TipAll As String
            Public Info As String
            Public Log As String
            Public ProgText As String
            Public Ts As String
            Public Res() As gRes
            Public ResAll As gRes
            Public Tip() As String
            Public Color As gColor
            Public Times As Double
            Public MassMode As Boolean
            Public CommError As Boolean
            Public StopByAuto As Boolean
        End Structure

        <Serializable()>
        Public Structure gPartStructure
            Public ParAddrFile(,) As Long
            Public ParAddrCard(,) As Long
            Public ParAddrChip(,) As Long
            Public ParSize(,) As Long
            Public ParCheckSum(,) As Long
            Public DataSize() As Long
            Public AreaCheckSum() As Long
            Public ParType As String
        End Structure
    End Module
End Namespace
