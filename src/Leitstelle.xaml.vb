' Code-behind for a WPF dispatch window. It loads a map's duty shifts and keeps one TourControl
' per active shift in an observable collection, which a live-sorted view shows. It also lists
' departures per bus stop, marks past trips done on a worker thread, and posts departure and
' arrival notifications. ShowDepartures and DelDrivesTill read shifts, which only Refresh(Boolean)
' assigns, so they depend on a prior refresh.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports ELROREX.Leitstelle.API

Public Class Leitstelle
    Public m As Objects.Map
    Private mw As MainWindow
    Public tours As New ObservableCollection(Of TourControl)
    Private cvs As New CollectionViewSource
    Private shifts As List(Of Objects.DutyShift)
    Private CV_Shifts As CollectionView
    Public Sub New(m As Objects.Map, mw As MainWindow)
        InitializeComponent()
        Me.m = m
        Me.mw = mw
        cvs.SortDescriptions.Clear()
        ' Sorts on the TourControl property named SortDescription. Live sorting is requested so
        ' the list can re-sort when that value changes, not only when items are added.
        cvs.SortDescriptions.Add(New ComponentModel.SortDescription("SortDescription", System.ComponentModel.ListSortDirection.Ascending))
        cvs.IsLiveSortingRequested = True
        cvs.Source = tours
        Dim userbind = New Binding() With {.Source = cvs}
        BindingOperations.SetBinding(IC_Users, ItemsControl.ItemsSourceProperty, userbind)

        ' The departure panel starts hidden. Only ShowDepartures makes it visible, and collapsing
        ' it hides it again.
        EXP_dep.Visibility = Visibility.Collapsed
    End Sub

    Private Sub SV_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles SV_Users.PreviewMouseWheel
        Dim sv As ScrollViewer = CType(sender, ScrollViewer)
        ' The offset moves against the wheel delta. A notch down with delta -120 raises the offset
        ' by 120. Marking the event handled keeps child controls from also scrolling.
        sv.ScrollToVerticalOffset(sv.VerticalOffset - e.Delta)
        e.Handled = True
    End Sub
    Private Sub EXP_dep_Collapsed(sender As Object, e As RoutedEventArgs) Handles EXP_dep.Collapsed
        EXP_dep.Visibility = Visibility.Collapsed
    End Sub
    Public Sub ShowDepartures(busstop As Objects.BusStop)
        Dim deps As New List(Of Objects.DutyBusStop)
        For Each s In shifts
            ' Gathers stops from every loaded shift, including deleted ones.
            deps.AddRange(s.BusStopList(busstop, False))
        Next
        ' Merges all shifts' entries into one list ordered by departure time.
        deps = deps.OrderBy(Function(x) x.AbfahrtZeit).ToList
        LV_deps.ItemsSource = deps
        EXP_dep.Header = "Abfahrten ab " & busstop.InternalName
        EXP_dep.IsExpanded = True
        EXP_dep.Visibility = Visibility.Visible
    End Sub
    Private Sub CMD_delAllInDrive_Click(sender As Object, e As RoutedEventArgs) Handles CMD_delAllInDrive.Click
        PB_loadAllInDrive.Visibility = Visibility.Visible
        CMD_delAllInDrive.IsEnabled = False
        ' Runs on a worker thread. DelDrivesTill restores the button and progress bar through the
        ' Dispatcher.
        Task.Run(Sub() DelDrivesTill(DateTime.Now))
    End Sub
    Public Sub DelDrivesTill(time As DateTime)
        For Each s In shifts.FindAll(Function(x) x.State <> Objects.DutyShift.stateEnum.Deleted)
            ' Each trip that started before time is marked done one at a time, blocking on Wait
            ' until each call finishes.
            s.Trips.FindAll(Function(x) x.StartTime < time).ForEach(Sub(x) MainWindow.Instance.conn.MarkDutyTripDone(x).Wait())
        Next
        Me.Dispatcher.Invoke(Sub()
                                 PB_loadAllInDrive.Visibility = Visibility.Collapsed
                                 ' The refresh is started without awaiting it.
                                 Refresh(False).GetAwaiter()
                                 CMD_delAllInDrive.IsEnabled = True
                             End Sub)
    End Sub

    Public Sub CheckDeparture()
        For Each t In tours
            ' Matches within 30 seconds either side. A departure at 10:00:00 matches from 09:59:31
            ' to 10:00:29. Invoke marshals the UI change, so this may run off the UI thread.
            If Math.Abs((DateTime.Now - t.nextDeparture).TotalSeconds) < 30 Then
                Me.Dispatcher.Invoke(Sub()
                                         ' The notification carries two actions. One highlights
                                         ' the tour and one triggers its departure handler.
                                         IC_notification.Items.Add(New Notification("Abfahrt" & ControlChars.NewLine & If(t.Dutyshift.BusNr <> "", "Wagen " & t.Dutyshift.BusNr & ControlChars.NewLine, "") & "Umlauf " & t.Dutyshift.Name & ControlChars.NewLine & "um " & t.nextDeparture.ToShortTimeString, Colors.Green, Sub() t.Attention(), Sub() t.CMD_departure_Click()))
                                         SV_notifications.ScrollToBottom()
                                     End Sub)
            End If
            If Math.Abs((DateTime.Now - t.nextArrival).TotalSeconds) < 30 Then
                Me.Dispatcher.Invoke(Sub()
                                         IC_notification.Items.Add(New Notification("Ankunft" & ControlChars.NewLine & If(t.Dutyshift.BusNr <> "", "Wagen " & t.Dutyshift.BusNr & ControlChars.NewLine, "") & "Umlauf " & t.Dutyshift.Name & ControlChars.NewLine & "um " & t.nextArrival.ToShortTimeString, Colors.Red, Sub() t.Attention(), Sub() t.CMD_arrival_Click()))
                                         SV_notifications.ScrollToBottom()
                                     End Sub)
            End If
        Next
    End Sub

    'Additionals
    Public Async Function Refresh(autorefresh As Boolean) As Task
        If Not autorefresh Then
            Dispatcher.Invoke(Sub() PB_loading.Visibility = Visibility.Visible)
        End If
        ' Both results come from the awaited connection calls. Bus types are fetched once here and
        ' shared by every per-shift refresh.
        shifts = (Await mw.conn.getDutyShifts(m)).Result
        Dim busses = (Await mw.conn.getBusTypes).Result
        For Each s In shifts.FindAll(Function(x) x.State <> Objects.DutyShift.stateEnum.Deleted)
            ' Async Sub calls are not awaited, so per-shift updates may still be running when the
            ' list below is rebuilt.
            Refresh(s, busses)
        Next

        LV_Tours.ItemsSource = Nothing
        ' Orders by earliest trip start. Shifts with no trips get DateTime.MaxValue and sort last.
        LV_Tours.ItemsSource = shifts.OrderBy(Function(x) If(x.Trips.Count <> 0, x.Trips.Min(Function(y) y.StartTime), DateTime.MaxValue)).ToList
        If Not autorefresh Then Dispatcher.Invoke(Sub() PB_loading.Visibility = Visibility.Collapsed)
    End Function
    Public Async Sub Refresh(shift As Objects.DutyShift, Optional busses As List(Of Objects.BusType) = Nothing)
        Dim control = tours.FirstOrDefault(Function(x) x.ID = shift.ID)
        ' Only states ordered above Deleted get a new control. Bus types are fetched only when the
        ' caller passed none.
        If shift.State > Objects.DutyShift.stateEnum.Deleted AndAlso control Is Nothing Then
            If busses Is Nothing Then busses = (Await mw.conn.getBusTypes).Result
            tours.Add(New TourControl(Me, shift, busses))
        Else
            ' A deleted shift loses its control. Any other shift that already has one gets its
            ' data refreshed.
            If shift.State = Objects.DutyShift.stateEnum.Deleted AndAlso control IsNot Nothing Then
                tours.Remove(control)
            ElseIf control IsNot Nothing Then
                control.refreshData(shift)
            End If
        End If
    End Sub

    'Eventhandlers
    Private Async Sub LV_Tours_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LV_Tours.MouseDoubleClick
        If LV_Tours.SelectedItems.Count = 1 Then
            Dim shift As Objects.DutyShift = CType(LV_Tours.SelectedItem, Objects.DutyShift)
            Dim control = tours.FirstOrDefault(Function(x) x.ID = shift.ID)
            If control Is Nothing Then
                ' A shift without a control is only modified on the server. Its control appears
                ' after a later refresh adds it.
                Await MainWindow.Instance.conn.ModifyDutyShift(shift, "", "", "", 1, "")
            Else
                'Select the existing one
                control.EXP_tour.IsExpanded = True
                control.Attention()
            End If
        End If
    End Sub
End Class
