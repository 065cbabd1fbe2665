' Talks to SPI NAND parts through clsDll. Each routine picks targets with Op 35 and places each
' command between Op 10 calls with 0 and then 1. It sends bytes through Op 23 (or 24) and reads
' bytes back through Ip 22. The w9Fw00r3B ID reader also stores three register bytes per site in
' mSpiReg, and SpiNandLockReg later writes two of them back to registers A0h and B0h, so the
' reader must run first for a site. SpiNandUnlock picks one of four unlock sequences from
' gcAppName, and two helpers append timestamped lines to daily log files.
Option Compare Text

Imports System.IO
Imports UP2013Module.ModuleDesign
Imports UP2013Module.ModuleDLL
Imports System.Threading

Partial Friend Class ClassFlash


#Region "Spi Function"

    ''' <summary>
    ''' SPI NAND ID
    ''' </summary>
    Private Function SpiNandReadId_w9Fr00r3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean

        clsDll.Op(10, 1)
        ' 2 ^ adno turns the site index into a one-bit mask (adno 3 gives 8); the Double result is
        ' converted implicitly for Op.
        clsDll.Op(35, 2 ^ adno)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)

        clsDll.Op(10, 1)
        Thread.Sleep(1)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H9F)
        ' The first byte after 9Fh is read and dropped, so idm takes the second byte and idv joins
        ' the third and fourth, each masked to 8 bits before hex formatting.
        clsDll.Ip(22)
        idm = Hex00(clsDll.Ip(22) And &HFF)
        idv = Hex00(clsDll.Ip(22) And &HFF)
        idv = idv + Hex00(clsDll.Ip(22) And &HFF)


        clsDll.Op(10, 1)
        clsDll.Op(23, &HFF)
        Thread.Sleep(10)

        Return True

    End Function

    ''' <summary>
    ''' Unlike the variant above, it sends 00h through Op 24 instead of dropping a read byte, then
    ''' reads three registers with 05h plus an address.
    ''' </summary>
    Private Function SpiNandReadId_w9Fw00r3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean

        clsDll.Op(10, 1)
        clsDll.Op(35, 2 ^ adno)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)

        clsDll.Op(10, 1)
        Thread.Sleep(1)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H9F)
        clsDll.Op(24, &H0)
        idm = Hex00(clsDll.Ip(22) And &HFF)
        idv = Hex00(clsDll.Ip(22) And &HFF)
        idv = idv + Hex00(clsDll.Ip(22) And &HFF)

        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(24, &HA0)
        ' Each site owns a stride of 8 slots, and only the first three are filled: A0h, B0h, C0h.
        ' Site 2 uses mSpiReg(16) to (18), so the array needs at least 8*adno+3 entries.
        mSpiReg(8 * adno) = clsDll.Ip(22) And &HFF
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(24, &HB0)
        mSpiReg(8 * adno + 1) = clsDll.Ip(22) And &HFF
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(24, &HC0)
        mSpiReg(8 * adno + 2) = clsDll.Ip(22) And &HFF

        clsDll.Op(10, 1)
        clsDll.Op(23, &HFF)
        Thread.Sleep(10)

        Return True

    End Function
    ''' <summary>
    ''' Same sequence, but no byte is dropped, so idm is the first byte after 9Fh.
    ''' </summary>
    Private Function SpiNandReadId_w9Fr3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean

        clsDll.Op(10, 1)
        clsDll.Op(35, 2 ^ adno)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)

        clsDll.Op(10, 1)
        Thread.Sleep(1)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H9F)
        idm = Hex00(clsDll.Ip(22) And &HFF)
        idv = Hex00(clsDll.Ip(22) And &HFF)
        idv = idv + Hex00(clsDll.Ip(22) And &HFF)


        clsDll.Op(10, 1)
        clsDll.Op(23, &HFF)
        Thread.Sleep(10)

        Return True

    End Function

    ''' <summary>
    ''' Lock Register
    ''' </summary>
    Private Function SpiNandLockReg() As Boolean

        Dim i As Integer
        Dim sk As Integer

        ' Only sites whose bit is set in mRep.Md are written: with mDev.Md = 4 and mRep.Md = 5
        ' (binary 101), sites 0 and 2 run and 1 and 3 are skipped.
        For i = 0 To mDev.Md - 1

            sk = 2 ^ i
            If (mRep.Md And sk) = 0 Then
                Continue For
            End If

            clsDll.Op(10, 1)
            clsDll.Op(35, sk)
            clsDll.Op(10, 0)
            clsDll.Op(23, &HFF)
            clsDll.Op(10, 1)
            Thread.Sleep(10)

            '1Fh,Bh
            clsDll.Op(10, 0)
            ' Each write is 06h in its own Op 10 bracket, then 1Fh, an address byte and a data
            ' byte. A0h gets mSpiReg(8*i) and B0h gets mSpiReg(8*i+1), the values saved by
            ' SpiNandReadId_w9Fw00r3B.
            clsDll.Op(23, &H6)
            clsDll.Op(10, 1)
            clsDll.Op(10, 0)
            clsDll.Op(23, &H1F)
            clsDll.Op(23, &HA0)
            clsDll.Op(23, mSpiReg(8 * i))
            clsDll.Op(10, 1)
            Thread.Sleep(20)

            '1Fh,Bh
            clsDll.Op(10, 0)
            clsDll.Op(23, &H6)
            clsDll.Op(10, 1)
            clsDll.Op(10, 0)
            clsDll.Op(23, &H1F)
            clsDll.Op(23, &HB0)
            clsDll.Op(23, mSpiReg(8 * i + 1))
            clsDll.Op(10, 1)

        Next

        Return True

    End Function

    Private Function SpiNandUnlock(ByVal smd As Integer, ByVal eccEnable As Boolean) As Boolean
        Dim bOk As Boolean = False
        ' Checked in order, so a name containing SPINAND_ECC90 wins over the others, and any name
        ' matching none of the three gets the ECCB019 sequence. Option Compare Text already makes
        ' InStr case-insensitive.
        If InStr(UCase(gcAppName), "SPINAND_ECC90") > 0 Then
            bOk = SpiNandUnlock_ECC9010(smd, eccEnable)
        ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB001") > 0 Then
            bOk = SpiNandUnlock_ECCB001(smd, eccEnable)
        ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB008") > 0 Then
            bOk = SpiNandUnlock_ECCB008(smd, eccEnable)
        Else
            bOk = SpiNandUnlock_ECCB019(smd, eccEnable)
        End If
        Return bOk
    End Function
    ''' <summary>
    ''' Writes 00h to A0h, waits 20 ms, then writes B0h with a value chosen by eccEn.
    ''' </summary>
    Private Function SpiNandUnlock_ECCB019(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.Op(10, 1)
        clsDll.Op(35, smd)
        clsDll.Op(10, 0)
        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        '1Fh,Bh
        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HA0)
        clsDll.Op(23, &H0)
        clsDll.Op(10, 1)
        Thread.Sleep(20)

        '1Fh,Bh
        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        ' The two values differ only in bit 10h: 19h with ECC, 09h without.
        If eccEn Then
            clsDll.Op(23, &H19)
        Else
            clsDll.Op(23, &H9)
        End If
        clsDll.Op(10, 1)
        Return True
    End Function

    Private Function SpiNandUnlock_ECCB008(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.Op(10, 1)
        clsDll.Op(35, smd)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HA0)
        clsDll.Op(23, &H0)
        clsDll.Op(10, 1)
        Thread.Sleep(20)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        ' Same pattern with base 08h: 18h with ECC, 08h without.
        If eccEn Then
            clsDll.Op(23, &H18)
        Else
            clsDll.Op(23, &H8)
        End If

        clsDll.Op(10, 1)
        Return True
    End Function

    ''' <summary>
    ''' eccEn is not read here; B0h always receives 01h.
    ''' </summary>
    Private Function SpiNandUnlock_ECCB001(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean

        clsDll.Op(10, 1)
        clsDll.Op(35, smd)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HA0)
        clsDll.Op(23, &H0)
        clsDll.Op(10, 1)
        Thread.Sleep(20)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        clsDll.Op(23, &H1)
        clsDll.Op(10, 1)

        Return True
    End Function

    ''' <summary>
    ''' Targets come from mRep.Md, not smd. After A0h = 00h and B0h = 01h, a third write sets
    ''' register 90h to 10h with ECC or 00h without.
    ''' </summary>
    Private Function SpiNandUnlock_ECC9010(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean

        clsDll.Op(10, 1)
        clsDll.Op(35, mRep.Md)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HA0)
        clsDll.Op(23, &H0)
        clsDll.Op(10, 1)
        Thread.Sleep(20)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        clsDll.Op(23, &H1)
        clsDll.Op(10, 1)
        Thread.Sleep(20)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &H90)

        If eccEn Then
            clsDll.Op(23, &H10)
        Else
            clsDll.Op(23, &H0)
        End If
        clsDll.Op(10, 1)

        Return True
    End Function
    ''' <summary>
    ''' SPI Set 1P
    ''' </summary>
    Private Function SpiSet1P() As Boolean

        ' Any device type other than SPINAND, in any letter case, returns True without touching
        ' the bus.
        If UCase(mDev.types) <> "SPINAND" Then
            'Common
            Return True
        End If

        ' Unlike the overload below, Op 35 is not called, so the write goes to whatever the last
        ' Op 35 call selected. B0h is set to 00h, then FFh is sent after the bracket closes.
        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        clsDll.Op(23, &H0)
        clsDll.Op(10, 1)
        clsDll.Op(23, &HFF)

        Thread.Sleep(10)
        Return True

    End Function
    Private Function SpiSet1P(ByVal dat As Byte) As Boolean

        If UCase(mDev.types) <> "SPINAND" Then
            'Common
            Return True
        End If

        ' Selects every target in mRep.Md, then writes dat to B0h after a 06h command.
        clsDll.Op(10, 1)
        clsDll.Op(35, mRep.Md)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H1F)
        clsDll.Op(23, &HB0)
        clsDll.Op(23, dat)
        clsDll.Op(10, 1)
        Thread.Sleep(20)
        Return True

    End Function

    ''' <summary>
    ''' SPI Read Bbm LUT
    ''' </summary>
    Private Function SpiReadBbmLut(ByVal adno As Integer, ByRef datLba() As Byte, ByRef datPba() As Byte) As Boolean

        clsDll.Op(10, 1)
        clsDll.Op(35, 2 ^ adno)
        clsDll.Op(10, 0)

        'Reset
        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)

        clsDll.Op(10, 0)
        ' Sends A5h and 00h, then reads the table as interleaved byte pairs without closing the
        ' bracket until all are read.
        clsDll.Op(23, &HA5)
        clsDll.Op(23, &H0)

        ' Entry count comes from datLba.Length: 20 entries give 40 reads. datPba must be at least
        ' as long as datLba.
        For i As Integer = 0 To datLba.Length - 1
            datLba(i) = clsDll.Ip(22) And &HFF
            datPba(i) = clsDll.Ip(22) And &HFF
        Next


        clsDll.Op(10, 1)

        Return True

    End Function

    ''' <summary>
    ''' SPI Read Register singel cs
    ''' </summary>
    Private Function SpiReadRegister(ByVal adNo As Integer, ByRef srd() As Byte) As Boolean

        ' srd needs at least three elements. They receive A0h, B0h and C0h, each read with 05h
        ' plus the address in its own bracket.
        clsDll.Op(10, 1)
        clsDll.Op(35, 2 ^ adNo)
        clsDll.Op(10, 0)

        clsDll.Op(23, &HFF)
        clsDll.Op(10, 1)
        Thread.Sleep(10)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H6)
        clsDll.Op(10, 1)
        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(23, &HA0)
        srd(0) = clsDll.Ip(22) And &HFF
        clsDll.Op(10, 1)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(23, &HB0)
        srd(1) = clsDll.Ip(22) And &HFF
        clsDll.Op(10, 1)

        clsDll.Op(10, 0)
        clsDll.Op(23, &H5)
        clsDll.Op(23, &HC0)
        srd(2) = clsDll.Ip(22) And &HFF
        clsDll.Op(10, 1)

        Return True

    End Function


