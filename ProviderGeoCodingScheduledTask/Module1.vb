' Runs one batch pass over tbl_GeoAddresses, asking the geocoding web service for coordinates for
' each row and writing them back. For each row it builds a one-line address from street, city,
' state and ZIP, then stores the latitude, longitude and the address actually used. SetLatLong
' drives the loop; OmitRecord filters rows by street prefix, ParseStreet trims suite and unit text
' before the lookup, and Delay pauses before each row. Lookup and update errors are printed to the
' console and the loop moves on, so one bad row does not stop the run.
Option Strict On

Imports ProviderGeoCodingScheduledTask.GeocodingService
Module Module1

    ''' <summary>
    ''' Entry point: one full pass over the table, then a completion message on the console.
    ''' </summary>
    Sub Main()
        SetLatLong()
        Console.WriteLine("Completed")
    End Sub

    Sub SetLatLong()
        Dim address As String = "" 'Temp variables
        Dim NEWgeo, lat, longi, street, city, state, zip As String
        street = ""
        NEWgeo = ""
        Dim geoData As System.Data.DataTable = New System.Data.DataTable

        'EACH RECORD IS PROCESSED HERE AND THEN UPDATED
        geoData = UtilityClass.GetSqlData("SELECT * FROM tbl_GeoAddresses")

        Dim row As DataRow
        ' All rows are read into memory by one query before any update runs, so the updates below
        ' do not change the rows being iterated.
        For Each row In geoData.Rows
            ' A new client is built for every row, so each reads its endpoint from settings again.
            Dim geo As New svcGeoSearch
            Dim addID As Integer
            ' Pauses at least half a second before every row, including rows that OmitRecord then
            ' skips.
            Delay(0.5)
            addID = CInt(row("AddressID"))
            street = row("STREET").ToString
            city = row("CITY").ToString
            state = row("STATE").ToString
            zip = row("ZIP").ToString
            Dim origzip As String = zip

            ' Omitted rows get no lookup and no update, so their stored coordinates stay as they
            ' are.
            If Not OmitRecord(street) Then
                ' Reset per row so a previous row's reply cannot be written to this row.
                NEWgeo = ""
                ' A nine-digit ZIP such as 123456789 becomes 12345-6789 for the lookup only; zip
                ' keeps the raw value because the update's WHERE clause must match the stored
                ' column.
                If origzip.Length > 5 Then origzip = origzip.Insert(5, "-")
                Try
                    If Not String.IsNullOrEmpty(street) Then
                        street = ParseStreet(street)
                        ' ParseStreet can empty the street, for example SUITE 4 becomes an empty
                        ' string; then only the city, state and ZIP lookup runs.
                        If street.Length > 0 Then
                            address = street & ", " & city & ", " & state & " " & origzip
                            ' Strips that prefix from the reply; what remains is split at its
                            ' first comma further down.
                            NEWgeo = geo.GetLatLong(address).Replace("<Point><coordinates>", "")
                            Console.WriteLine(address + " : " + NEWgeo)
                        End If
                    End If
                    ' Falls back to a city, state and ZIP lookup when the street is empty after
                    ' parsing or the street lookup returned nothing. If either call throws, the
                    ' catch below prints the error and the row keeps its current values.
                    If street.Length = 0 Or NEWgeo.Length = 0 Then
                        address = city & ", " & state & " " & origzip
                        NEWgeo = geo.GetLatLong(address).Replace("<Point><coordinates>", "")
                        Console.WriteLine(address + " : " + NEWgeo)
                    End If
                Catch Ex As Exception
                    Console.WriteLine(address + " : " + Ex.Message)
                End Try

                If NEWgeo.Contains(",") Then
                    ' The text after the prefix is split at its first comma. For example, "12.5,
                    ' -7.25" gives lat "12.5" and longi "-7.25". A reply without a comma is no
                    ' coordinates, and the row keeps its current values.
                    lat = Trim(NEWgeo.Substring(0, NEWgeo.IndexOf(",")))
                    longi = Trim(NEWgeo.Substring(NEWgeo.IndexOf(",") + 1, NEWgeo.Length - NEWgeo.IndexOf(",") - 1))
                    Try
                        ' Each update opens its own connection, and Using closes it even when the
                        ' command throws.
                        Using cnSql As New System.Data.SqlClient.SqlConnection(UtilityClass.DbConnectionString)
                            cnSql.Open()
                            ' The address stored as GeoAddressUsed is whichever lookup ran last,
                            ' street or fallback; GetDate stamps the time from the database
                            ' server.
                            Using cmdSql As New System.Data.SqlClient.SqlCommand("UPDATE tbl_GeoAddresses SET Geo_Lat=@Geo_Lat, Geo_Long=@Geo_Long, GeoAddressUsed=@GeoAddressUsed, GeoAddedDate=GetDate() WHERE AddressID=@AddressID AND ZIP=@OrigZip", cnSql)
                                With cmdSql
                                    .CommandType = CommandType.Text
                                    .Parameters.Add("Geo_Lat", SqlDbType.VarChar).Value = lat
                                    .Parameters.Add("Geo_Long", SqlDbType.VarChar).Value = longi
                                    .Parameters.Add("GeoAddressUsed", SqlDbType.VarChar).Value = address
                                    .Parameters.Add("AddressID", SqlDbType.Int).Value = addID
                                    .Parameters.Add("OrigZip", SqlDbType.VarChar).Value = zip
                                    .ExecuteNonQuery()
                                End With
                            End Using
                        End Using
                    Catch ex As Exception
                        ' An update failure is printed and the loop continues with the next row.
                        Console.Write(ex.Message)
                    End Try
                End If
            End If
            geo = Nothing
        Next
    End Sub

    ''' <summary>
    ''' The match is case sensitive and only at the start, so a street beginning with remit in lower
    ''' case, or with leading spaces, is processed normally.
    ''' </summary>
    Private Function OmitRecord(ByVal street As String) As Boolean
        If street.StartsWith("USED") Or _
            street.StartsWith("HAND DELV") Or _
            street.StartsWith("Remit") Or _
            street.StartsWith("PREV") Or _
            street.StartsWith("*USE") _
         Then Return True
        Return False
    End Function

    Private Function ParseStreet(ByVal street As String) As String
        ' Each call cuts the street at the first occurrence of its marker, in this order, so later
        ' markers only see what earlier cuts left.
        street = TruncateString(street, "SUITE")
        street = TruncateString(street, "STE ")
        street = TruncateString(street, "#")
        street = TruncateString(street, "UNIT ")
        street = TruncateString(street, "USED")
        street = RemoveStreet(street, "HAND DELV")
        street = RemoveStreet(street, "Remit")
        Return street
    End Function

    Private Function RemoveStreet(ByVal street As String, ByVal badText As String) As String
        Return street
    End Function

    ''' <summary>
    ''' Cuts the text at the first match and also drops the character before it, normally a space.
    ''' For example, 12 MAIN ST SUITE 4 finds SUITE at index 11 and keeps the first 10 characters,
    ''' 12 MAIN ST. A match at index 0 yields an empty string, and no match returns the text
    ''' unchanged.
    ''' </summary>
    Private Function TruncateString(ByVal street As String, ByVal removeText As String) As String
        If street.Contains(removeText) Then
            If street.IndexOf(removeText) = 0 Then
                street = street.Substring(0, street.IndexOf(removeText))
            Else
                street = street.Substring(0, street.IndexOf(removeText) - 1)
            End If
        End If
        Return street
    End Function

    ''' <summary>
    ''' Busy-waits by polling the clock until it passes a target of dblSecs seconds plus OneSec
    ''' seconds from now, so the thread does no other work meanwhile.
    ''' </summary>
    Private Sub Delay(ByVal dblSecs As Double)
        Const OneSec As Double = 1.1574074074074073E-05
        Dim dblWaitTil As Date
        Now.AddSeconds(OneSec)
        dblWaitTil = Now.AddSeconds(OneSec).AddSeconds(dblSecs)
        Do Until Now > dblWaitTil
        Loop
    End Sub

End Module
