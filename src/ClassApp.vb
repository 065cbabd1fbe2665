' Exposes a flash-programming engine held in one private ClassFlash instance: the properties and
' setters here forward device, option and run flags straight into it, and its ReportFlash event is
' passed on unchanged as ReportApp. Dev and Opt must be assigned before GetAppIni, which builds
' the ini path from Opt.BufferPath and hands the result to the engine. FlashDoWork starts each job
' on a new thread and returns at once, so callers learn progress and the end of a job only from
' the reports. Option Compare Text makes the job-name Select Case in ThreadDowork
' case-insensitive, so "cancel" matches "Cancel".
Option Compare Text

Imports UP2013Module.ModuleDLL
Imports System.Threading

Public Class ClassApp
    Inherits MarshalByRefObject

    Public Event ReportApp(ByVal rep As String)

    ''' <summary>
    ''' Returning Nothing gives the remoting lease no expiry, so a proxy to this object across an
    ''' AppDomain boundary stays valid for the life of the process.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private mDev As gDeviceStructure
    ''' <summary>
    ''' The setter stores the value locally and in the engine, so the Get returns what the caller
    ''' last set, not anything the engine later changed; GetDev(True) is the way to pull the
    ''' engine's copy back.
    ''' </summary>
    Public Property Dev() As gDeviceStructure
        Set(ByVal value As gDeviceStructure)
            mDev = value
            clsFlash.Dev = mDev
        End Set
        Get
            Return mDev
        End Get
    End Property
    Private mOpt As gOptionStructure
    Public Property Opt() As gOptionStructure
        Set(ByVal value As gOptionStructure)
            mOpt = value
            clsFlash.Opt = value
        End Set
        Get
            Return mOpt
        End Get
    End Property
    ''' <summary>
    ''' Reads the options back from the engine rather than from mOpt; any exception in doing so
    ''' yields False instead of propagating.
    ''' </summary>
    Public Function GetOpt(ByRef opt As gOptionStructure) As Boolean
        Try
            opt = clsFlash.Opt
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Property Ok() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.Ok = value
        End Set
        Get
            Return clsFlash.Ok
        End Get
    End Property
    ''' <summary>
    ''' Write-only, with GetCancel as the separate reader; the same flag is also set by running the
    ''' "Cancel" job through FlashDoWork.
    ''' </summary>
    Public WriteOnly Property Cancel() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.Cancel = value
        End Set
    End Property
    Public ReadOnly Property GetCancel() As Boolean
        Get
            Return clsFlash.Cancel
        End Get
    End Property
    Public WriteOnly Property RetryStartByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryStartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryStartByAuto() As Integer
        Get
            Return clsFlash.RetryStartByAuto
        End Get
    End Property

    Public WriteOnly Property StartByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.StartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStartByAuto() As Integer
        Get
            Return clsFlash.StartByAuto
        End Get
    End Property
    Public WriteOnly Property RetryByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryByAuto() As Integer
        Get
            Return clsFlash.RetryByAuto
        End Get
    End Property

    Public WriteOnly Property VerifyByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.VerifyByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetVerifyByAuto() As Integer
        Get
            Return clsFlash.VerifyByAuto
        End Get
    End Property
    Public WriteOnly Property StopByAuto() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.StopByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStopByAuto() As Boolean
        Get
            Return clsFlash.StopByAuto
        End Get
    End Property
    Public WriteOnly Property ShowTouch() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ShowTouch = value
        End Set
    End Property

    Public WriteOnly Property ReConnect() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ReConnect = value
        End Set
    End Property
    Private WithEvents clsFlash As New ClassFlash
    Private mAppIni As AppIniStructure
    Private mAlreadyGetAppIni As Boolean = False
    ''' <summary>
    ''' Loads the ini once: the flag is set before the read, so a failed read is not retried unless
    ''' force is True. The path drops the last four characters of BufferPath, e.g. "C:\work\BUF"
    ''' gives "C:\work\INI\" &amp; gcAppName &amp; ".ini". The engine gets the settings only when
    ''' the read succeeds.
    ''' </summary>
    Public Function GetAppIni(ByVal force As Boolean) As Boolean
        If mAlreadyGetAppIni = False Or force = True Then
            mAlreadyGetAppIni = True
            Dim fi As String = Left(mOpt.BufferPath, mOpt.BufferPath.Length - 4) & "\INI\" & gcAppName & ".ini"
            Dim r As Boolean = ReadAppIni(False, mAppIni, mDev, mOpt, fi)
            If r Then clsFlash.AppIni = mAppIni
            Return r
        Else
            Return True
        End If
    End Function
    Private mAlreadyGetDat As Boolean
    ''' <summary>
    ''' Same once-only pattern as GetAppIni: later calls return True without asking the engine again
    ''' unless force is set.
    ''' </summary>
    Public Function GetDat(ByVal force As Boolean) As Boolean
        If mAlreadyGetDat = False Or force = True Then
            mAlreadyGetDat = True
            Return clsFlash.GetDat()
        Else
            Return True
        End If
    End Function
    Private mAlreadyGetDev As Boolean
    ''' <summary>
    ''' On success copies the engine's device into mDev directly, not through the Dev setter, so the
    ''' engine is not handed the value back.
    ''' </summary>
    Friend Function GetDev(ByVal force As Boolean) As Boolean
        If mAlreadyGetDev = False Or force = True Then
            mAlreadyGetDev = True
            Dim r As Boolean = clsFlash.GetDev()
            If r Then mDev = clsFlash.Dev
            Return r
        Else
            Return True
        End If
    End Function
    Private mAlreadyGetOpt As Boolean
    Friend Function GetOpt(ByVal force As Boolean) As Boolean
        If mAlreadyGetOpt = False Or force = True Then
            mAlreadyGetOpt = True
            Dim r As Boolean = clsFlash.GetOpt()
            If r Then mOpt = clsFlash.Opt
            Return r
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Runs on whatever thread the engine raises ReportFlash on, so ReportApp handlers must not
    ''' assume the caller's thread.
    ''' </summary>
    Private Sub ReportFlash(ByVal rep As String) Handles clsFlash.ReportFlash
        RaiseEvent ReportApp(rep)
    End Sub

    ''' <summary>
    ''' Always returns True; it only starts a thread, so several jobs, and a "Cancel" alongside a
    ''' running job, can run at once. The thread is a foreground thread, so the process does not
    ''' exit while a job is still running.
    ''' </summary>
    Public Function FlashDoWork(ByVal oper As String) As Boolean

        Dim trd As Thread
        trd = New Thread(AddressOf ThreadDowork)
        trd.Start(oper)
        Return True

    End Function

    Public Sub ThreadDowork(ByVal oper As Object)

        Dim job As String = oper
        ' Oper is set for every name, including "Cancel" and names that match no case below; an
        ' unknown name does nothing more.
        clsFlash.Oper = job
        Select Case job

            Case "Cancel"
                clsFlash.Cancel = True

            Case "MassProgram"
                clsFlash.MassProgram()

            Case "AutoProgram"

                clsFlash.AutoProgram()

            Case "CheckId"
                clsFlash.CheckId()

            Case "ReadFlash"
                clsFlash.ReadFlash()

            Case "EraseFlash"
                clsFlash.EraseFlash()

            Case "BlankFlash"
                clsFlash.BlankFlash()

            Case "ProgramFlash"
                clsFlash.ProgramFlash()

            Case "VerifyFlash"
                clsFlash.VerifyFlash()


        End Select

    End Sub

    Public Delegate Sub VoidDelegate(ByVal rep As String)

End Class