#End Region


#Region "LogFile"
    Private Sub SaveLogSite(ByVal no As Integer, ByVal logtext As String)

        Dim log As String
        Dim ft As String
        ' Date parts are not zero-padded, so one-digit months and days appear as one digit. A new
        ' file starts each day.
        Dim st As String = System.DateTime.Now.Year.ToString + "-" + System.DateTime.Now.Month.ToString + "-" + System.DateTime.Now.Day.ToString

        ft = mOpt.LogPath
        ' Adds a trailing backslash so the file name joins correctly, and creates the folder on
        ' first use.
        If Right(ft, 1) <> "\" Then ft = ft & "\"
        If Not Directory.Exists(ft) Then
            Directory.CreateDirectory(ft)
        End If
        ' Site numbers are shown 1-based: no = 0 writes to "Site1".
        log = ft & "Up848ProLog Site" & (no + 1).ToString + " " + st + ".log"
        ' Appends one line per call, prefixed with the current time in the local culture's format.
        My.Computer.FileSystem.WriteAllText(log, System.DateTime.Now.ToString + ", " + logtext + vbCrLf, True)

    End Sub
    Private Sub SaveLogNormal(ByVal logtext As String)

        Dim log As String
        Dim ft As String
        Dim st As String = System.DateTime.Now.Year.ToString + "-" + System.DateTime.Now.Month.ToString + "-" + System.DateTime.Now.Day.ToString

        ft = mOpt.LogPath
        If Right(ft, 1) <> "\" Then ft = ft & "\"
        If Not Directory.Exists(ft) Then
            Directory.CreateDirectory(ft)
        End If
        ' Same daily naming and append as the site log, without a site number.
        log = ft & "Up848ProLog Normal " + st + ".log"
        My.Computer.FileSystem.WriteAllText(log, System.DateTime.Now.ToString + ", " + logtext + vbCrLf, True)

    End Sub
#End Region

    ''' <summary>
    ''' Signature for handlers that receive a report message as text.
    ''' </summary>
    Public Delegate Sub ReportFlashEventHandler(ByVal rep As String)

End Class
