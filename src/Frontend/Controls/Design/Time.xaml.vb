' Displays the current time, seconds, weekday and short date, and serves as a timed event source.
' A background thread, started when the control is initialized, loops every 500 ms: it pushes the
' time into the labels through the Dispatcher, then raises the Scroll Lock and interval events.
' These events are raised on that background thread, so handlers that touch the UI must marshal to
' it themselves.
Imports System.Threading
Imports System.Windows.Controls
Imports ELROREX.Leitstelle
Imports ELROREX.Leitstelle.API
Imports ELROREX.Leitstelle.API.Helpers

Namespace Frontend.Controls.Design
Public Class Time
    ''' <summary>
    ''' As a background thread, this endless loop does not keep the process alive at exit.
    ''' </summary>
    Private t_data As New Thread(AddressOf BGThread) With {.IsBackground = True}
    Private lastScrollLockState As Boolean = False
    Public Event EachSecond()
    Public Event Each5Seconds()
    Public Event Each30Seconds()
    Public Event EachMinute()
    Public Event ScrollLockStateChanged(newState As Boolean)
    Sub New()
        InitializeComponent()
    End Sub
    Private Sub Time_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Me.t_data.Start()
    End Sub
    Private Sub BGThread()
        While True
            Me.RefreshView()
            Me.CheckTime()
            ' With this sleep, an N-second event fires after N to about N+0.5 seconds. Each reset
            ' to Now lets that lag accumulate.
            Thread.Sleep(500)
        End While
    End Sub
    Private Sub CheckTime()
        ' The saved state starts as False, so if Scroll Lock is already on, the event fires on the
        ' first pass.
        If Not My.Computer.Keyboard.ScrollLock = lastScrollLockState Then
            RaiseEvent ScrollLockStateChanged(My.Computer.Keyboard.ScrollLock)
            lastScrollLockState = My.Computer.Keyboard.ScrollLock
        End If
        If lastSecond.AddSeconds(1) < DateTime.Now Then
            RaiseEvent EachSecond()
            lastSecond = DateTime.Now
        End If
        If last5Second.AddSeconds(5) < DateTime.Now Then
            RaiseEvent Each5Seconds()
            last5Second = DateTime.Now
        End If
        If last30Second.AddSeconds(30) < DateTime.Now Then
            RaiseEvent Each30Seconds()
            last30Second = DateTime.Now
        End If
        If lastMinute.AddSeconds(60) < DateTime.Now Then
            RaiseEvent EachMinute()
            lastMinute = DateTime.Now
        End If
    End Sub
    ''' <summary>
    ''' DateTime(0) lies far in the past, so all four interval events fire on the first pass.
    ''' </summary>
    Dim lastSecond As New DateTime(0)
    Dim last5Second As New DateTime(0)
    Dim last30Second As New DateTime(0)
    Dim lastMinute As New DateTime(0)
    Public Sub RefreshView()
        ' The time is read once before Invoke, so all four labels show the same instant.
        Dim n As DateTime = DateTime.Now
        ' Invoke blocks until the UI thread has run the update. Any exception it throws is
        ' swallowed, so the loop keeps running.
        Try
            Me.Dispatcher.Invoke(Sub()
                                     Me.LBL_time.Text = Funktionen.LeadingZero(n.Hour) & ":" & Funktionen.LeadingZero(n.Minute)
                                     Me.LBL_second.Text = Funktionen.LeadingZero(n.Second)
                                     Me.LBL_dow.Text = Funktionen.GetDayOfWeekString(n.DayOfWeek)
                                     Me.LBL_day.Text = n.ToShortDateString()
                                 End Sub)
        Catch
        End Try
    End Sub
End Class
End Namespace
