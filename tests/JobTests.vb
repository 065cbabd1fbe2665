Imports System.IO
Imports UP2013DLL
Imports Xunit

''' <summary>Each ClassApp job once, on the stand-in device, as the main program starts it.</summary>
<Collection("device")>
Public Class JobTests

    <Fact>
    Public Sub CheckIdFindsBothChipsAndTheEmptySocket()
        Dim rig As New Rig(3)
        ClassDll.PutChip(0)
        ClassDll.PutChip(1)
        rig.Start()
        Dim reps() As String = rig.Run("CheckId")
        Assert.Contains(reps, Function(r) r.Contains("适配器#1: 器件ID正确, MID=9Ah, DID=B1h"))
        Assert.Contains(reps, Function(r) r.Contains("适配器#2: 器件ID正确, MID=9Ah, DID=B1h"))
        Assert.Contains(reps, Function(r) r.Contains("适配器#3: 检查器件错误(ERD03)"))
        Assert.Equal({1, 1, 0}, Rig.Results(reps, "StopProgram").Take(3).ToArray())
        Assert.Contains(reps, Function(r) r.Contains("(#1=OK, #2=OK, #3=NG)"))
    End Sub
End Class
