' Appends timestamped diagnostic lines to a log file in the current working directory, and starts
' or stops Windows services by name. LogEx and LogEvt each build the same line prefix separately,
' so a format change must be made in all five WriteAllText calls: one in LogEx and four in LogEvt.
' Each write opens the file in append mode and creates it if it is absent. The service methods
' block until the service reaches the requested state.
Imports System.ServiceProcess
Public Class dbgtool
    ''' <summary>
    ''' Writes one ERROR line; the number printed comes from the VB Err object, not from ex, so it
    ''' shows whatever Err last held.
    ''' </summary>
    Sub LogEx(LogFile As String, Feature As String, ByRef ex As Exception)
        Dim ProcessId = Process.GetCurrentProcess().Id.ToString()
        Dim HUDate = DateTime.Now.ToString("HH:mm:ss")
        Dim Filler As Char = " "
        ' For process 812 and a Feature of "Init", the line begins "[  812]", then the abbreviated
        ' weekday and month, the day, the time, the year and "(4):  ", then "Init" padded with
        ' spaces to 40 characters; a longer Feature is not cut, so the columns shift.
        My.Computer.FileSystem.WriteAllText(CurDir() & "\" & LogFile, "[" & ProcessId.PadLeft(5, Filler) & "]" & WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False, FirstDayOfWeek.Sunday).Substring(0, 3) & " " & MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False).Substring(0, 3) & " " & Day(My.Computer.Clock.LocalTime.Date.ToShortDateString()) & " " & HUDate & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  " & Feature.PadRight(40, Filler) & " - ERROR - " & Err.Number & " | " & ex.Message & vbCrLf, True)
    End Sub

    ''' <summary>
    ''' Picks one of four line forms: an empty Feature is written as "UNKNOWN" and an empty
    ''' LogMessage as "No Message", each independently of the other.
    ''' </summary>
    Sub LogEvt(LogFile As String, Feature As String, LogMessage As String)
        Dim ProcessId = Process.GetCurrentProcess().Id.ToString()
        Dim HUDate = DateTime.Now.ToString("HH:mm:ss")
        Dim Filler As Char = " "
        ' In VB string comparison Nothing equals "", so a null argument takes the same branch as
        ' an empty one.
        If LogMessage = "" And Feature = "" Then
            My.Computer.FileSystem.WriteAllText(CurDir() & "\" & LogFile, "[" & ProcessId.PadLeft(5, Filler) & "]" & WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False, FirstDayOfWeek.Sunday).Substring(0, 3) & " " & MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False).Substring(0, 3) & " " & Day(My.Computer.Clock.LocalTime.Date.ToShortDateString()) & " " & HUDate & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  " & "UNKNOWN".PadRight(40, Filler) & " - No Message" & vbCrLf, True)
        ElseIf Feature = "" Then
            My.Computer.FileSystem.WriteAllText(CurDir() & "\" & LogFile, "[" & ProcessId.PadLeft(5, Filler) & "]" & WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False, FirstDayOfWeek.Sunday).Substring(0, 3) & " " & MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False).Substring(0, 3) & " " & Day(My.Computer.Clock.LocalTime.Date.ToShortDateString()) & " " & HUDate & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  " & "UNKNOWN".PadRight(40, Filler) & " - " & LogMessage & vbCrLf, True)
        ElseIf LogMessage = "" Then
            My.Computer.FileSystem.WriteAllText(CurDir() & "\" & LogFile, "[" & ProcessId.PadLeft(5, Filler) & "]" & WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False, FirstDayOfWeek.Sunday).Substring(0, 3) & " " & MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False).Substring(0, 3) & " " & Day(My.Computer.Clock.LocalTime.Date.ToShortDateString()) & " " & HUDate & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  " & Feature.PadRight(40, Filler) & " - No Message" & vbCrLf, True)
        Else : My.Computer.FileSystem.WriteAllText(CurDir() & "\" & LogFile, "[" & ProcessId.PadLeft(5, Filler) & "]" & WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False, FirstDayOfWeek.Sunday).Substring(0, 3) & " " & MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString()), False).Substring(0, 3) & " " & Day(My.Computer.Clock.LocalTime.Date.ToShortDateString()) & " " & HUDate & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  " & Feature.PadRight(40, Filler) & " - " & LogMessage & vbCrLf, True)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the controller when done; WaitForStatus has no timeout, so the call blocks until
    ''' the service reports Running, and Start throws if the service cannot be started.
    ''' </summary>
    Sub StartSvc(SrvName As String)
        Using service As New ServiceProcess.ServiceController(SrvName)
            service.Start()
            service.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors StartSvc and blocks with no timeout until the service reports Stopped.
    ''' </summary>
    Sub StopSvc(SrvName As String)
        Using service As New ServiceProcess.ServiceController(SrvName)
            service.Stop()
            service.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
        End Using
    End Sub
End Class
