' Gathers shared helpers for INI settings, disk space, hex and bit conversion, string padding and
' keystroke filtering. The INI and disk functions pass straight through to kernel32 calls declared
' in SafeNativeMethods, while the rest are independent pure functions. Option Compare Text makes
' InStr and other text comparisons in this module case-insensitive by default.
Option Compare Text
Option Explicit On
Imports System.Text.RegularExpressions

Module ModuleCommon
    ''' <summary>
    ''' Returns the nonzero-on-success result of WritePrivateProfileStringA, widened to Long.
    ''' </summary>
    Public Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        Return SafeNativeMethods.WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function

    Public Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim ReturnValue As String = ""
        ' Pads the buffer to 2048 spaces; VBByRefStr marshalling lets the API write the value back
        ' into this string, and Len gives the API that same 2048 as its capacity.
        ReturnValue = LSet(ReturnValue, 2048)
        SafeNativeMethods.GetPrivateProfileString(Section, AppName, lpDefault, ReturnValue, Len(ReturnValue), FileName)
        ' The API ends the value with Chr(0), so everything from the first null on is cut off,
        ' leaving only the value or lpDefault.
        Return Left(ReturnValue, InStr(ReturnValue, Chr(0)) - 1)
    End Function

    ''' <summary>
    ''' Same as the other overload, but the default is an empty string.
    ''' </summary>
    Public Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal FileName As String) As String
        Dim ReturnValue As String = ""
        ReturnValue = LSet(ReturnValue, 2048)
        Dim lpDefault As String = ""
        SafeNativeMethods.GetPrivateProfileString(Section, AppName, lpDefault, ReturnValue, Len(ReturnValue), FileName)
        Return Left(ReturnValue, InStr(ReturnValue, Chr(0)) - 1)
    End Function

    Public Function GetDiskFreeSpace(ByVal RootPathName As String, ByRef BytesFreeToCalller As Long, ByRef TotalBytes As Long, ByRef TotalFreeBytes As Long) As Long
        ' The three ByRef counts are filled by GetDiskFreeSpaceExA; the return value is nonzero on
        ' success.
        GetDiskFreeSpace = SafeNativeMethods.GetDiskFreeSpaceEx(RootPathName, BytesFreeToCalller, TotalBytes, TotalFreeBytes)
    End Function

    Public Function IsVbSdk() As Boolean
        Dim SdkDir As String
        SdkDir = "E:\UP848PRO\VB\BIN"
        ' The directory is uppercased and searched with a text compare, so the match ignores case.
        If InStr(UCase(My.Application.Info.DirectoryPath), SdkDir, CompareMethod.Text) > 0 Then
            IsVbSdk = True
        Else
            IsVbSdk = False
        End If

    End Function
    ''' <summary>
    ''' Pads Hex to two digits, so 10 gives "0A" and 255 gives "FF".
    ''' </summary>
    Public Function Hex00(ByVal d As Byte) As String
        Dim str As String
        str = Hex(d)
        If Len(str) = 1 Then str = "0" & str
        Return str
    End Function
    ''' <summary>
    ''' Converts l bytes starting at index s into two hex digits each; with d = {&amp;H0A,
    ''' &amp;HFF}, s = 0 and l = 2 the result is "0AFF".
    ''' </summary>
    Public Function HexALL(ByVal d() As Byte, ByVal s As Integer, ByVal l As Integer) As String
        Dim ss As Integer
        Dim x As String
        Dim Resu As String
        ' Turns the count into the last offset, so the loop covers d(s) through d(s + l - 1).
        l -= 1
        Resu = ""
        For ss = 0 To l
            x = Hex(d(s + ss))
            If Len(x) = 1 Then x = "0" & x
            Resu &= x
        Next
        Return Resu
    End Function
    Public Function GetKeyCharHex(ByVal keychar As Char) As Char
        ' Codes 0 to 26, such as backspace (8) or Ctrl+letter keys, skip the filter and come back
        ' unchanged.
        If Asc(keychar) > 26 Then
            Dim reg As New Regex("^[A-Fa-f0-9]+$")
            If reg.IsMatch(keychar) = False Then
                ' A rejected key is returned as Chr(0).
                keychar = Chr(0)
            Else
                ' Accepted a-f letters come back uppercase, so 'b' becomes 'B'.
                keychar = UCase(keychar)
            End If
        End If
        Return keychar
    End Function
    Public Function GetKeyCharNumeral(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            ' Accepts the digits 0 to 9 only; control codes up to 26 still pass through above.
            Dim reg As New Regex("^[0-9]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        Return keychar
    End Function
    Public Function GetKeyCharNumeralCommaDashes(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            ' Accepts digits, comma and minus sign.
            Dim reg As New Regex("^[0-9,-]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        Return keychar
    End Function
    Public Function GetKeyCharPassword(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            ' \w accepts letters, digits and underscore; letters are returned uppercase.
            Dim reg As New Regex("^\w+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        Return keychar
    End Function

    ''' <summary>
    ''' Writes bytes from the last index down to the first with Hex, which adds no leading zero, so
    ''' {&amp;H05, &amp;H1A} gives "1A5".
    ''' </summary>
    Public Function BitToString(ByVal d() As Byte) As String
        Dim ss, v As Integer
        Dim str, ReStr As String

        v = d.Length - 1
        ReStr = ""
        For ss = v To 0 Step -1
            str = Hex(d(ss))
            ReStr &= str
        Next

        Return ReStr
    End Function
    Public Function StringToBytes(ByVal str As String) As Byte()
        Dim ss As Integer
        Dim l As Integer
        Dim d() As Byte

        ' Two characters make one byte, and a trailing odd character is ignored; an empty string
        ' gives l = -1 and an empty array.
        l = str.Length \ 2 - 1
        ReDim d(l)

        For ss = 0 To l
            ' "A1FF" yields {&HA1, &HFF}.
            d(ss) = CByte("&H" & Mid(str, ss * 2 + 1, 2))
        Next

        Return d
    End Function
    ''' <summary>
    ''' Returns eight 0/1 values with the least significant bit first; 6 gives {0,1,1,0,0,0,0,0}.
    ''' </summary>
    Public Function ByteToBits(ByVal Bytes As Byte) As Byte()
        Dim i, j As Integer
        Dim data(7) As Byte
        j = Bytes
        For i = 0 To 7
            ' Test data and set bit
            If (j And 1) > 0 Then  ' If bit set....
                data(i) = 1      ' ...record it
            Else
                data(i) = 0
            End If

            ' Rotate right
            j = j \ 2
        Next i
        Return data
    End Function
    ''' <summary>
    ''' Only the low eight bits of data are used, written most significant bit first, so 6 gives
    ''' "00000110".
    ''' </summary>
    Public Function ByteToBits(ByVal data As Integer) As String
        Dim i, tmp As Integer
        Dim str(7) As Byte
        tmp = data
        Dim re As String = ""
        For i = 0 To 7
            ' Test data and set bit
            If (tmp And 1) > 0 Then  ' If bit set....
                ' Filling from index 7 down puts the most significant bit at the front of the
                ' string.
                str(7 - i) = 1      ' ...record it
            Else
                str(7 - i) = 0
            End If

            ' Rotate right
            tmp = tmp \ 2
        Next i
        For i = 0 To 7
            re &= Hex(str(i))
        Next
        Return re
    End Function
    ''' <summary>
    ''' Gives the bits least significant first both in the returned array and in reStr, so 6 gives
    ''' "01100000".
    ''' </summary>
    Public Function ByteToBits(ByVal data As Integer, ByRef reStr As String) As Byte()
        Dim i, tmp As Integer
        Dim str(7) As Byte
        tmp = data
        reStr = ""
        For i = 0 To 7
            ' Test data and set bit
            If (tmp And 1) > 0 Then  ' If bit set....
                str(i) = 1      ' ...record it
            Else
                str(i) = 0
            End If
            reStr &= Hex(str(i))
            ' Rotate right
            tmp = tmp \ 2
        Next i
        Return str
    End Function
    ''' <summary>
    ''' Expands len bytes from start into len * 8 bits; bit j of byte start + i lands at index i * 8
    ''' + j, least significant bit first.
    ''' </summary>
    Public Function BytesToBits(ByVal Bytes() As Byte, ByVal start As Integer, ByVal len As Integer) As Byte()
        Dim i, j, k, tmp As Integer
        Dim data((len * 8) - 1) As Byte

        k = len - 1
        For i = 0 To k
            tmp = Bytes(start + i)
            For j = 0 To 7
                ' Test data and set bit
                If (tmp And 1) > 0 Then  ' If bit set....
                    data(i * 8 + j) = 1      ' ...record it
                Else
                    data(i * 8 + j) = 0
                End If
                ' Rotate right
                tmp = tmp \ 2
            Next j


        Next i
        Return data
    End Function
    ''' <summary>
    ''' Fills the array exactly as the other overload, then optionally reverses the whole of it.
    ''' </summary>
    Public Function BytesToBits(ByVal Bytes() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal little2big As Boolean) As Byte()
        Dim i, j, k, tmp As Integer
        Dim data((len * 8) - 1) As Byte
        k = len - 1
        For i = 0 To k

            tmp = Bytes(start + i)
            For j = 0 To 7
                ' Test data and set bit
                If (tmp And 1) > 0 Then  ' If bit set....
                    data(i * 8 + j) = 1      ' ...record it
                Else
                    data(i * 8 + j) = 0
                End If
                ' Rotate right
                tmp = tmp \ 2
            Next j
        Next i
        ' Reversal makes index 0 the most significant bit of the last byte; for one byte &H01 the
        ' array becomes {0,0,0,0,0,0,0,1}.
        If little2big Then
            Dim redata(data.Length - 1) As Byte
            k = len * 8 - 1
            For i = 0 To k
                redata(i) = data(k - i)
            Next i
            For i = 0 To k
                data(i) = redata(i)
            Next i
        End If
        Return data
    End Function
    Public Function AddPre00(ByVal str As String) As String
        Dim str1 As String = "00"
        ' Left-pads to two characters: "7" gives "07" and "12" stays unchanged; str must be at
        ' most two characters long, or the negative length makes Substring throw.
        Return str1.Substring(0, 2 - str.Length) + str
    End Function
    ''' <summary>
    ''' Builds revlen copies of pre, then keeps only as many characters as str is short of revlen;
    ''' ("7", "0", 3) gives "007".
    ''' </summary>
    Public Function AddPreString(ByVal str As String, ByVal pre As String, ByVal revlen As Integer) As String
        Dim str1 As String = ""
        For i As Integer = 0 To revlen - 1
            str1 &= pre
        Next
        ' str longer than revlen makes the length negative, and Substring throws
        ' ArgumentOutOfRangeException.
        Return str1.Substring(0, revlen - str.Length) + str
    End Function
    ''' <summary>
    ''' Mirrors AddPreString but appends the fill after str, so ("7", "0", 3) gives "700".
    ''' </summary>
    Public Function AddSufString(ByVal str As String, ByVal suf As String, ByVal revlen As Integer) As String
        Dim str1 As String = ""
        For i As Integer = 0 To revlen - 1
            str1 &= suf
        Next
        Return str + str1.Substring(0, revlen - str.Length)
    End Function

