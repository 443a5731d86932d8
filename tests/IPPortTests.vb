''' <summary>
''' Tests how IPPort finds the server for a unit. It reads an encoded second line of
''' AStationPara.dat, or else asks the registration web service, after a check-digit test of the
''' unit ID. PLogin starts both test hosts, points IPPort at a folder and logs in.
''' </summary>
Public Class IPPortTests
    Private Shared Function PLogin(ByVal sFolder As String, ByVal sUnitID As String) As IPPort
        Server.PStart()
        Dim oIPPort As New IPPort
        oIPPort.sPath = sFolder
        oIPPort.PClientLogin(sUnitID)
        Return oIPPort
    End Function

    <Fact>
    Public Sub StationFileGivesServer()
        Dim oCode As New IPPort
        ' PSetPassNumber changes the text, and PGetPassNumber turns it back unchanged.
        Dim sEncoded As String = oCode.PSetPassNumber("data(18085)127.0.0.1")
        Assert.NotEqual("data(18085)127.0.0.1", sEncoded)
        Assert.Equal("data(18085)127.0.0.1", oCode.PGetPassNumber(sEncoded))

        ' The port comes from the parentheses, and bLocalReg marks that the station file named the
        ' server.
        Dim oIPPort As IPPort = PLogin(PNewFolder("1000004101", sEncoded), "1000004101")
        Assert.True(oIPPort.bLocalReg)
        Assert.Equal("127.0.0.1", oIPPort.sIP)
        Assert.Equal("18085", oIPPort.sHttpPort)

        ' A second line without "(port)" names no server, and the web service is not asked.
        oIPPort = PLogin(PNewFolder("1000004100", oCode.PSetPassNumber("127.0.0.1")), "1000004100")
        Assert.False(oIPPort.bLocalReg)
        Assert.Equal("", oIPPort.sIP)
    End Sub

    <Fact>
    Public Sub UnitIDCheckDigits()
        Dim oIPPort As New IPPort
        ' 1000004100 passes its check digits; 1000004101, one higher, fails.
        Assert.True(oIPPort.PCheckUnitID(1000004100))
        Assert.False(oIPPort.PCheckUnitID(1000004101))
        Assert.False(oIPPort.PCheckUnitID(999999999))
    End Sub

    <Fact>
    Public Sub RegistrationServiceGivesServer()
        Dim sFolder As String = PNewFolder("1000004100")
        ' The folder has no server line, so the answer comes from Units.xml through the
        ' registration service, with port 8085 rather than the station-file port.
        Dim oIPPort As IPPort = PLogin(sFolder, "1000004100")
        Assert.Equal("127.0.0.1", oIPPort.sIP)
        Assert.Equal("8085", oIPPort.sHttpPort)
        ' 1000016400 passes its check digits but is not registered; 1000004101 fails them.
        Assert.Equal("", PLogin(sFolder, "1000016400").sIP)
        Assert.Equal("", PLogin(sFolder, "1000004101").sIP)
    End Sub
End Class
