' Stand-in for the dispatch server's client library: the connection. The server behind it is not
' rebuilt; this class does its work in-process on the data in ServerData.json.
Imports System.IO
Imports System.Text.Json
Imports ELROREX.Leitstelle.API.Objects
Imports ELROREX.Leitstelle.API.ServerCommunication.Answers

Namespace ELROREX.Leitstelle.API.ServerCommunication.Answers
    Public Class ListAnswer(Of T)
        Public Property Result As List(Of T)
    End Class
End Namespace

Namespace ELROREX.Leitstelle.API.ServerCommunication
    Public Class Connection
        Private Class ServerData
            Public Property Maps As List(Of Map)
            Public Property BusTypes As List(Of BusType)
            Public Property Busses As List(Of Bus)
            Public Property Shifts As List(Of DutyShift)
        End Class

        Private ReadOnly data As ServerData

        ''' <summary>
        ''' Raised with the changed shift after each change, on the thread that made it.
        ''' </summary>
        Public Event DSRefreshed(ds As DutyShift)

        Sub New()
            data = JsonSerializer.Deserialize(Of ServerData)(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ServerData.json")))
            For Each s In data.Shifts
                s.Map = data.Maps.First(Function(m) m.ID = s.Map.ID)
            Next
        End Sub

        Public Function getMaps() As Task(Of ListAnswer(Of Map))
            Return Answer(Function() data.Maps.ToList)
        End Function

        ''' <summary>
        ''' The map's shifts in every state.
        ''' </summary>
        Public Function getDutyShifts(map As Map) As Task(Of ListAnswer(Of DutyShift))
            Return Answer(Function() data.Shifts.FindAll(Function(s) s.Map.ID = map.ID))
        End Function

        Public Function getBusTypes() As Task(Of ListAnswer(Of BusType))
            Return Answer(Function() data.BusTypes.ToList)
        End Function

        Public Function getBusses(busType As BusType) As Task(Of ListAnswer(Of Bus))
            Return Answer(Function() data.Busses.FindAll(Function(b) b.BusTypeID = busType.ID))
        End Function

        Public Function ModifyDutyShift(shift As DutyShift, driver As String, busType As String, busNr As String, state As DutyShift.stateEnum, comment As String) As Task
            Return Change(Function()
                              Dim s = data.Shifts.First(Function(x) x.ID = shift.ID)
                              s.Driver = driver
                              s.BusName = busType
                              s.BusNr = busNr
                              s.State = state
                              s.Comment = comment
                              Return s
                          End Function)
        End Function

        ''' <summary>
        ''' The trip leaves its shift's Trips.
        ''' </summary>
        Public Function MarkDutyTripDone(trip As DutyTrip) As Task
            Return Change(Function()
                              Dim s = data.Shifts.FirstOrDefault(Function(x) x.Trips.Exists(Function(t) t.ID = trip.ID))
                              s?.Trips.RemoveAll(Function(t) t.ID = trip.ID)
                              Return s
                          End Function)
        End Function

        Private Function Answer(Of T)(read As Func(Of List(Of T))) As Task(Of ListAnswer(Of T))
            Return Task.Run(Function()
                                SyncLock data
                                    Return New ListAnswer(Of T) With {.Result = read()}
                                End SyncLock
                            End Function)
        End Function

        Private Function Change(modify As Func(Of DutyShift)) As Task
            Return Task.Run(Sub()
                                Dim s As DutyShift
                                SyncLock data
                                    s = modify()
                                End SyncLock
                                If s IsNot Nothing Then RaiseEvent DSRefreshed(s)
                            End Sub)
        End Function
    End Class
End Namespace
