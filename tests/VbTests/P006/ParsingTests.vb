Imports SensorsLibrary

Namespace P006
  <Collection("P006")>
  Public Class ParsingTests

    <Fact>
    Public Sub SentencesWithAGoodChecksumAreParsedAndABadOneIsNot()
      Dim good = "$GPGGA,115739.00,4158.8441367,N,09147.4416929,W,4,13,0.9,255.747,M,-32.00,M,01,0000*6E"
      Dim bad = good.Replace("*6E", "*6F")
      Dim parsed As List(Of Object) = NmeaParser.ParseSentences(good & vbCrLf & "$GPTXT,01,01,02,ANTSTATUS=OK*3B" & vbCrLf)
      Dim fix As NmeaParser.NmeaFixedData = parsed(0)
      Assert.Equal(41.9807356, fix.Latitude, 6)
      Assert.Equal(-91.7906949, fix.Longitude, 6)
      Assert.Equal(13, fix.SatellitesCount)
      Assert.Equal(True, parsed(1))

      Dim rejected As NmeaParser.NmeaFixedData = NmeaParser.ParseSentences(bad)(0)
      Assert.Equal(0.0, rejected.Latitude)
      Assert.Empty(NmeaParser.ParseSentences("$GPTXT,01,01,02,ANTSTATUS=OK*3C"))

      Dim zone As NmeaParser.NmeaTimeDate = NmeaParser.ParseSentences("$GPZDA,201530.25,15,12,2026,01,30*67")(0)
      Assert.Equal(250S, zone.Millis)
      Assert.Equal(New Date(2026, 12, 15, 20, 15, 30), zone.UtcTime)
      Assert.Equal({1, 30}, {CInt(zone.LocalZoneHours), CInt(zone.LocalZoneMinutes)})
      zone = NmeaParser.ParseSentences("$GPZDA,201530.25,15,12,2026,-10,00*49")(0)
      Assert.Equal(-10, CInt(zone.LocalZoneHours))
      ' The fields are read alike where the decimal separator is a comma.
      Dim culture = Threading.Thread.CurrentThread.CurrentCulture
      Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
      Try
        Dim precision As NmeaParser.NmeaPrecision = NmeaParser.ParseSentences("$GPGSA,A,3,04,05,09,12,,,,,,,,,1.8,0.9,1.5*3D")(0)
        Assert.Equal({1.8F, 0.9F, 1.5F}, {precision.Pdop, precision.Hdop, precision.Vdop})
      Finally
        Threading.Thread.CurrentThread.CurrentCulture = culture
      End Try
    End Sub

    <Fact>
    Public Sub APositionWithinOneDegreeTakesItsSignFromTheHemisphere()
      Dim fix As NmeaParser.NmeaFixedData = NmeaParser.ParseSentences("$GPGGA,120000.00,0030.000,N,00030.000,E,1,08,0.9,10.0,M,0.0,M,,*6F")(0)
      Assert.Equal({0.5, 0.5}, {fix.Latitude, fix.Longitude})
    End Sub

    <Fact>
    Public Sub CoordinatesGiveTheirMapTile()
      Dim t = NmeaParser.CoordinatesToTile(0, -90, 1, 256)
      Assert.Equal({0, 1, 128, 0}, {t.TileX, t.TileY, t.PixelX, t.PixelY})
      t = NmeaParser.CoordinatesToTile(48.8584, 2.2945, 15, 256)
      Assert.Equal({16592, 11272}, {t.TileX, t.TileY})
    End Sub

    <Fact>
    Public Sub TheTwoCrcStartsGiveTheKnownChecks()
      Dim digits = Text.Encoding.ASCII.GetBytes("123456789")
      Assert.Equal(&H4B37US, SensorHub.Crc16(digits, 0, 9, &HFFFFUS))
      Assert.Equal(&HBB3DUS, SensorHub.Crc16(digits, 0, 9, 0))
    End Sub
  End Class
End Namespace
