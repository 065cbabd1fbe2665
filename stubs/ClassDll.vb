' Stand-in for UP2013DLL.ClassDll, the driver library of the UP2013 multi-socket SPI NAND gang
' programmer, which can't be had here. It simulates sockets 0..7, each of which may hold an SPI
' NAND chip of the device in Dev: the chip's bytes (kept per block, allocated on first write,
' erased = FF), its ID, feature registers A0/B0/C0 and factory bad blocks. The bulk calls really
' read, program (AND), verify, blank-check and erase those bytes; Op/Ip speak the SPI byte
' protocol for reset, read ID, write enable, get/set feature and the bad-block LUT. Power, LEDs,
' beeper and touch checks have nothing to drive and just succeed (a touch reading takes 5 ms).
' The chips are one Shared store for the process (the plug-in makes its own ClassDll instances).
' UP2013DLL_SOCKETS (read once), e.g. "0:5;1": chips in socket 0 (bad block 5) and socket 1 only.
' Unset or empty: a chip without bad blocks in every socket.
Imports UP2013Module.ModuleDLL

Namespace UP2013DLL
    Public Class ClassDll
        Public Event ReportDll(ByVal rep As String)

        Private Class Chip
            Public Id As String                                ' Nothing = the device's ID
            Public Bad As New HashSet(Of Integer)              ' factory bad blocks of chip enable 0
            Public Blocks As New Dictionary(Of Long, Byte())   ' key = ce * 2^32 + block
            Public Regs(255) As Integer                        ' feature registers by address
            Public Marked As Boolean                           ' factory marks written yet

            Public Sub New()
                Regs(&HA0) = &H38
                Regs(&HB0) = &H10
            End Sub
        End Class

        Private Shared ReadOnly sLock As New Object
        Private Shared sChips(7) As Chip
        Private Shared sDev As gDeviceStructure
        Private Shared sGeometry As String = ""
        Private Shared sHasDev, sEnvRead, sCsLow As Boolean
        Private Shared sCe, sSel, sPos, sCmd, sRegAddr As Integer

        Private mDev As gDeviceStructure

        Public Property Opt As gOptionStructure
        Public Property Cancel As Boolean

        Public Property Dev As gDeviceStructure
            Get
                Return mDev
            End Get
            Set(ByVal value As gDeviceStructure)
                mDev = value
                ' A new geometry makes the old contents meaningless: the chips come back erased.
                Dim geometry As String = ""
                For Each a As Long() In {value.SizeNandBlockSum, value.SizeNandBlock, value.SizeNandPage, value.SizeNandMain, value.SizeNandSpare}
                    geometry &= String.Join(",", If(a, New Long() {})) & "/"
                Next
                SyncLock sLock
                    Ready()
                    If geometry <> sGeometry Then
                        For Each c As Chip In sChips
                            If c IsNot Nothing Then c.Blocks.Clear() : c.Marked = False
                        Next
                    End If
                    sDev = value
                    sGeometry = geometry
                    sHasDev = value.SizeNandPage IsNot Nothing AndAlso value.SizeNandPage.Length > 0
                    Ready()
                End SyncLock
            End Set
        End Property

        Public Function GetDev() As Boolean
            Return True
        End Function
        Public Function GetOpt() As Boolean
            Return True
        End Function
        Public Function GetDat() As Boolean
            Return True
        End Function
        Public Sub rc()
        End Sub

        ' ---- shared store ----

        ' Reads the socket setting on first use, and writes the factory marks of chips that have
        ' none yet once the geometry is known.
        Private Shared Sub Ready()
            If Not sEnvRead Then
                sEnvRead = True
                Dim env As String = If(Environment.GetEnvironmentVariable("UP2013DLL_SOCKETS"), "").Trim()
                For i As Integer = 0 To 7
                    If env = "" Then sChips(i) = New Chip
                Next
                For Each entry As String In env.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim parts() As String = (entry & ":").Split(":"c)
                    Dim c As New Chip
                    For Each b As String In parts(1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        c.Bad.Add(CInt(b))
                    Next
                    sChips(CInt(parts(0))) = c
                Next
            End If
            If Not sHasDev Then Return
            Dim phys, ppb, blocks, main As Integer
            Geo(0, phys, ppb, blocks, main)
            For Each c As Chip In sChips
                If c Is Nothing OrElse c.Marked Then Continue For
                c.Marked = True
                For Each b As Integer In c.Bad
                    If b < 0 OrElse b >= blocks OrElse main >= phys Then Continue For
                    Dim arr As Byte() = BlockArray(c, 0, b, phys * ppb)
                    arr(main) = 0                                   ' first page
                    arr((ppb - 1) * phys + main) = 0                ' last page
                Next
            Next
        End Sub

        Private Shared Sub Geo(ByVal ce As Integer, ByRef phys As Integer, ByRef ppb As Integer, ByRef blocks As Integer, ByRef main As Integer)
            phys = CInt(sDev.SizeNandPage(ce)) + If(sDev.SizeNandSpare(ce) > 0, 0, 64)
            ppb = CInt(sDev.SizeNandBlock(ce) \ sDev.SizeNandPage(ce))
            blocks = CInt(sDev.SizeNandBlockSum(ce))
            main = CInt(sDev.SizeNandMain(ce))
        End Sub

        Private Shared Function BlockArray(ByVal c As Chip, ByVal ce As Integer, ByVal block As Long, ByVal bytes As Integer) As Byte()
            Dim arr As Byte() = Nothing
            If Not c.Blocks.TryGetValue(Key(ce, block), arr) Then
                arr = Erased(bytes)
                c.Blocks(Key(ce, block)) = arr
            End If
            Return arr
        End Function

        Private Shared Function Key(ByVal ce As Integer, ByVal block As Long) As Long
            Return ce * &H100000000L + block
        End Function

        Private Shared Function Erased(ByVal bytes As Integer) As Byte()
            Return Enumerable.Repeat(CByte(&HFF), Math.Max(bytes, 0)).ToArray()
        End Function

        Private Shared Function IsBad(ByVal c As Chip, ByVal ce As Integer, ByVal block As Long) As Boolean
            Return ce = 0 AndAlso c.Bad.Contains(CInt(block))
        End Function

        ' Reads (write = False) or programs (write = True) size bytes at the caller's address addr,
        ' where every page takes part with its first pageSize bytes. Programming fails and changes
        ' nothing when it touches a factory bad block or runs past the chip.
        Private Shared Function Transfer(ByVal c As Chip, ByVal ce As Integer, ByVal addr As Long, ByVal buf() As Byte, ByVal size As Integer, ByVal pageSize As Integer, ByVal write As Boolean) As Boolean
            If size <= 0 Then Return True
            Dim phys, ppb, blocks, main As Integer
            Geo(ce, phys, ppb, blocks, main)
            Dim page As Long = addr \ pageSize
            Dim off As Integer = CInt(addr Mod pageSize)
            If write Then
                For b As Long = page \ ppb To ((addr + size - 1) \ pageSize) \ ppb
                    If b >= blocks OrElse IsBad(c, ce, b) Then Return False
                Next
            End If
            Dim k As Integer = 0
            Do While k < size
                Dim n As Integer = Math.Min(pageSize - off, size - k)
                Dim m As Integer = Math.Max(0, Math.Min(n, phys - off))    ' bytes the page really has
                Dim start As Integer = CInt(page Mod ppb) * phys + off
                Dim arr As Byte() = Nothing
                If write Then
                    If m > 0 Then arr = BlockArray(c, ce, page \ ppb, phys * ppb)
                    For i As Integer = 0 To m - 1
                        arr(start + i) = arr(start + i) And buf(k + i)
                    Next
                Else
                    c.Blocks.TryGetValue(Key(ce, page \ ppb), arr)
                    If arr IsNot Nothing AndAlso m > 0 Then Array.Copy(arr, start, buf, k, m) Else m = 0
                    For i As Integer = m To n - 1
                        buf(k + i) = &HFF
                    Next
                End If
                k += n
                page += 1
                off = 0
            Loop
            Return True
        End Function

        ' True when no chunk of swByte bytes (all bytes when swByte <= 0) has more than swBit
        ' bits differing between a and b (b = Nothing: compare with FF).
        Private Shared Function Within(ByVal a() As Byte, ByVal b() As Byte, ByVal size As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As Boolean
            Dim chunk As Integer = If(swByte <= 0, Math.Max(size, 1), swByte)
            Dim bits As Integer = 0
            For k As Integer = 0 To size - 1
                If k Mod chunk = 0 Then bits = 0
                Dim x As Integer = a(k) Xor If(b Is Nothing, &HFF, CInt(b(k)))
                Do While x <> 0
                    bits += 1
                    x = x And (x - 1)
                Loop
                If bits > Math.Max(swBit, 0) Then Return False
            Next
            Return True
        End Function

        Private Shared Function FromFile(ByVal fs As IO.FileStream, ByVal fileOffset As Long, ByVal size As Integer) As Byte()
            Dim buf() As Byte = Erased(size)
            If fileOffset < fs.Length Then
                fs.Seek(fileOffset, IO.SeekOrigin.Begin)
                Dim got As Integer = 0
                Do While got < buf.Length
                    Dim n As Integer = fs.Read(buf, got, buf.Length - got)
                    If n <= 0 Then Exit Do
                    got += n
                Loop
            End If
            Return buf
        End Function

        ' The chip in socket i when bit i of md is set, else Nothing.
        Private Shared Function ChipAt(ByVal i As Integer, ByVal md As Integer) As Chip
            If (md And (1 << i)) = 0 Then Return Nothing
            Return sChips(i)
        End Function

        ' ---- SPI byte interface ----

        Public Function Op(ByVal cmd As Integer, ByVal value As Integer) As gRes
            SyncLock sLock
                Ready()
                Select Case cmd
                    Case 35
                        sSel = value
                    Case 20
                        sCe = 0
                        Do While value > 1
                            value >>= 1
                            sCe += 1
                        Loop
                    Case 10
                        sCsLow = (value = 0)
                        sPos = 0
                        sCmd = -1
                    Case 23, 24
                        Clock(value And &HFF)
                End Select
            End SyncLock
            Return gRes.Ok
        End Function

        Public Function Ip(ByVal port As Integer) As Integer
            If port <> 22 Then Return 0
            SyncLock sLock
                Ready()
                Return Clock(&HFF)
            End SyncLock
        End Function

        ' One byte in and out of the selected chips; returns the lowest selected chip's output.
        ' Bytes clocked while chip select is high reach no chip.
        Private Shared Function Clock(ByVal b As Integer) As Integer
            If Not sCsLow Then Return &HFF
            If sPos = 0 Then sCmd = b
            If sPos = 1 Then sRegAddr = b
            Dim result As Integer = -1
            For i As Integer = 0 To 7
                Dim c As Chip = ChipAt(i, sSel)
                If c Is Nothing Then Continue For
                Dim o As Integer = &HFF
                Select Case sCmd
                    Case &H9F
                        If sPos >= 1 Then
                            Dim id As String = If(c.Id, sDev.IdManuNand & sDev.IdDevNand)
                            Dim j As Integer = sPos - 2            ' byte j of the ID after the dummy
                            o = 0
                            If j >= 0 AndAlso 2 * j + 2 <= id.Length Then
                                Integer.TryParse(id.Substring(2 * j, 2), Globalization.NumberStyles.HexNumber, Nothing, o)
                            End If
                        End If
                    Case &H1F
                        If sPos = 2 Then c.Regs(sRegAddr) = b
                    Case &H5, &HF
                        If sPos >= 2 Then o = c.Regs(sRegAddr)
                    Case &HA5
                        If sPos >= 2 Then o = 0
                End Select
                If result < 0 Then result = o
            Next
            sPos += 1
            Return If(result < 0, &HFF, result)
        End Function

        Public Function SetMd(ByVal md As Integer) As gRes
            Return gRes.Ok
        End Function
        Public Function SetTimeout(ByVal pulse As Integer, ByVal timeout As Integer, ByVal ms As Integer) As gRes
            Return gRes.Ok
        End Function

        ' ---- bulk NAND calls ----

        Public Function ReadNand(ByVal data() As Byte, ByVal addr As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            rmd = 0
            SyncLock sLock
                Ready()
                For i As Integer = 0 To 7
                    Dim c As Chip = ChipAt(i, md)
                    If c Is Nothing Then Continue For
                    If rmd = 0 Then Transfer(c, sCe, addr, data, size, pageSize, False)
                    rmd = rmd Or (1 << i)
                Next
            End SyncLock
            If rmd = 0 Then Array.Copy(Erased(size), data, size)
            Return gRes.Ok
        End Function

        Public Function WriteNand(ByVal data() As Byte, ByVal addr() As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            rmd = 0
            SyncLock sLock
                Ready()
                For i As Integer = 0 To 7
                    Dim c As Chip = ChipAt(i, md)
                    If c IsNot Nothing AndAlso Transfer(c, sCe, addr(i), data, size, pageSize, True) Then rmd = rmd Or (1 << i)
                Next
            End SyncLock
            Return gRes.Ok
        End Function

        Public Function WriteNand(ByVal fs As IO.FileStream, ByVal fileOffset As Long, ByVal addr() As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            Return WriteNand(FromFile(fs, fileOffset, size), addr, size, pageSize, md, rmd)
        End Function

        Public Function VerifyNand(ByVal data() As Byte, ByVal addr() As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            rmd = Compare(data, addr, size, pageSize, md, swBit, swByte)
            Return gRes.Ok
        End Function

        ' Bits of the sockets of md whose bytes at addr(i) match data (Nothing: FF) within tolerance.
        Private Shared Function Compare(ByVal data() As Byte, ByVal addr() As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As Integer
            Dim buf(Math.Max(size, 0) - 1) As Byte, pass As Integer = 0
            SyncLock sLock
                Ready()
                For i As Integer = 0 To 7
                    Dim c As Chip = ChipAt(i, md)
                    If c Is Nothing Then Continue For
                    Transfer(c, sCe, addr(i), buf, size, pageSize, False)
                    If Within(buf, data, size, swBit, swByte) Then pass = pass Or (1 << i)
                Next
            End SyncLock
            Return pass
        End Function

        Public Function VerifyNand(ByVal fs As IO.FileStream, ByVal fileOffset As Long, ByVal addr() As Long, ByVal size As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            Return VerifyNand(FromFile(fs, fileOffset, size), addr, size, pageSize, md, rmd, swBit, swByte)
        End Function

        Public Function EraseNandBlock(ByVal startBlock As Integer, ByVal count As Integer, ByVal blockSize As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByVal eraseMask() As Byte, ByVal status() As Byte) As gRes
            SyncLock sLock
                Ready()
                Dim phys, ppb, blocks, main As Integer
                Geo(sCe, phys, ppb, blocks, main)
                For j As Integer = 0 To count - 1
                    Dim blk As Integer = startBlock + j
                    Dim ok As Integer = 0
                    For i As Integer = 0 To 7
                        Dim c As Chip = ChipAt(i, md And eraseMask(j))
                        If c Is Nothing OrElse blk < 0 OrElse blk >= blocks OrElse IsBad(c, sCe, blk) Then Continue For
                        c.Blocks.Remove(Key(sCe, blk))
                        ok = ok Or (1 << i)
                    Next
                    status(j) = CByte(ok)
                Next
            End SyncLock
            Return gRes.Ok
        End Function

        Public Function BlankNand(ByVal addr() As Long, ByVal blockSize As Integer, ByVal pageSize As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            rmd = Compare(Nothing, addr, blockSize, pageSize, md, swBit, swByte)
            Return gRes.Ok
        End Function

        Public Function CheckNandBadBlock(ByVal startBlock As Integer, ByVal count As Integer, ByVal bw As Integer, ByVal blockSize As Integer, ByVal pageSize As Integer, ByVal markAddr As Integer, ByVal md As Integer, ByVal rmd() As Byte) As gRes
            SyncLock sLock
                Ready()
                Dim phys, ppb, blocks, main As Integer
                Geo(sCe, phys, ppb, blocks, main)
                Dim b(0) As Byte
                For j As Integer = 0 To count - 1
                    Dim good As Integer = 0
                    For i As Integer = 0 To 7
                        Dim c As Chip = ChipAt(i, md)
                        If c Is Nothing Then Continue For
                        Transfer(c, sCe, CLng(startBlock + j) * ppb * phys + markAddr, b, 1, phys, False)
                        If b(0) = &HFF Then good = good Or (1 << i)
                    Next
                    rmd(j) = CByte(good)
                Next
            End SyncLock
            Return gRes.Ok
        End Function

        ' ---- power, LEDs, beeper, touch: nothing to drive ----
        Public Function PowerOn(ByVal md As Integer, ByVal vpp As Boolean, ByRef result As Integer, ByVal info() As Byte) As gRes
            result = 0
            Return gRes.Ok
        End Function
        Public Function PowerOnOneByOne(ByVal md As Integer, ByVal vpp As Boolean, ByRef mdOver As Integer, ByVal over() As Byte) As gRes
            mdOver = 0
            Return gRes.Ok
        End Function
        Public Sub PowerOff()
        End Sub
        Public Function ResetHard() As gRes
            Return gRes.Ok
        End Function
        Public Sub LedOn(ByVal mdOk As Integer, ByVal mdFail As Integer, ByVal mode As Integer)
        End Sub
        Public Sub LedOff(ByVal mode As Integer)
        End Sub
        Public Sub BeepGood()
        End Sub
        Public Sub BeepError()
        End Sub
        Public Function dlOne(ByVal libNo As Integer) As gRes
            Return gRes.Ok
        End Function
        Public Function CheckForTouch(ByVal x As Integer, ByRef md As Integer) As gRes
            Return gRes.Ok
        End Function
        Public Sub CheckForUnTouch(ByVal x As Integer)
        End Sub

        Public Function CheckTouch(ByRef ts As String, ByRef touchOk As Integer, ByVal x As Object) As gRes
            ' Like the device's round trip, a touch reading takes a few milliseconds.
            Threading.Thread.Sleep(5)
            touchOk = 0
            SyncLock sLock
                Ready()
                For i As Integer = 0 To 7
                    If sChips(i) IsNot Nothing Then touchOk = touchOk Or (1 << i)
                Next
            End SyncLock
            ts = "Touch=" & Hex(touchOk)
            Return gRes.Ok
        End Function

        Public Function CheckUnTouch(ByRef tip As String, ByRef touchOk As Integer, ByVal x As Object) As gRes
            Return CheckTouch(tip, touchOk, x)
        End Function

        ' ---- for tests and the example ----

        Public Shared Sub PutChip(ByVal socket As Integer, Optional ByVal id As String = Nothing, Optional ByVal badBlocks() As Integer = Nothing)
            SyncLock sLock
                Ready()
                Dim c As New Chip With {.Id = id}
                If badBlocks IsNot Nothing Then c.Bad.UnionWith(badBlocks)
                sChips(socket) = c
                Ready()
            End SyncLock
        End Sub

        Public Shared Sub TakeChip(ByVal socket As Integer)
            SyncLock sLock
                Ready()
                sChips(socket) = Nothing
            End SyncLock
        End Sub

        ' Block `block` of chip enable 0 as laid out in the buffer file: the first SizeNandPage(0)
        ' bytes of each page. Nothing when the socket is empty.
        Public Shared Function ReadChip(ByVal socket As Integer, ByVal block As Integer) As Byte()
            SyncLock sLock
                Ready()
                If sChips(socket) Is Nothing Then Return Nothing
                Dim pageSize As Integer = CInt(sDev.SizeNandPage(0))
                Dim size As Integer = CInt(sDev.SizeNandBlock(0))
                Dim buf(size - 1) As Byte
                Transfer(sChips(socket), 0, CLng(block) * size, buf, size, pageSize, False)
                Return buf
            End SyncLock
        End Function
    End Class
End Namespace
