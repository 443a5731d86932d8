Public Class DownLoadFileTests
    Private Shared Function PConnect() As DownLoadFile
        Server.PStart()
        Return New DownLoadFile("127.0.0.1", Server.sPort)
    End Function

    <Fact>
    Public Sub ConnectsToServer()
        Assert.True(PConnect().PChkConnect())
    End Sub

    <Fact>
    Public Sub UpdateListFollowsClientTypeSetAndUserCode()
        Dim oDownLoad As DownLoadFile = PConnect()
        ' The list turns on all three arguments. The third decides whether TSPOS.EXE is in it, and
        ' True as the second widens it. An unknown first argument gives Nothing, not an empty
        ' array.
        Dim sFiles() As String = oDownLoad.PGetUpdateFiles(80008, False, 2)
        Assert.Contains("TSServicePOS.exe", sFiles)
        Assert.DoesNotContain("TSPOS.EXE", sFiles)
        Assert.Contains("TSPOS.EXE", oDownLoad.PGetUpdateFiles(80008, False, 5))
        Assert.Equal(21, oDownLoad.PGetUpdateFiles(80008, True, 5).Length)
        Assert.Equal(50, oDownLoad.PGetUpdateFiles(0, True, 2).Length)
        Assert.Null(oDownLoad.PGetUpdateFiles(12345, False, 0))
    End Sub

    <Fact>
    Public Sub DownloadsAndUnpacks()
        Dim oDownLoad As DownLoadFile = PConnect()
        Dim sFolder As String = PNewFolder()
        ' A result of 1 means the file was fetched and unpacked. Server.PStart stored each file
        ' BZip2-compressed from "new " and its name, so that text is what comes back out.
        Assert.Equal(1, oDownLoad.PRecStreamAndZipFile(80008, sFolder, "TSServicePOS.exe"))
        Assert.Equal("new TSServicePOS.exe", File.ReadAllText(sFolder & "/TSServicePOS.exe"))
        ' ExcelWorkbook.dll is placed in the ExcelPrint subfolder, not in the install folder
        ' itself.
        Assert.Equal(1, oDownLoad.PRecStreamAndZipFile(80013, sFolder, "ExcelWorkbook.dll"))
        Assert.Equal("new ExcelWorkbook.dll", File.ReadAllText(sFolder & "/ExcelPrint/ExcelWorkbook.dll"))
        ' A file that is not BZip2 fails; one the server lacks, or outside Upgrade, is passed over.
        Assert.Equal(-1, oDownLoad.PRecStreamAndZipFile(80013, sFolder, "TSACC.EXE"))
        ' A name absent from Upgrade, and one climbing out of it with "..", still give 1 but write
        ' nothing.
        Assert.Equal(1, oDownLoad.PRecStreamAndZipFile(80008, sFolder, "pAgt.dll"))
        Assert.Equal(1, oDownLoad.PRecStreamAndZipFile(80008, sFolder, "..\SpermitStation.xml"))
        Assert.False(File.Exists(sFolder & "/pAgt.dll"))
        Assert.False(File.Exists(sFolder & "/../SpermitStation.xml"))
    End Sub

    <Fact>
    Public Sub PermissionListsAndMachineCode()
        PConnect()
        ' PChkMacID reads the named list beside the program. This list has a JMachineID column and
        ' no rows, and a name leading out of the folder gives Nothing.
        Dim oList As DataSet = DownLoadFile.PChkMacID("SpermitStationAcc.xml")
        Assert.True(oList.Tables(0).Columns.Contains("JMachineID"))
        Assert.Equal(0, oList.Tables(0).Rows.Count)
        Assert.Null(DownLoadFile.PChkMacID("..\SpermitStation.xml"))
        Assert.NotEqual(DownLoadFile.PGetMacCode(1), DownLoadFile.PGetMacCode(80013))
    End Sub
End Class
