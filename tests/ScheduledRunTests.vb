Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports Xunit

Public Class ScheduledRunTests

    ''' <summary>
    ''' Deletes before inserting, so reruns start from the same state. Only the five address columns
    ''' are written, leaving the geocode columns unset.
    ''' </summary>
    Private Shared Sub PutRow(cn As SqlConnection, id As Integer, street As String, city As String, state As String, zip As String)
        Using cmd As New SqlCommand("DELETE FROM tbl_GeoAddresses WHERE AddressID=@id", cn)
            cmd.Parameters.Add("id", SqlDbType.Int).Value = id
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New SqlCommand("INSERT INTO tbl_GeoAddresses (AddressID, STREET, CITY, STATE, ZIP) VALUES (@id, @street, @city, @state, @zip)", cn)
            cmd.Parameters.Add("id", SqlDbType.Int).Value = id
            cmd.Parameters.Add("street", SqlDbType.VarChar).Value = street
            cmd.Parameters.Add("city", SqlDbType.VarChar).Value = city
            cmd.Parameters.Add("state", SqlDbType.VarChar).Value = state
            cmd.Parameters.Add("zip", SqlDbType.VarChar).Value = zip
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub RunGeocodesEachRowAndSkipsPlaceholders()
        Using cn As New SqlConnection(UtilityClass.DbConnectionString)
            cn.Open()
            ' Each ID covers one case. 9001 has a suite suffix, 9002 has a nine-digit ZIP and a
            ' STE suffix, 9003 has a placeholder street, 9004 has a street of only "#12", 9005 is
            ' an address the service returns nothing for, and 9006 has an empty ZIP.
            PutRow(cn, 9001, "100 MAIN ST SUITE 5", "Beverly Hills", "CA", "90210")
            PutRow(cn, 9002, "200 WESTERN AVE STE 2", "Springfield", "IL", "627011234")
            PutRow(cn, 9003, "USED 3 TIMES", "Beverly Hills", "CA", "90210")
            PutRow(cn, 9004, "#12", "Beverly Hills", "CA", "90210")
            PutRow(cn, 9005, "1 NOWHERE RD", "Nowhere", "ZZ", "00000")
            PutRow(cn, 9006, "6 ELM ST", "Springfield", "IL", "")
        End Using

        ' Runs the built program under mono from the test assembly's folder, so it finds its
        ' config and the same database.
        Dim start As New ProcessStartInfo("mono", "ProviderGeoCodingScheduledTask.exe") With {
            .WorkingDirectory = Path.GetDirectoryName(GetType(UtilityClass).Assembly.Location),
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim output As String
        Using run As Process = Process.Start(start)
            ' Standard output is read to the end before WaitForExit, so a full pipe buffer cannot
            ' stall both processes.
            output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
        End Using
        Dim lines As String() = output.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Completed", lines.Last())
        Assert.Contains("100 MAIN ST, Beverly Hills, CA 90210 : 34.0901,-118.4065", lines)
        ' An address with no result still prints a line, with nothing after the separator.
        Assert.Contains("Nowhere, ZZ 00000 : ", lines)

        ' Keyed by AddressID. A duplicate ID makes ToDictionary throw.
        Dim rows = UtilityClass.GetSqlData("SELECT * FROM tbl_GeoAddresses").Rows.Cast(Of DataRow)().ToDictionary(Function(r) CInt(r("AddressID")))
        ' Worked cases. In 9002 the suffix is dropped and "627011234" becomes "62701-1234". In
        ' 9004 the street is dropped entirely, leaving "Beverly Hills, CA 90210".
        Dim expected = {
            {"9001", "34.0901", "-118.4065", "100 MAIN ST, Beverly Hills, CA 90210"},
            {"9002", "39.8", "-89.6495", "200 WESTERN AVE, Springfield, IL 62701-1234"},
            {"9004", "34.0901", "-118.4065", "Beverly Hills, CA 90210"}}
        For i As Integer = 0 To expected.GetLength(0) - 1
            Dim row As DataRow = rows(CInt(expected(i, 0)))
            Assert.Equal(expected(i, 1), row("Geo_Lat").ToString)
            Assert.Equal(expected(i, 2), row("Geo_Long").ToString)
            Assert.Equal(expected(i, 3), row("GeoAddressUsed").ToString)
            ' Each geocoded row also gets a timestamp.
            Assert.False(IsDBNull(row("GeoAddedDate")))
        Next
        ' Both the placeholder street and the empty ZIP leave their rows unchanged. So does the
        ' empty service result.
        For Each untouched As Integer In {9003, 9005, 9006}
            Assert.True(IsDBNull(rows(untouched)("Geo_Lat")))
            Assert.True(IsDBNull(rows(untouched)("GeoAddressUsed")))
        Next
    End Sub

End Class