End Module

''' <summary>
''' SuppressUnmanagedCodeSecurity skips the runtime's stack walk for unmanaged-code permission on
''' each call into kernel32.
''' </summary>
<System.Security.SuppressUnmanagedCodeSecurity()> _
Friend NotInheritable Class SafeNativeMethods
    ''' <summary>
    ''' Binds the ANSI entry point by exact name; VBByRefStr marshals each string by reference so
    ''' the native side can write into it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, EntryPoint:="WritePrivateProfileStringA", ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function WritePrivateProfileString( _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpString As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' lpReturnedString receives the value and nSize caps how many characters the API may write
    ''' into it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, EntryPoint:="GetPrivateProfileStringA", ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function GetPrivateProfileString( _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpDefault As String, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String, _
    ByVal nSize As Integer, _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function
    ''' <summary>
    ''' The three ByRef Long parameters receive the 64-bit byte counts for the directory's volume.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, EntryPoint:="GetDiskFreeSpaceExA", ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function GetDiskFreeSpaceEx( _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpDirectoryName As String, _
    ByRef lpFreeBytesAvailableToCaller As Long, _
    ByRef lpTotalNumberOfBytes As Long, _
    ByRef lpTotalNumberOfFreeBytes As Long) As Integer
    End Function

    ''' <summary>
    ''' A private constructor keeps this holder of shared declarations from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
