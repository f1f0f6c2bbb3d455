' Stand-in for the dispatch server's client library: the objects that the server hands out.
Namespace ELROREX.Leitstelle.API.Objects
    Public Class Map
        Public Property ID As Integer
        Public Property Name As String
    End Class

    Public Class DutyShift
        ''' <summary>
        ''' The states 0 to 5 are the card states; Deleted lies below them.
        ''' </summary>
        Public Enum stateEnum
            Deleted = -1
        End Enum

        Public Property ID As Integer
        Public Property Map As Map
        Public Property Name As String
        Public Property State As stateEnum
        Public Property Driver As String = ""
        Public Property BusName As String = ""
        Public Property BusNr As String = ""
        Public Property Comment As String = ""
        ''' <summary>
        ''' The trips still to drive, in order.
        ''' </summary>
        Public Property Trips As New List(Of DutyTrip)

        ''' <summary>
        ''' The arrival of the last trip, for the shift list's "Ende" column.
        ''' </summary>
        Public ReadOnly Property Ende As String
            Get
                Return If(Trips.Count > 0, Trips.Last.Ankunft, "")
            End Get
        End Property

        ''' <summary>
        ''' All stops of all trips in order, or only those at busStop. Without withArrivals each
        ''' trip's last stop, where the bus only arrives, is left out.
        ''' </summary>
        Public Function BusStopList(Optional busStop As BusStop = Nothing, Optional withArrivals As Boolean = True) As List(Of DutyBusStop)
            Dim list As New List(Of DutyBusStop)
            For Each t In Trips
                For Each s In t.BusStops.Take(If(withArrivals, t.BusStops.Count, t.BusStops.Count - 1))
                    If busStop Is Nothing OrElse s.BusStop.InternalName = busStop.InternalName Then
                        list.Add(New DutyBusStop With {.TripBusStop = s, .Trip = t, .DutyShift = Me})
                    End If
                Next
            Next
            Return list
        End Function
    End Class

    Public Class DutyTrip
        Public Property ID As Integer
        Public Property Linie As String
        ''' <summary>
        ''' The time of day of the start; every trip runs today.
        ''' </summary>
        Public Property Start As TimeSpan
        Public Property BusStops As New List(Of TripBusStop)

        Public ReadOnly Property StartTime As Date
            Get
                Return Date.Today.Add(Start)
            End Get
        End Property
        Public ReadOnly Property Von As String
            Get
                Return BusStops.First.BusStop.Name
            End Get
        End Property
        Public ReadOnly Property Nach As String
            Get
                Return BusStops.Last.BusStop.Name
            End Get
        End Property
        Public ReadOnly Property Abfahrt As String
            Get
                Return StartTime.ToString("HH:mm")
            End Get
        End Property
        Public ReadOnly Property Ankunft As String
            Get
                Return StartTime.AddMinutes(BusStops.Last.Time).ToString("HH:mm")
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Linie & " " & Von & " (" & Abfahrt & ") > " & Nach
        End Function
    End Class

    Public Class TripBusStop
        Public Property BusStop As BusStop
        ''' <summary>
        ''' Minutes after the trip's start.
        ''' </summary>
        Public Property Time As Integer
    End Class

    Public Class BusStop
        Public Property Name As String
        Public Property InternalName As String
    End Class

    ''' <summary>
    ''' One stop of a shift's trip, as a card and the departures board list it.
    ''' </summary>
    Public Class DutyBusStop
        Public Property TripBusStop As TripBusStop
        Public Property Trip As DutyTrip
        Public Property DutyShift As DutyShift

        Public ReadOnly Property BusNr As String
            Get
                Return DutyShift.BusNr
            End Get
        End Property
        Public ReadOnly Property AbfahrtZeit As Date
            Get
                Return Trip.StartTime.AddMinutes(TripBusStop.Time)
            End Get
        End Property
        Public ReadOnly Property Reality As String
            Get
                Return AbfahrtZeit.ToString("HH:mm")
            End Get
        End Property
    End Class

    Public Class BusType
        Public Property ID As Integer
        Public Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Bus
        Public Property Nr As String
        Public Property BusTypeID As Integer

        Public Overrides Function ToString() As String
            Return Nr
        End Function
    End Class
End Namespace
