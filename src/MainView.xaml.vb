' Hosts a tab control with one open control-center tab per chosen map. Refresh loads the maps,
' sorts them by name and puts a button for each one in the window's drop-down. Clicking a button
' opens a tab with a Leitstelle view for that map. A minute event from the window's clock and a
' duty-shift event from the connection update only the selected tab, and both handlers switch to
' the UI thread through Dispatcher.
Imports System.Windows
Imports System.Windows.Controls
Imports ELROREX.Leitstelle.API
Imports ELROREX.Leitstelle.API.ServerCommunication
Imports ELROREX.Leitstelle.API.ServerCommunication.Answers
Imports ELROREX.Leitstelle.API.Objects
Imports NLog

Partial Public Class MainView
    Private mw As MainWindow

    ''' <summary>
    ''' Minutes left until the next full refresh of the selected tab; RefreshLST counts it down and
    ''' sets it back to 5 at zero, so the full refresh runs every fifth minute.
    ''' </summary>
    Private NextCheck As Integer = 5

    Public Sub New(mw As MainWindow)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.mw = mw
        ' GetAwaiter does not wait here, so the constructor returns before the maps have loaded.
        Refresh.GetAwaiter()

        AddHandler mw.TIME.EachMinute, AddressOf RefreshLST
        AddHandler mw.conn.DSRefreshed, AddressOf DSRefreshed
    End Sub

    Private Sub DSRefreshed(ds As DutyShift)
        Dispatcher.Invoke(Sub()

                              Dim tc As Leitstelle = TC_maps.SelectedContent
                              ' Refreshes only when the selected tab shows the shift's map. A
                              ' shift with State 0 or below counts only if it is already in that
                              ' tab's tours; for example, State 2 on the same map always
                              ' refreshes.
                              Dim refr As Boolean = If(tc IsNot Nothing AndAlso tc.m.ID = ds.Map.ID, If(ds.State <= 0, tc.tours.FirstOrDefault(Function(x) x.ID = ds.ID) IsNot Nothing, True), False)

                              If refr Then
                                  tc.Refresh(ds, Nothing)
                              End If
                          End Sub)
    End Sub

    Private Sub RefreshLST()
        Dim tc As Leitstelle

        NextCheck -= 1

        ' The selected tab is read on the UI thread, and the counter logic runs on the calling
        ' thread.
        Dispatcher.Invoke(Sub()
                              tc = TC_maps.SelectedContent
                          End Sub)


        If NextCheck = 0 Then
            NextCheck = 5
            Dispatcher.Invoke(Sub()
                                  If tc IsNot Nothing Then
                                      tc.Refresh(True).GetAwaiter()
                                  End If
                              End Sub)
        End If


        ' CheckDeparture runs every minute on the UI thread, where the cards are added and removed.
        If tc IsNot Nothing Then
            Dispatcher.Invoke(Sub() tc.CheckDeparture())
        End If
    End Sub

    Dim lastSelect As Integer = -1

    Private Async Sub TC_maps_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TC_maps.SelectionChanged


        ' lastSelect starts at -1, so the first selection always refreshes and choosing the same
        ' index again does not.
        If lastSelect = TC_maps.SelectedIndex Then Return


        lastSelect = TC_maps.SelectedIndex

        Dim tc As Leitstelle = TC_maps.SelectedContent

        If tc IsNot Nothing Then
            Await tc.Refresh(False)
        End If
    End Sub

    Public Async Function Refresh() As Task
        Dim erg As ListAnswer(Of Map) = Await mw.conn.getMaps

        Dim mapList As List(Of Map) = erg.Result

        mapList = mapList.OrderBy(Function(x) x.Name).ToList

        For Each x In mapList
            Dim btn As New Button
            btn.Content = x.Name
            AddHandler btn.Click, Sub()
                                      ' While its tab is open the button stays disabled, so a map
                                      ' cannot be opened twice; the right-click close enables it
                                      ' again.
                                      btn.IsEnabled = False

                                      Dim rtab As New TabItem
                                      rtab.Header = x.Name
                                      rtab.Content = New Leitstelle(x, mw)

                                      AddHandler rtab.MouseRightButtonDown, Sub()
                                                                                If MsgBox("Leitstelle wirklich schließen?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                                                    TC_maps.Items.Remove(rtab)

                                                                                    btn.IsEnabled = True
                                                                                End If
                                                                            End Sub

                                      TC_maps.Items.Add(rtab)
                                      ' Selecting the new tab raises SelectionChanged, which runs
                                      ' its first refresh.
                                      TC_maps.SelectedIndex = TC_maps.Items.Count - 1
                                  End Sub
            mw.DDB_maps.Items.Add(btn)
        Next

        mw.DDB_maps.Visibility = System.Windows.Visibility.Visible
    End Function
End Class
