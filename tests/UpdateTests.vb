' The program installs every pending version, at once or at a time given, and exits.
Public Class UpdateTests

    <Fact>
    Public Sub ImmediateUpdateInstallsEveryPendingVersionAndExits()
        ' Every test shares the database, /C/Rentazo and the FTP folder, so each one resets to 2.0
        ' first and relies on the assembly-wide ban on parallel tests.
        InstallVersion20()
        Run("mariadb", "-e ""CREATE USER IF NOT EXISTS 'frontdesk'@'%' IDENTIFIED BY 'desk-pass'; GRANT ALL ON Master.* TO 'frontdesk'@'%'""").WaitForExit()
        ' Points the program's system.txt at a new account that has rights only on Master, so the
        ' whole update must succeed under that login.
        File.WriteAllLines("/C/Rentazo/system.txt", {"Master", "127.0.0.1", "frontdesk", "desk-pass", "Master", "C:\Rentazo\Images", "Sample Facility"})
        Dim program As Process = Start()
        ' 180000 ms is three minutes; WaitForExit returns false if the program is still running
        ' then, which fails the test.
        Assert.True(program.WaitForExit(180000))
        ' "2.1,2.2" shows both scripts ran in order: 2.1 inserted the RUN row with '2.1', and 2.2
        ' then appended ",2.2" to it.
        Assert.Equal("2.1,2.2", Sql(Master, "SELECT crystalname FROM programline WHERE program = 'RUN'"))
        Assert.Equal("2.2", Sql(Master, "SELECT currentVersion FROM facility"))
        Assert.Equal(0L, Sql(Master, "SELECT COUNT(*) FROM programline WHERE program = 'KSTIMER'"))
        Assert.Equal("build 2.2", File.ReadAllText("/C/Rentazo/Rentazo.exe"))
        ' The package entry resources/logo.txt ends up as Images/logo.txt, so the entry's folder
        ' is not kept.
        Assert.Equal("logo 2.2", File.ReadAllText("/C/Rentazo/Images/logo.txt"))
        Assert.Equal("Version 2.2", Sql(Codes, "SELECT note FROM versionStats WHERE timeFinished IS NOT NULL"))
        Assert.Contains("Version 2.2", File.ReadAllText("/C/RentaZo_Update.TXT"))
    End Sub

    <Fact>
    Public Sub UpdateButtonIsInFrontOfTheGrid()
        Dim form As New Form1()
        Dim button As Control = form.Controls("updateButton")
        ' GetChildAtPoint returns the topmost child at that point, so a grid stacked above the
        ' button would be returned instead.
        Assert.Same(button, form.GetChildAtPoint(button.Location))
    End Sub

    <Fact>
    Public Sub PackageMissingOrCorruptRecordsTheErrorAndCloses()
        InstallVersion20()
        ' Without the 2.1 package, one dialog appears and the program closes, and the exe stays
        ' "build 2.0" because 2.2 is never reached.
        File.Delete(FtpFolder & "UPDATE_2.1.ZIP")
        Dim program As Process = Start()
        Answer("OK", "key Return")
        Assert.True(program.WaitForExit(60000))
        Assert.Contains("UPDATE_2.1.ZIP", Sql(Codes, "SELECT note FROM versionStats").ToString)
        Assert.Equal("build 2.0", File.ReadAllText("/C/Rentazo/Rentazo.exe"))

        InstallVersion20()
        File.WriteAllText(FtpFolder & "UPDATE_2.1.ZIP", "not a zip")
        program = Start()
        Answer("OK", "key Return")
        ' A corrupt zip raises two dialogs, both with an OK button, so the pause lets the first
        ' close before the second is searched for.
        Threading.Thread.Sleep(2000)
        Answer("OK", "key Return")
        Assert.True(program.WaitForExit(60000))
        Assert.Contains("extractFile", Sql(Codes, "SELECT note FROM versionStats").ToString)
        Assert.Equal("2.0", Sql(Master, "SELECT currentVersion FROM facility"))
    End Sub

    <Fact>
    Public Sub ScheduledUpdateBacksUpCountsDownAndInstallsAtTheTimeGiven()
        InstallVersion20()
        Dim program As Process = Start("schedule")
        Answer("Yes", "mousemove --window $id 5 5 click 1")
        ' The start time is two minutes ahead, in the HH:mm form the prompt takes.
        Answer("Time to Start", "type " & Format(Now.AddMinutes(2), "HH:mm") & "; xdotool key Return")
        Assert.NotEmpty(Directory.GetFiles("/C/Rentazo", "Master_*.sql"))
        Assert.True(File.Exists("/C/RentaZo_DB_Backup.TXT"))
        ' The title pattern matches a countdown with 0 to 2 minutes left; getwindowname only reads
        ' it, so this line just waits for the countdown.
        Answer("Update Will Begin in 00:0[0-2]", "getwindowname $id")
        Threading.Thread.Sleep(15000)
        ' Before the time arrives, KSTIMER holds 5 instead of the installed 10, and no RUN row
        ' exists yet.
        Assert.Equal("5", Sql(Master, "SELECT crystalname FROM programline WHERE program = 'KSTIMER'"))
        Assert.Null(Sql(Master, "SELECT crystalname FROM programline WHERE program = 'RUN'"))
        ' Four minutes covers the two-minute wait plus the install.
        Assert.True(program.WaitForExit(240000))
        Assert.Equal("2.1,2.2", Sql(Master, "SELECT crystalname FROM programline WHERE program = 'RUN'"))
        Assert.Equal(0L, Sql(Master, "SELECT COUNT(*) FROM programline WHERE program = 'KSTIMER'"))
        Assert.Equal("build 2.2", File.ReadAllText("/C/Rentazo/Rentazo.exe"))
        Assert.Equal("Version 2.2", Sql(Codes, "SELECT note FROM versionStats WHERE timeFinished IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub BackupThatFailsStopsTheScheduledUpdate()
        InstallVersion20()
        ' A directory at the backup log's path makes writing that log fail.
        Directory.CreateDirectory("/C/RentaZo_DB_Backup.TXT")
        Dim program As Process = Start("schedule")
        Answer("Yes", "mousemove --window $id 5 5 click 1")
        Answer("OK", "key Return")
        Assert.True(program.WaitForExit(60000))
        ' No versionStats row means the run stopped before any version was started.
        Assert.Equal(0L, Sql(Codes, "SELECT COUNT(*) FROM versionStats"))
        Assert.Equal("2.0", Sql(Master, "SELECT currentVersion FROM facility"))
    End Sub

    <Fact>
    Public Sub ScheduledTimeAlreadyPastUpdatesAtOnceWithoutBackup()
        InstallVersion20()
        Dim program As Process = Start("schedule")
        Answer("No", "mousemove --window $id 5 5 click 1")
        Answer("Time to Start", "type 00:00; xdotool key Return")
        Assert.True(program.WaitForExit(180000))
        Assert.Equal("Version 2.2", Sql(Codes, "SELECT note FROM versionStats WHERE timeFinished IS NOT NULL"))
        ' Answering No skips the backup, so no Master_*.sql dump appears.
        Assert.Empty(Directory.GetFiles("/C/Rentazo", "Master_*.sql"))
    End Sub

    <Fact>
    Public Sub InvalidStartTimeClosesWithoutRecordingARun()
        InstallVersion20()
        Dim program As Process = Start("schedule")
        Answer("No", "mousemove --window $id 5 5 click 1")
        ' 25:99 is not a valid time; a single OK dialog follows, and then the program exits.
        Answer("Time to Start", "type 25:99; xdotool key Return")
        Answer("OK", "key Return")
        Assert.True(program.WaitForExit(60000))
        Assert.Equal(0L, Sql(Codes, "SELECT COUNT(*) FROM versionStats"))
        Assert.Equal("2.0", Sql(Master, "SELECT currentVersion FROM facility"))
    End Sub
End Class
