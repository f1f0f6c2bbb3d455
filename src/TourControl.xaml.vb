' Shows one duty shift as a card and sends the dispatcher's edits for it to the server.
' refreshData copies the shift into the controls and colours the card by state. The edit handlers
' read the controls back and send them through MainWindow.Instance.conn, and the onRefresh flag
' keeps control changes made by a refresh from being sent. Picking a bus type loads that type's
' buses asynchronously before the shift's bus number is put back. Cards order themselves by
' SortDescription, and refreshData raises PropertyChanged for it so bindings see the new key.
Imports ELROREX.Leitstelle.API.Objects
Imports ELROREX.Leitstelle.API.ServerCommunication
Imports ELROREX.Leitstelle.API.ServerCommunication.Answers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Threading

Public Class TourControl : Inherits UserControl : Implements IComparable : Implements INotifyPropertyChanged

    Private par As Leitstelle
    ''' <summary>
    ''' Replaced on each refreshData call; handlers and background tasks read it when they run, so
    ''' they see the shift from the latest refresh.
    ''' </summary>
    Private ds As DutyShift
    Private bustypes As List(Of BusType)
    ''' <summary>
    ''' Buses loaded for the selected bus type; this is CMB_busnr's item source.
    ''' </summary>
    Private busses As List(Of Bus)
    Private onRefresh As Boolean = False

    ReadOnly Property ID As Integer
        Get
            Return Me.ds.ID
        End Get
    End Property

    ReadOnly Property Dutyshift As DutyShift
        Get
            Return ds
        End Get
    End Property

    ''' <summary>
    ''' Start of the first trip, or Date.MaxValue when there are no trips, so such a card compares
    ''' after any real time.
    ''' </summary>
    Public ReadOnly Property nextDeparture As Date
        Get
            If (Not IsNothing(Me.ds.Trips)) AndAlso (Me.ds.Trips.Count > 0) Then
                Return Me.ds.Trips.First.StartTime
            End If
            Return Date.MaxValue
        End Get
    End Property
    ''' <summary>
    ''' The first trip's start plus the last stop's Time, taken as minutes. For example, a start of
    ''' 08:00 and a last Time of 45 give 08:45. Returns MaxValue when the trip or stop list is
    ''' Nothing or empty.
    ''' </summary>
    Public ReadOnly Property nextArrival As Date
        Get
            If (Not IsNothing(Me.ds.Trips)) AndAlso (Me.ds.Trips.Count > 0) AndAlso ((Not IsNothing(Me.ds.Trips.First.BusStops))) AndAlso (Me.ds.Trips.First.BusStops.Count > 0) Then
                Return Me.ds.Trips.First.StartTime.AddMinutes(Me.ds.Trips.First.BusStops.Last.Time)
            End If
            Return Date.MaxValue
        End Get
    End Property

    Public Sub New(ByVal par As Leitstelle, ByVal ds As DutyShift, ByVal bustypes As List(Of BusType))
        Me.InitializeComponent()

        Me.bustypes = bustypes
        ' ItemsSource is filled before refreshData runs so the CMB_bustype.Text it assigns can
        ' select an entry, which starts the bus load.
        Me.CMB_bustype.ItemsSource = Me.bustypes

        Me.par = par
        ' The card is its own DataContext, so EXP_tour's header shows Dutyshift.Name.
        Me.DataContext = Me
        ' A new, unfrozen brush is used so Attention can animate its colour; the shared Brushes
        ' instances are frozen.
        Me.Background = New SolidColorBrush(Colors.Transparent)
        Me.refreshData(ds)
    End Sub

    ''' <summary>
    ''' If the shift has no trips, only ds changes and the controls keep their old values.
    ''' </summary>
    Public Sub refreshData(ByVal ds As DutyShift)
        ' Setting LB_state, CMB_driver and the other controls below raises the events handled by
        ' ShiftFields_Changed. This flag keeps those events from writing the refreshed
        ' values straight back to the server.
        Me.onRefresh = True
        Me.ds = ds
        With ds.Trips
            If .Count > 0 Then
                ' The list index is the numeric state, so the list's items must follow the order
                ' of states 0 to 5 used below.
                Me.LB_state.SelectedIndex = ds.State
                ' State 2 shows the first trip's line, destination and arrival. State 5 shows the
                ' shift comment. Any other state shows the line, origin and departure.
                Me.LBL_acttrip.Text = If(ds.State = 2,
                                     .First.Linie & " > " & .First.Nach & " (" & .First.Ankunft & ")",
                                     If(ds.State = 5,
                                     ds.Comment,
                                     .First.Linie & " " & .First.Von & " (" & .First.Abfahrt & ")"))
                ' State 0 shows a fixed text. Otherwise bus number and driver are shown, each with
                ' a placeholder when empty.
                Me.LBL_actdriver.Text = If(ds.State = 0,
                                       "nicht zugeteilt",
                                       If(ds.BusNr = "", "n.N.", ds.BusNr) &
                                       " - " &
                                       If(ds.Driver = "", "n.N.", ds.Driver))
                ' Number of remaining trips and the arrival of the last one.
                Me.LBL_rest.Text = .Count & " -> " & .Last.Ankunft
                Me.LBL_tourname.Text = ds.Name
                Me.CMB_driver.Text = ds.Driver
                Me.TXT_comment.Text = ds.Comment
                Me.LV_tours.ItemsSource = .ToList
                ' When BusName is Nothing, the combo keeps the previous value.
                If Not IsNothing(ds.BusName) Then Me.CMB_bustype.Text = ds.BusName

                ' Each refresh builds a new list with its own default view, so the Trip grouping
                ' is added once per list and the stops appear under a header for each trip.
                Dim stops As List(Of DutyBusStop) = ds.BusStopList()
                Me.LV_drive.ItemsSource = stops
                Dim view As CollectionView = CollectionViewSource.GetDefaultView(stops)
                Dim groupDescription = New PropertyGroupDescription("Trip")
                view.GroupDescriptions.Add(groupDescription)
                ' State 0 leaves both buttons as they were, and values outside 0 to 5 change
                ' nothing.
                Select Case ds.State
                    Case 0
                        Me.EXP_tour.BorderBrush = Brushes.Black
                        Me.EXP_tour.Background = Brushes.Black
                        Me.EXP_tour.Foreground = Brushes.White
                    Case 1
                        Me.EXP_tour.BorderBrush = Brushes.Gray
                        Me.EXP_tour.Background = Brushes.Gray
                        Me.EXP_tour.Foreground = Brushes.White
                        Me.CMD_arrival.IsEnabled = True
                        Me.CMD_departure.IsEnabled = True
                    Case 2
                        Me.EXP_tour.BorderBrush = Brushes.Lime
                        Me.EXP_tour.Background = Brushes.Lime
                        Me.EXP_tour.Foreground = Brushes.Black
                        Me.CMD_arrival.IsEnabled = True
                        Me.CMD_departure.IsEnabled = False
                    Case 3
                        Me.EXP_tour.BorderBrush = Brushes.Yellow
                        Me.EXP_tour.Background = Brushes.Yellow
                        Me.EXP_tour.Foreground = Brushes.Black
                        Me.CMD_arrival.IsEnabled = False
                        Me.CMD_departure.IsEnabled = True
                    Case 4
                        Me.EXP_tour.BorderBrush = Brushes.Orange
                        Me.EXP_tour.Background = Brushes.Orange
                        Me.EXP_tour.Foreground = Brushes.Black
                        Me.CMD_arrival.IsEnabled = False
                        Me.CMD_departure.IsEnabled = True
                    Case 5
                        Me.EXP_tour.BorderBrush = Brushes.Red
                        Me.EXP_tour.Background = Brushes.Red
                        Me.EXP_tour.Foreground = Brushes.White
                        Me.CMD_arrival.IsEnabled = False
                        Me.CMD_departure.IsEnabled = False
                End Select

            End If
        End With
        ' SortDescription depends on State and the first trip, which may both have changed.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SortDescription"))
        Me.onRefresh = False
    End Sub


    Private Sub LV_drive_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LV_drive.MouseDoubleClick
        If Me.LV_drive.SelectedItems.Count = 1 Then
            ' Items are DutyBusStop; the stop's BusStop is passed on to par.ShowDepartures.
            Me.par.ShowDepartures(CType(Me.LV_drive.SelectedItem, DutyBusStop).TripBusStop.BusStop)
        End If
    End Sub

    Private Sub CMB_driver_DropDownOpened(sender As Object, e As EventArgs) Handles CMB_driver.DropDownOpened
        ' The user list is fetched again each time the drop-down opens.
        CMB_driver.ItemsSource = MainWindow.Instance.TS.getUsers
    End Sub

    Private Sub CMD_poke_Click(sender As Object, e As RoutedEventArgs) Handles CMD_poke.Click
        ' Control values are read here on the UI thread because the task below can't touch WPF
        ' controls.
        Dim dFahrer As String = CMB_driver.Text
        Task.Run(Sub()
                     ' Sends the typed driver two messages one second apart: shift name, bus name
                     ' and number, then the first trip's line, origin, departure, destination and
                     ' arrival.
                     Dim tpList As List(Of DutyTrip) = ds.Trips
                     MainWindow.Instance.TS.PokeUser(dFahrer, "Dienst: " & ds.Name & " mit " & ds.BusName & ", Nr. " & ds.BusNr)
                     Thread.Sleep(1000)
                     MainWindow.Instance.TS.PokeUser(dFahrer, "Abfahrt: " & tpList.First.Linie & " " & tpList.First.Von & " (" & tpList.First.Abfahrt & ") > " & tpList.First.Nach & " (" & tpList.First.Ankunft & ")")
                 End Sub)
    End Sub

    Private Sub CMD_pokecomment_Click(sender As Object, e As RoutedEventArgs) Handles CMD_pokecomment.Click
        Dim dFahrer As String = CMB_driver.Text
        Dim comment As String = Me.TXT_comment.Text
        Task.Run(Sub()
                     MainWindow.Instance.TS.PokeUser(dFahrer, comment)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Now changes over time, but listeners are only told of a new value when refreshData runs.
    ''' </summary>
    Public ReadOnly Property SortDescription As Integer
        Get
            Try
                ' Sort key is State times 10000 plus the whole minutes until the first trip
                ' starts. For example, state 2 with 1 h 10 min left gives 20070. With no trips,
                ' First throws, and the key falls back to 0.
                Return ds.State * 10000 + CInt(Math.Floor((ds.Trips.First.StartTime - Now).TotalMinutes))
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lower states come first, then sooner departures. State counts 10000 minutes (about 6.9
    ''' days), so it dominates unless a trip is that far off. A departure 500 min in the past in
    ''' state 1 gives 9500, which is below any fresh state-1 card.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is TourControl Then
            Return Me.SortDescription.CompareTo(CType(obj, TourControl).SortDescription)
        Else
            ' Only other cards can be compared.
            Throw New ArgumentException("o muss vom Typ 'TourControl' sein, ist aber vom Typ '" & TypeName(obj) & "'.")
        End If
    End Function

    ''' <summary>
    ''' The selected type's buses are fetched from the server, then the shift's bus number is
    ''' selected in the new list.
    ''' </summary>
    Private Async Sub CMB_bustype_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CMB_bustype.SelectionChanged
        If IsNothing(Me.CMB_bustype.SelectedItem) Then Return
        Dim fromRefresh As Boolean = Me.onRefresh
        Dim answer As ListAnswer(Of Bus) = Await MainWindow.Instance.conn.getBusses(CType(Me.CMB_bustype.SelectedItem, BusType))
        ' A change that refreshData started is not saved back, even though refreshData is done by now.
        Me.onRefresh = fromRefresh
        Me.busses = answer.Result
        Me.CMB_busnr.ItemsSource = Me.busses
        ' ds is read after the await, so this is the bus number of the shift current when the
        ' answer arrives.
        Me.CMB_busnr.Text = ds.BusNr
        Me.onRefresh = False
    End Sub

    ''' <summary>
    ''' Any of the four edits sends all six current values, not just the changed one.
    ''' LostKeyboardFocus fires even without a change, so each focus loss sends a request.
    ''' </summary>
    Private Async Sub ShiftFields_Changed(sender As Object, e As EventArgs) Handles LB_state.SelectionChanged, CMB_driver.LostKeyboardFocus, CMB_busnr.SelectionChanged, TXT_comment.LostKeyboardFocus
        If Me.onRefresh Then Return
        Await MainWindow.Instance.conn.ModifyDutyShift(ds, Me.CMB_driver.Text, Me.CMB_bustype.Text, Me.CMB_busnr.Text, Me.LB_state.SelectedIndex, Me.TXT_comment.Text)
    End Sub

    Private Async Sub LV_tours_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LV_tours.MouseDoubleClick
        ' This acts only on a single selection and asks for confirmation first.
        If Me.LV_tours.SelectedItems.Count = 1 AndAlso MsgBox("Fahrt als erledigt markieren?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Await MainWindow.Instance.conn.MarkDutyTripDone(CType(Me.LV_tours.SelectedItem, DutyTrip))
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub CMD_departure_Click() Handles CMD_departure.Click
        ' The index change raises SelectionChanged, so ShiftFields_Changed saves state 2 unless a
        ' refresh is running.
        Me.LB_state.SelectedIndex = 2
    End Sub

    Public Async Sub CMD_arrival_Click() Handles CMD_arrival.Click
        ' Items.Item(0) is the first trip, because LV_tours is filled from ds.Trips. The question
        ' is only asked while the state is 2.
        If Me.LB_state.SelectedIndex = 2 AndAlso MsgBox("Fahrt als erledigt markieren?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Await MainWindow.Instance.conn.MarkDutyTripDone(CType(Me.LV_tours.Items.Item(0), DutyTrip))
        End If
        ' State 3 is set, and saved through ShiftFields_Changed, whatever the answer was.
        Me.LB_state.SelectedIndex = 3
    End Sub

    ''' <summary>
    ''' The background turns red over the first 200 ms and fades back to transparent by 1000 ms.
    ''' </summary>
    Public Sub Attention()
        Dim colorAnimation As System.Windows.Media.Animation.ColorAnimationUsingKeyFrames = New System.Windows.Media.Animation.ColorAnimationUsingKeyFrames()
        colorAnimation.KeyFrames.Add(New System.Windows.Media.Animation.LinearColorKeyFrame(Colors.Red, KeyTime.FromTimeSpan(TimeSpan.FromMilliseconds(200))))
        colorAnimation.KeyFrames.Add(New System.Windows.Media.Animation.LinearColorKeyFrame(Colors.Transparent, KeyTime.FromTimeSpan(TimeSpan.FromMilliseconds(1000))))
        Me.Background.BeginAnimation(SolidColorBrush.ColorProperty, colorAnimation)
    End Sub
End Class
