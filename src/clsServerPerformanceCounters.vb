Imports System
Imports System.Diagnostics

''' <summary>
''' Used to track CPU and memory usage of the server
''' Uses performance counters from the operating system
''' </summary>
Public Class clsServerPerformanceCounters
    ''' <summary>
    ''' Initialise
    ''' </summary>
    ''' <param name="ProcessName">Optional name to track, uses current process if not specified</param>
    Public Sub New(Optional ProcessName As String = "")
        ' Setup runs here and never throws, so check IsActive before relying on readings.
        ForProcessName = ProcessName
        Setup()
    End Sub

    Public Property ForProcessName As String = ""

    ''' <summary>
    ''' Flags whether performance counters are set up for this process
    ''' </summary>
    ''' <returns></returns>
    Public Property IsActive As Boolean
#Region "Private Members"
    Private PerformanceCounterCPU As PerformanceCounter
    Private PerformanceCounterCPUPrivileged As PerformanceCounter
    Private PerformanceCounterRam As PerformanceCounter
    Private sngLastCPU As Single
    Private intLastRAM As Long
    Private intProcessors As Integer
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Setup the performance counters for this process
    ''' </summary>
    Private Sub Setup()
        Try
            Dim IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            ''Get the current process if not specified
            If ForProcessName.Length = 0 Then
                Dim currentProcess As Process = Process.GetCurrentProcess()
                ' Process names carry no extension and several processes may share one name. The
                ' instance named this way matches only one of them. Mono names them by process id.
                ForProcessName = If(IsMono, currentProcess.Id.ToString, currentProcess.ProcessName)
            Else
                ForProcessName = ForProcessName
            End If

            'Initialize the performance counters
            ' Mono's "% Processor Time" reads twice the user time and leaves out the system time, so
            ' there the user and privileged times are added.
            PerformanceCounterCPU = New PerformanceCounter("Process", If(IsMono, "% User Time", "% Processor Time"), ForProcessName, True)
            If IsMono Then PerformanceCounterCPUPrivileged = New PerformanceCounter("Process", "% Privileged Time", ForProcessName, True)
            ' The private working set is read in bytes (Mono has only the whole working set).
            PerformanceCounterRam = New PerformanceCounter("Process", If(IsMono, "Working Set", "Working Set - Private"), ForProcessName, True)
            intProcessors = Environment.ProcessorCount

            'Ready for use
            PerformanceCounterCPU.NextValue()
            PerformanceCounterCPUPrivileged?.NextValue()
            PerformanceCounterRam.NextValue()
            IsActive = True

        Catch
            'Could not set up performance
            IsActive = False
        End Try

    End Sub
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Refresh the last readings
    ''' </summary>
    Public Sub Refresh()
        Try
            'Get the last CPU and RAM usage
            If IsActive Then
                sngLastCPU = PerformanceCounterCPU.NextValue() + If(PerformanceCounterCPUPrivileged Is Nothing, 0, PerformanceCounterCPUPrivileged.NextValue())
                ' Example: 150 on 4 cores gives 37.5.
                sngLastCPU = Math.Round(sngLastCPU / intProcessors, 1)
                intLastRAM = PerformanceCounterRam.NextValue
            End If

        Catch

        End Try
    End Sub
    Public ReadOnly Property CPUPercentageText As String
        Get
            Try
                Return $"{sngLastCPU:0.0}%"
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property CPUPercent() As Single
        Get
            Return sngLastCPU
        End Get
    End Property
    Public ReadOnly Property MemoryUsageText As String
        Get
            Try
                Return intLastRAM.FormatFileSize
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Last memory usage, in gigabytes
    ''' </summary>
    Public ReadOnly Property MemoryGB() As Single
        Get
            Try
                ' Example: 1,610,612,736 bytes gives 1.5.
                Return Math.Round((intLastRAM / 1024 / 1024 / 1024), 4)
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Last memory usage, in bytes
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MemoryUsage As Long
        Get
            Return intLastRAM
        End Get
    End Property
#End Region
End Class
