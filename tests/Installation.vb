<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The installation on this machine as setup.sh lays it out, and the program started as README starts it.
Public Module Installation
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public Const Master As String = "server=127.0.0.1;database=Master;user ID=rentazo;password=<MASTER_DB_PASSWORD>"
    Public Const Codes As String = "server=127.0.0.1;database=codes;user ID=code;password=<CODES_DB_PASSWORD>"
    Public Const FtpFolder As String = "/srv/valvatra-ftp/"

    Public Function Sql(ByVal database As String, ByVal query As String) As Object
        Using connection As New MySqlConnection(database)
            connection.Open()
            Return New MySqlCommand(query, connection).ExecuteScalar()
        End Using
    End Function

    Public Function Run(ByVal program As String, ByVal arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
    End Function

    ' Installed 2.0 with an old Rentazo.exe and a KSTIMER row; 2.1 and 2.2 pending, their packages on the FTP stand-in.
    Public Sub InstallVersion20()
        Run("bash", Root & "/setup.sh").WaitForExit()
        Run("bash", "-c ""pkill -f [V]alvaTra.exe; pkill xmessage; rm -rf /C/Rentazo/UPDATEs/* /C/Rentazo/Images/* /C/RentaZo_*.TXT /C/Rentazo/*.sql " & FtpFolder & "*2.*""").WaitForExit()
        File.WriteAllText("/C/Rentazo/Rentazo.exe", "build 2.0")
        File.Copy(Root & "/src/system.txt", "/C/Rentazo/system.txt", True)
        Sql(Master, "DELETE FROM facility; INSERT INTO facility VALUES ('2.0'); DELETE FROM programline; INSERT INTO programline VALUES ('KSTIMER', '10')")
        Sql(Codes, "DELETE FROM versionStats; DELETE FROM versions; INSERT INTO versions VALUES ('2.0'), ('2.1'), ('2.2')")
        Package("2.1", "2.1.sql", "INSERT INTO programline VALUES ('RUN', '2.1');")
        Package("2.2", "2.2.sql", "UPDATE programline SET crystalname = CONCAT(crystalname, ',2.2') WHERE program = 'RUN'; UPDATE facility SET currentVersion = '2.2';", "resources/logo.txt", "logo 2.2")
        Package("VERSION2.2_EXE", "Rentazo.exe", "build 2.2")
    End Sub

    Public Sub Package(ByVal version As String, ByVal ParamArray namesAndTexts() As String)
        Using zip As New Ionic.Zip.ZipFile()
            For i As Integer = 0 To namesAndTexts.Length - 1 Step 2
                zip.AddEntry(namesAndTexts(i), namesAndTexts(i + 1))
            Next
            zip.Save(FtpFolder & "UPDATE_" & version & ".ZIP")
        End Using
    End Sub

    ' Starts ./start.sh as a user would, on this test run's display.
    Public Function Start(Optional ByVal argument As String = "") As Process
        Return Run("bash", Root & "/start.sh " & argument)
    End Function

    ' Waits up to a minute for the window of this name (a dialog's button or title), then gives it the xdotool command.
    Public Sub Answer(ByVal window As String, ByVal command As String)
        Run("bash", "-c ""id=$(timeout 60 xdotool search --sync --onlyvisible --name '^" & window & "$' | head -1); xdotool " & command & """").WaitForExit()
    End Sub
End Module
