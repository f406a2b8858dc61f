Imports System.Configuration
Imports System.Threading
Imports ProviderGeoCodingScheduledTask.GeocodingService
Imports Xunit

Public Class GeoSearchClientTests

    ''' <summary>
    ''' Turns the event-based call into a blocking one. The handler stores the completion arguments
    ''' and sets the event, and the caller waits up to 30000 ms, failing the assertion on timeout.
    ''' The handler is attached before the call starts, so an early completion is still caught.
    ''' </summary>
    Private Shared Function CallAsync(geo As svcGeoSearch, address As String) As GetLatLongCompletedEventArgs
        Dim completed As GetLatLongCompletedEventArgs = Nothing
        Dim signal As New ManualResetEvent(False)
        AddHandler geo.GetLatLongCompleted, Sub(sender, e)
                                                completed = e
                                                signal.Set()
                                            End Sub
        geo.GetLatLongAsync(address)
        Assert.True(signal.WaitOne(30000))
        Return completed
    End Function

    <Fact>
    Public Sub AsyncCallRaisesCompletedWithResultOrError()
        ' Mono's settings provider reads the entry assembly's config, which a test host lacks, so
        ' the endpoint is taken from the program's App.config (this assembly's config) here.
        Dim settings = CType(ConfigurationManager.GetSection("applicationSettings/ProviderGeoCodingScheduledTask.My.MySettings"), ClientSettingsSection)
        ' A missing settings section or entry leaves a Nothing reference, so this line throws
        ' before any request is sent.
        Dim configured As New svcGeoSearch With {.Url = settings.Settings.Get("ProviderGeoCodingScheduledTask_GeocodingService_svcGeoSearch").Value.ValueXml.InnerText}
        Dim reached As GetLatLongCompletedEventArgs = CallAsync(configured, "100 MAIN ST, Beverly Hills, CA 90210-1234")
        Assert.Null(reached.Error)
        ' Result carries the point markup prefix around the coordinates, so the whole string is
        ' compared exactly.
        Assert.Equal("<Point><coordinates>34.0901,-118.4065", reached.Result)

        ' Port 1 on localhost refuses the connection. The failure comes back in the completed
        ' event's Error rather than as an exception from the call.
        Dim unreachable As New svcGeoSearch With {.Url = "http://localhost:1/GeocodingService/svcGeoSearch.asmx"}
        Dim failed As GetLatLongCompletedEventArgs = CallAsync(unreachable, "Beverly Hills, CA 90210")
        Assert.NotNull(failed.Error)
        ' Once Error is set, reading Result rethrows instead of returning a value.
        Assert.ThrowsAny(Of Exception)(Function() failed.Result)
    End Sub

End Class
