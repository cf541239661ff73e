Imports System.IO

' Job 1: the program started with no argument installs every pending version and exits.
Public Class UpdateTests

    <Fact>
    Public Sub ImmediateUpdateInstallsEveryPendingVersionAndExits()
        InstallVersion20()
        Dim program As Process = Start()
        Assert.True(program.WaitForExit(180000))
        Assert.Equal("2.1,2.2", Sql(Master, "SELECT crystalname FROM programline WHERE program = 'RUN'"))
        Assert.Equal("2.2", Sql(Master, "SELECT currentVersion FROM facility"))
        Assert.Equal(0L, Sql(Master, "SELECT COUNT(*) FROM programline WHERE program = 'KSTIMER'"))
        Assert.Equal("build 2.2", File.ReadAllText("/C/Rentazo/Rentazo.exe"))
        Assert.Equal("logo 2.2", File.ReadAllText("/C/Rentazo/Images/logo.txt"))
        Assert.Equal("Version 2.2", Sql(Codes, "SELECT note FROM versionStats WHERE timeFinished IS NOT NULL"))
        Assert.Contains("Version 2.2", File.ReadAllText("/C/RentaZo_Update.TXT"))
    End Sub

    <Fact>
    Public Sub PackageMissingOnTheServerRecordsTheErrorAndCloses()
        InstallVersion20()
        File.Delete(FtpFolder & "UPDATE_2.1.ZIP")
        Dim program As Process = Start()
        Answer("OK", "key Return")
        Assert.True(program.WaitForExit(60000))
        Assert.Contains("UPDATE_2.1.ZIP", Sql(Codes, "SELECT note FROM versionStats").ToString)
        Assert.Equal("build 2.0", File.ReadAllText("/C/Rentazo/Rentazo.exe"))
    End Sub
End Class
