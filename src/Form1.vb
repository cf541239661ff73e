Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Form that runs an update. It reads connection settings from local text files and asks the
''' central "codes" database which versions are newer than the installed one. For each, it downloads
''' the version's zip by FTP, unpacks it under UPDATEs, swaps in the new executable, runs its .sql
''' scripts against the local server and copies its resources folder. Progress appears as
''' timestamped rows in statGrid and on a progress bar. The update runs either at once, or as a
''' download phase now and an install phase at a chosen time driven by Timer1.
''' </summary>
Public Class Form1


    ''' <summary>
    ''' Set at the end of startTimedUpdate. Timer1_Tick only calls finishTimedUpdate once this is
    ''' True, so the install phase never starts before the download phase has returned.
    ''' </summary>
    Private initialFinished As Boolean = False
    ''' <summary>
    ''' Lets the five-minute warning in Timer1_Tick write its programline row only once per run.
    ''' </summary>
    Private killStarted As Boolean = False
    ''' <summary>
    ''' Start time typed by the user in "HH:mm"; it is parsed again on every Timer1 tick.
    ''' </summary>
    Dim timeToStart As String = ""
    Public doNow As Boolean = False
    Public isCorporate As Boolean = True
    ''' <summary>
    ''' Gate for renameBuild. It stays 1 until killSwitchTimer first ticks and sets it to 0, and
    ''' nothing here sets it back, so only the first rename of a run waits.
    ''' </summary>
    Public killTimer As Integer = 1
    ''' <summary>
    ''' Facility name written to versionStats. login falls back to the database name when the
    ''' settings file gives none.
    ''' </summary>
    Public corporateName As String = ""
    ''' <summary>
    ''' Highest installed version, read in login. The update loops advance it as each real version
    ''' is applied, and it ends up in the success note.
    ''' </summary>
    Public currentVersion As String = ""
    Public MSDatabase As String = ""
    Public MSServer As String = ""
    Public MSUserID As String = ""
    Public MSPassword As String = ""
    Public myConDatabase As String = ""
    ''' <summary>
    ''' Connection string to the local server's Master database, built in login. It is used for the
    ''' version query, the .sql scripts and the programline rows.
    ''' </summary>
    Public MasterControlstr As String = ""
    Public loginUserId As String = "" 
    Public userFName As String = "" 
    Public userLName As String = ""
    ''' <summary>
    ''' Target folder for each update's resources directory.
    ''' </summary>
    Public ImagePath As String = ""
    Public MasterName As String
    Public ControlIP As String
    Public myControlConStr As String
    Public passwrd As String = "<CODES_DB_PASSWORD>"
    Public PVar As String
    ''' <summary>
    ''' Defaults for the central database host and the FTP host; getSqlIP replaces them from
    ''' sqlip.txt when it can.
    ''' </summary>
    Public Rentazo_Web_IP As String = "www.contoso-health.example"
    Public Rentazo_FTP_IP As String = "ftp.contoso-health.example"

    ''' <summary>
    ''' Any command-line argument selects the scheduled mode: optional backup, start-time prompt,
    ''' download now and install later. With no argument the whole update runs at once through
    ''' updateButton.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim args As String() = System.Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            Dim answer As MsgBoxResult = MsgBox("Would you like to Backup the DataBase First?", MsgBoxStyle.YesNo)

            If answer = MsgBoxResult.Yes Then

                ' The backup prompt only acts if this program sits next to the updater; otherwise
                ' it is silently skipped.
                Dim databaseBackup As String = Application.StartupPath & "\QuaviVia.exe"

                If File.Exists(databaseBackup) Then


                    Try

                        Dim appPath As String = Application.StartupPath
                        ' Mid(appPath, 1, 2) keeps the drive letter and colon, so the note lands
                        ' in the root of the drive the updater runs from.
                        Dim fileBackup As String = Mid(appPath, 1, 2) & "\RentaZo_DB_Backup.TXT"

                        Dim outputFile As New StreamWriter(fileBackup)
                        outputFile.WriteLine("RentaZo Data is Being Backed Up Before Updating...")
                        outputFile.WriteLine("Thank you," & vbCrLf)
                        outputFile.WriteLine("- Contoso Health Systems")
                        outputFile.Close()
                        ' Notepad is started without waiting, so the note stays open while the
                        ' backup runs.
                        Process.Start("notepad", """" & fileBackup & """")

                        Dim backupProcess As New Process()
                        backupProcess.StartInfo.FileName = databaseBackup
                        backupProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                        backupProcess.Start()
                      
                        ' Blocks the UI thread until the backup program exits, so no database work
                        ' starts before the backup is done.
                        backupProcess.WaitForExit()
                        backupProcess.Close()


                    Catch ex As Exception
                        MsgBox(ex.ToString)
                        ' A failed backup closes the form and returns before any settings are
                        ' read.
                        Me.Close()
                        Exit Sub
                    End Try
                End If


            End If
            getSqlIP()
            login()

            Dim message As String = "Please Enter Time to Start (24-Hour Format"
            Dim title As String = "Time to Start"
            ' The default is five minutes in the past, so accepting it takes the immediate branch
            ' below.
            Dim defaultValue As String = Format(DateAndTime.Now.AddMinutes(-5), "HH:mm")

            
            ' Cancel or an empty answer makes CDate throw below, which shows the invalid-time
            ' message and closes the form.
            timeToStart = InputBox(message, title, defaultValue)

            Try
                ' Both sides are zero-padded 24-hour "HH:mm" strings, so string order equals clock
                ' order within a day, e.g. "09:15" <= "14:30". A time earlier than now counts as
                ' now; it never rolls over to the next day.
                If Format(CDate(timeToStart), "HH:mm") <= Format(DateAndTime.Now, "HH:mm") Then
                    doNow = True
                    updateButton.PerformClick()
                Else
                    ' Downloads and extracts every pending update right away; applying them waits
                    ' for Timer1.
                    startTimedUpdate()

                    Label1.Text = "Update Will Begin in "
                    ' Builds today's date plus the typed time and takes the absolute minute gap to
                    ' now. Example: a "14:30" start at 12:05 gives 145 minutes, hours 145 \ 60 = 2
                    ' and minutes 145 Mod 60 = 25, shown as "02:25".
                    Dim timeLeft As String = Math.Abs(DateDiff(DateInterval.Minute, CDate(Month(Now) & "/" & DateAndTime.Day(Now) & "/" & Year(Now) & " " & timeToStart), Now))
                    Dim hoursLeft As String
                    If CDbl(timeLeft) / 60 >= 1 Then
                        hoursLeft = Format(CInt(timeLeft) \ 60, "00")
                    Else
                        hoursLeft = "00"
                    End If
                    timeLeft = Format(CInt(timeLeft Mod 60), "00")
                    Label1.Text = Label1.Text & hoursLeft & ":" & timeLeft
                    ' From here Timer1_Tick refreshes the countdown and finally calls
                    ' finishTimedUpdate.
                    Timer1.Enabled = True


                End If

            Catch ex As Exception
                MsgBox("Not a Valid 24-Hour Time!")
                Me.Close()
            End Try

        Else

            ' Settings must be loaded before the click, because the update reads the hosts,
            ' MasterControlstr and currentVersion.
            getSqlIP()
            login()
            doNow = True
            updateButton.PerformClick()
        End If

    End Sub

    Private Sub getSqlIP()
        Try
            Dim lines As String() = File.ReadAllLines("C:\Rentazo\sqlip.txt")
            Rentazo_Web_IP = lines(0)
            Rentazo_FTP_IP = lines(1)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Recursive copy that overwrites files of the same name and never deletes anything, so files
    ''' already in target but absent from source remain.
    ''' </summary>
    Sub CopyAll(ByVal source As DirectoryInfo, ByVal target As DirectoryInfo)

        ' Copying a folder onto itself would make FileInfo.CopyTo fail, so identical paths
        ' (ignoring case) are a no-op.
        If (source.FullName.ToLower() = target.FullName.ToLower()) Then
            Return
        End If

        ' Check if the target directory exists, if not, create it.
        If Directory.Exists(target.FullName) = False Then
            Directory.CreateDirectory(target.FullName)
        End If

        ' Copy each file into it's new directory. 
        For Each fi As FileInfo In source.GetFiles()
            Console.WriteLine("Copying {0}\{1}", target.FullName, fi.Name)
            ' Repaints the status grid between files, since the copy runs on the UI thread.
            statGrid.Refresh()
            fi.CopyTo(Path.Combine(target.ToString(), fi.Name), True)
        Next fi

        ' Copy each subdirectory using recursion. 
        For Each diSourceSubDir As DirectoryInfo In source.GetDirectories()
            Dim nextTargetSubDir As DirectoryInfo =
                target.CreateSubdirectory(diSourceSubDir.Name)
            CopyAll(diSourceSubDir, nextTargetSubDir)
        Next diSourceSubDir
    End Sub

    ''' <summary>
    ''' Clears the startup folder's main executable so an update can move its new one into that
    ''' name. It renames the file to a timestamped name and deletes the renamed copy. While either
    ''' step throws, for instance while the file is still in use, it sleeps 5 s and tries again. It
    ''' loops until the file is gone or was never there, then returns True.
    ''' </summary>
    Private Function renameBuild() As Boolean
        renameBuild = False
        Dim UniqueFileTimeStamp As String

        ' ToFileTime gives the current time as a large 100-nanosecond count, used only to make the
        ' temporary name unlikely to clash with an existing file.
        UniqueFileTimeStamp = DateTime.Now.ToFileTime().ToString()

        statGrid.Refresh()
        While renameBuild = False
            ' Pumps the message loop so killSwitchTimer's Tick can run on this same UI thread and
            ' set killTimer; without it the loop could never see the change.
            Application.DoEvents()
            If killTimer = 0 Then
                Try

                    If File.Exists(Application.StartupPath & "\Rentazo.exe") Then
                        ' Renaming first and then deleting frees the original name at once, even
                        ' if the delete is the step that fails.
                        File.Move(Application.StartupPath & "\Rentazo.exe", Application.StartupPath & "\Rentazo" & UniqueFileTimeStamp & ".exe")
                        renameBuild = True
                        If File.Exists(Application.StartupPath & "\Rentazo" & UniqueFileTimeStamp & ".exe") Then
                            File.Delete(Application.StartupPath & "\Rentazo" & UniqueFileTimeStamp & ".exe")
                        End If
                        statGrid.Refresh()
                    Else
                        renameBuild = True
                    End If
                Catch ex As Exception
                    System.Threading.Thread.Sleep(5000)
                End Try
            End If

        End While

    End Function

    ''' <summary>
    ''' MySqlScript splits the whole file text on its statement delimiter and runs each statement on
    ''' the given connection, which must already be open. Any error propagates to the caller's
    ''' handler.
    ''' </summary>
    Private Sub runSqlScript(ByVal connection As MySqlConnection, ByVal scriptNamePath As String)
        statGrid.Refresh()
        Dim script As New MySqlScript(connection, System.IO.File.ReadAllText(scriptNamePath))
        script.Execute()
    End Sub

    ''' <summary>
    ''' Every entry is written below toPath, replacing files left by an earlier extraction of the
    ''' same zip. Errors are shown and then rethrown, so the calling update loop still aborts and
    ''' records the note.
    ''' </summary>
    Private Sub extractFile(ByVal fileNamePath As String, ByVal toPath As String)
        Try
            statGrid.Refresh()
            Console.WriteLine("Extracting file {0} to {1}", fileNamePath, toPath)

            Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(fileNamePath)
                Dim e As Ionic.Zip.ZipEntry
                For Each e In zip1
                    e.Extract(toPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
        End Try


    End Sub

    '======================================================================================================================
    ' Process a multi-value string received from a crystal or string creation to be used 
    ' in a SQL (IN) clause.
    '
    ' Parameters   [Required]              [Default]
    '  RetSQL      String - Multi-value    Empty String
    '              String to Process
    '
    ' Examples:
    ' Lookup = RetSQL ("a;b;c")
    '    where a,b,c are each passed and enclosed in single quotes and returned - 'a','b','c'
    '
    ' Lookup = RetSQLB ("a;b;c")
    '    where a,b,c are each passed and enclosed in single quotes and returned - 'a','b','c'
    '        Note that an empty string is returned unless the original string 
    '        passed has one or more semi-colons (;) in it.
    '======================================================================================================================
    Function RetSQL(ByVal MultiLookupString As String) As String


        ' -- Initialize SQL String to be returned 
        Dim MultiSQLString As String = "''"
        ' Null input throws here. Empty or blank input skips the semicolon branch and returns
        ' "''". Only one trailing semicolon is removed and inner spaces are kept: " a; b;" trims
        ' to "a; b;", drops the final ";" and becomes "'a',' b'".
        Dim OrgText As String = MultiLookupString.Trim
        Dim dLength As Integer = OrgText.Length - 1

        ' -- If the string contains multi-values (denoted by 
        '    semi-colon (;) then process each value, otherwise
        '    put the single lookup field into a SQL string to 
        '    be returned  to the calling function.
        If OrgText.Contains(";") Then
            ' -- Drop any trailing semi-colon (;) from the end of the string
            If OrgText.Substring(dLength, 1) = ";" Then
                ' dLength is the last index, so Substring(0, dLength) drops exactly that final
                ' character.
                OrgText = OrgText.Substring(0, dLength)
            End If

            ' -- Substitute each "; " for "','" 
            OrgText = OrgText.Replace(";", "','")

        End If

        ' -- Build the SQL string to be returned to the caller
        MultiSQLString = "'" & OrgText & "'"

        Return MultiSQLString
    End Function

    ''' <summary>
    ''' Same conversion as RetSQL, but input without any semicolon returns "" instead of a quoted
    ''' single value. For example "x" gives "" while "x;" gives "'x'".
    ''' </summary>
    Function RetSQLB(ByVal MultiLookupString As String) As String

        ' -- Initialize SQL String to be returned 
        Dim MultiSQLString As String = ""
        ' Null input throws here, unlike a blank string, which returns "".
        Dim OrgText As String = MultiLookupString.Trim
        Dim dLength As Integer = OrgText.Length - 1

        ' -- If the string contains multi-values (denoted by 
        '    semi-colon (;) then process each value, otherwise
        '    return an empty string to the calling function.
        If OrgText.Contains(";") Then
            ' -- Drop any trailing semi-colon (;) from the end of the string
            If OrgText.Substring(dLength, 1) = ";" Then
                OrgText = OrgText.Substring(0, dLength)
            End If

            ' -- Substitute each "; " for "','" 
            OrgText = OrgText.Replace(";", "','")

            ' -- Build the SQL string to be returned to the caller
            MultiSQLString = "'" & OrgText & "'"

        Else

        End If
        Return MultiSQLString
    End Function

    ''' <summary>
    ''' Converts a stored date to MM/DD/YYYY, picking the layout from the trimmed length: 10
    ''' characters are read as YYYY-MM-DD and 8 as YYYYMMDD. Any other length, and any exception,
    ''' returns a single space rather than an empty string.
    ''' </summary>
    Function RetDate(ByVal SqlDate As String) As String

        Dim RetSql As String = " "

        Try

            Dim TmpDate As String = SqlDate.Trim

            If TmpDate.Length = 10 Then ' YYYY-MM-DD Format
                RetSql = TmpDate.Substring(5, 2) & "/" & TmpDate.Substring(8, 2) & "/" & TmpDate.Substring(0, 4)
            ElseIf TmpDate.Length = 8 Then ' YYYYMMDD Format
                RetSql = TmpDate.Substring(4, 2) & "/" & TmpDate.Substring(6, 2) & "/" & TmpDate.Substring(0, 4)
            End If
        Catch
        End Try

        Return RetSql

    End Function

    ''' <summary>
    ''' Overload whose type code picks the conversion. "L" parses the value with CDate and formats
    ''' it as "ddd, MMM dd yyyy"; "M" turns YYYY-MM-DD into YYYYMMDD; "S" turns MM/DD/YYYY into
    ''' YYYY-MM-DD. An unmatched type or length, or a parse error, returns " ".
    ''' </summary>
    Function RetDate(ByVal SqlDate As String, ByVal type As String) As String

        Dim RetSql As String = " "

        Try

            Dim TmpDate As String = SqlDate.Trim

            ' The three checks are independent Ifs, but each type code matches only one of them,
            ' so at most one assignment applies.
            If TmpDate.Length = 10 Or TmpDate.Length = 8 Then
                If type = "L" Then 'Passing a Long Date - 10 Characters in MM/DD/YYYY format
                    RetSql = Format(CDate(TmpDate), "ddd, MMM dd yyyy")
                End If
            End If
            If TmpDate.Length = 10 Then ' YYYY-MM-DD Format
                If type = "M" Then
                    RetSql = TmpDate.Substring(0, 4) & TmpDate.Substring(5, 2) & TmpDate.Substring(8, 2)

                End If
            End If
            If TmpDate.Length = 10 Then ' MM/DD/YYYY Format
                If type = "S" Then

                    ' In MM/DD/YYYY, positions 6-9 hold the year, 0-1 the month and 3-4 the day.
                    RetSql = TmpDate.Substring(6, 4) & "-" & TmpDate.Substring(0, 2) & "-" & TmpDate.Substring(3, 2)
                End If
            End If

        Catch

        End Try
        Return RetSql


    End Function
    ''' <summary>
    ''' Reads the settings file into slots 1 to 10, leaving slot 0 unused. Slot 1 is the database
    ''' name, 2 the server, 3 the user, 4 the password, 5 myConDatabase, 6 the image path and 7 the
    ''' corporate name. It then opens MasterControlstr and loads the highest installed version from
    ''' the facility table.
    ''' </summary>
    Private Sub login()
        Dim MyReader As MySqlDataReader
        Dim myFile As New System.IO.StreamReader("C:\Rentazo\system.txt")

        Dim sparray(10) As String
        Dim index As Integer
        Dim strFileLine As String

        Try

            index = 0
            ' Each line is stored before the Nothing test, so a file shorter than ten lines leaves
            ' Nothing in the slot after its last line and in every later one. At most ten lines
            ' are read.
            Do
                strFileLine = myFile.ReadLine
                index = index + 1
                sparray(index) = strFileLine
            Loop While Not (strFileLine Is Nothing) And index < 10

            myFile.Close()

            MSDatabase = sparray(1) 'RECIVING DATABASE NAME
            MSServer = sparray(2)
            MSUserID = sparray(3)
            MSPassword = sparray(4)
            myConDatabase = sparray(5)
            ImagePath = sparray(6)
            Try
                corporateName = sparray(7)
            Catch ex As Exception
            End Try
            ' Nothing, empty, and any name that sorts below seven spaces followed by "!" (for
            ' instance three blanks) count as missing. The database name then stands in and
            ' isCorporate turns False.
            If corporateName < "       !" Or corporateName = Nothing Then
                corporateName = MSDatabase
                isCorporate = False
            End If
            ' Always points at the Master database whatever slot 1 says; only the server, user and
            ' password come from the file.
            MasterControlstr = "database=Master;server=" & MSServer & ";user ID=" & MSUserID & ";password=" & MSPassword & ";pooling=true"

        Catch ex As Exception
            myFile.Close()
            MsgBox(ex.ToString)
        End Try

        ' Runs after the Try even when reading the file failed, in which case it uses whatever
        ' MasterControlstr already held.
        Dim myConnection As MySqlConnection = New MySqlConnection(MasterControlstr)
        Dim myCommand As New MySqlCommand

        myConnection.Open()

        myCommand.Connection = myConnection
        ' MAX yields one row, so the loop leaves currentVersion at that single value.
        myCommand.CommandText = "SELECT Max(currentVersion) AS 'ver' FROM facility f"
        MyReader = myCommand.ExecuteReader()
        While MyReader.Read()
            currentVersion = MyReader.GetString("ver")
        End While
        MyReader.Close()
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Runs one parameterized write against the codes database on the central host. Failures are
    ''' only shown in a message box and not rethrown, so a logging problem does not stop an update.
    ''' </summary>
    Private Sub updateVersionsTable(ByVal query As String, ByVal ParamArray parameters() As MySqlParameter)
        ' A local string with the same name as the field; the field itself is never assigned here.
        Dim myControlConStr As String = "database=codes;server='" & Rentazo_Web_IP & "';user ID=code;password=<CODES_DB_PASSWORD>;pooling=true"
        Dim myControlConnection As MySqlConnection = New MySqlConnection(myControlConStr)
        Dim myControlCommand As New MySqlCommand

        ' Doubles backslashes in the SQL text only; parameter values travel separately and are
        ' left as they are.
        query = query.Replace("\", "\\")

        myControlCommand.Connection = myControlConnection
        myControlCommand.CommandText = query
        myControlCommand.Parameters.AddRange(parameters)
        Try
            myControlConnection.Open()
            myControlCommand.ExecuteNonQuery()
            myControlConnection.Close()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the newer version numbers in ascending order, followed by one added entry
    ''' "VERSION&lt;last&gt;_EXE" built from the newest one, or from currentVersion when none is
    ''' newer. Example: installed 5 with 6 and 7 on the server gives 6, 7, "VERSION7_EXE", and a
    ''' progress maximum of 7 * 2 = 14. So even with nothing newer the list holds one entry and an
    ''' executable package is still fetched.
    ''' </summary>
    Private Function getRequiredVersions() As ArrayList
        Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Aquiring Version Information...")
        Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Installed Version: " & currentVersion)
        statGrid.Refresh()
        Dim versionList As New ArrayList

        Dim myControlConStr As String = "database=codes;server='" & Rentazo_Web_IP & "';user ID=code;password=<CODES_DB_PASSWORD>;pooling=true"
        Dim myControlConnection As MySqlConnection = New MySqlConnection(myControlConStr)
        Dim myControlCommand As New MySqlCommand
        Dim myReader As MySqlDataReader


        myControlCommand.Connection = myControlConnection
        myControlCommand.CommandText = "SELECT * FROM versions WHERE versionNumber > @currentVersion  order by versionNumber"
        myControlCommand.Parameters.AddWithValue("@currentVersion", currentVersion)

        Try
            myControlConnection.Open()
            myReader = myControlCommand.ExecuteReader()
            While myReader.Read()
                versionList.Add(myReader.GetString("versionNumber"))
            End While
            Dim v As String = "Versions to be Installed: "
            For Each versionNum As String In versionList
                v = v & versionNum & ", "
            Next



            statGrid.Refresh()

            myControlConnection.Close()

            ProgressBar1.Value = 0
            ' Sized from the real versions only, before the _EXE entry is appended.
            ProgressBar1.Maximum = 7 * versionList.Count
            Me.Show()

        Catch ex As Exception
            myControlConnection.Close()
            MsgBox(ex.ToString)
        End Try
        ' Runs even if the query failed, in which case the list holds only the entry built from
        ' currentVersion.
        If versionList.Count > 0 Then
            versionList.Add("VERSION" & versionList(versionList.Count - 1).ToString & "_EXE")
        Else
            versionList.Add("VERSION" & currentVersion & "_EXE")
            ' With no newer versions the maximum becomes 7 for the single added entry.
            ProgressBar1.Maximum = (7 * versionList.Count)


        End If
        Return versionList


    End Function

    ''' <summary>
    ''' Fires on the UI thread after the 1500 ms interval the update loops set, releasing
    ''' renameBuild's wait loop.
    ''' </summary>
    Private Sub killSwitchTimer_Tick(sender As Object, e As EventArgs) Handles killSwitchTimer.Tick
        killTimer = 0

    End Sub


    ''' <summary>
    ''' First half of the scheduled mode. It logs a start row in versionStats, then for each entry
    ''' of getRequiredVersions downloads UPDATE_&lt;version&gt;.ZIP into UPDATEs and extracts it to
    ''' UPDATEs\&lt;version&gt;\. Nothing is installed here; finishTimedUpdate does that from the
    ''' same folders.
    ''' </summary>
    Private Sub startTimedUpdate()
        Dim requiredVersions As ArrayList
        Dim dateStarted As String = Format(DateAndTime.Now, "yyyy-MM-dd")
        Dim timeStarted As String = Format(DateAndTime.Now, "hh:mm:ss")
        ' INSERT IGNORE skips a row that would duplicate a unique key instead of raising an error.
        Dim query As String = "INSERT IGNORE INTO versionStats (dateStarted, timeStarted, facilityName, note) VALUES (@dateStarted, @timeStarted, @facilityName, '')"

        Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Initializing Update...")
        statGrid.Refresh()
        requiredVersions = getRequiredVersions()
        Try
            updateVersionsTable(query, New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted), New MySqlParameter("@facilityName", corporateName))
            Dim count As Integer = 1
            For Each versionNum As String In requiredVersions
               
                ' One-second pause between FTP sessions; each entry opens and closes its own
                ' connection.
                System.Threading.Thread.Sleep(1000)
                Dim ftp As EnterpriseDT.Net.Ftp.FTPConnection = New EnterpriseDT.Net.Ftp.FTPConnection()
                ftp.ServerAddress = Rentazo_FTP_IP
                ftp.UserName = "ftpupdater" '<-- your username
                ftp.Password = "<FTP_PASSWORD>" '<-- your password
                ' 1,800,000 ms is a 30-minute timeout.
                ftp.Timeout = 1800000


                Try
                    ftp.Connect()
                    ftp.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
                    Dim currentDirectory As String = ftp.ServerDirectory
                    currentDirectory = ftp.ServerDirectory

                    statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Downloading Update " & count.ToString & " of " & requiredVersions.Count.ToString & " - " & versionNum)
                    statGrid.Refresh()
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    Me.Show()
                    ' The local target file comes first and the remote name second; the remote
                    ' name is resolved in the login's starting directory.
                    ftp.DownloadFile(Application.StartupPath & "/UPDATEs/UPDATE_" & versionNum & ".ZIP", "UPDATE_" & versionNum & ".ZIP")

                    Try
                        ftp.Close()
                    Catch ex As Exception
                        ftp.Close(True)
                    End Try


                Catch ex As EnterpriseDT.Net.Ftp.ControlChannelIOException
                    ' A dropped control channel is retried once: reconnect, try ResumeTransfer,
                    ' and download the whole file again if resuming throws. Any error in this
                    ' retry escapes to the outer handler.
                    If ftp.IsConnected Then ftp.Close(True)
                    ftp.Connect()
                    ftp.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
                    Dim currentDirectory As String = ftp.ServerDirectory
                    Try

                        ftp.ResumeTransfer()

                    Catch ex2 As Exception
                        ftp.DownloadFile(Application.StartupPath & "/UPDATEs/UPDATE_" & versionNum & ".ZIP", "UPDATE_" & versionNum & ".ZIP")
                    End Try
                    ftp.Close(True)
                End Try

                System.Threading.Thread.Sleep(2000)

                ' Starting killSwitchTimer here means killTimer is normally already 0 when
                ' finishTimedUpdate calls renameBuild, so the install phase does not wait again.
                killSwitchTimer.Enabled = True
                killSwitchTimer.Interval = 1500

                Dim currentFilePath As String = Application.StartupPath & "\UPDATEs\UPDATE_" & versionNum & ".ZIP"
                Dim tmpPath As String = Application.StartupPath & "\UPDATEs\" & versionNum & "\"
                ' CreateDirectory does nothing if the folder exists, so a repeated run reuses the
                ' same folder.
                Directory.CreateDirectory(tmpPath)

                extractFile(currentFilePath, tmpPath)


                ProgressBar1.Value = ProgressBar1.Value + 1
                Me.Show()
                count = count + 1
            Next
        Catch ex As Exception
            ' Records the exception text as the note of this run's start row, matched on facility,
            ' date and time, then closes the form.
            MsgBox(ex.ToString)
            Dim errorDetail As String = ex.ToString

            query = "UPDATE versionStats SET note = @note WHERE facilityName = @facilityName AND dateStarted = @dateStarted AND timeStarted = @timeStarted"
            updateVersionsTable(query, New MySqlParameter("@note", errorDetail), New MySqlParameter("@facilityName", corporateName), New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted))

            Me.Close()

        End Try
        ' Reached after either path; this is the flag Timer1_Tick waits on.
        initialFinished = True
    End Sub

    ''' <summary>
    ''' Second half of the scheduled mode, called from Timer1_Tick. It logs its own start row, gets
    ''' the same version list again and handles each entry in turn. For each it frees the executable
    ''' name, re-extracts the zip over UPDATEs\&lt;version&gt;\, moves the new executable into
    ''' place, runs the .sql scripts and copies resources. It ends by recording success, writing a
    ''' note to the drive root and exiting the application.
    ''' </summary>
    Private Sub finishTimedUpdate()
        Dim requiredVersions As ArrayList
        Dim dateStarted As String = Format(DateAndTime.Now, "yyyy-MM-dd")
        Dim timeStarted As String = Format(DateAndTime.Now, "hh:mm:ss")
        Dim query As String = "INSERT IGNORE INTO versionStats (dateStarted, timeStarted, facilityName, note) VALUES (@dateStarted, @timeStarted, @facilityName, '')"
        Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Initializing Update...")
        statGrid.Refresh()
        requiredVersions = getRequiredVersions()
        Try
            updateVersionsTable(query, New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted), New MySqlParameter("@facilityName", corporateName))
            Dim count As Integer = 1
            For Each versionNum As String In requiredVersions

                killSwitchTimer.Enabled = True
                killSwitchTimer.Interval = 1500

                ' renameBuild must clear the name first, because File.Move fails when the
                ' destination already exists. On each later entry it removes the executable moved
                ' in by the previous one, so the last executable moved in is the one left.
                If renameBuild() Then
                    Dim currentFilePath As String = Application.StartupPath & "\UPDATEs\UPDATE_" & versionNum & ".ZIP"
                    Dim tmpPath As String = Application.StartupPath & "\UPDATEs\" & versionNum & "\"
                    Directory.CreateDirectory(tmpPath)
                    extractFile(currentFilePath, tmpPath)
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    Me.Show()

                    If File.Exists(tmpPath & "Rentazo.exe") Then
                        File.Move(tmpPath & "Rentazo.exe", Application.StartupPath & "\Rentazo.exe")
                    End If

                    ' Top level of the version folder only, so subfolders such as resources are
                    ' not searched for scripts.
                    Dim files As String() = Directory.GetFiles(tmpPath)
                    Dim sqlCon As New MySqlConnection(MasterControlstr)
                    sqlCon.Open()
                    Dim myCommand As New MySqlCommand
                    myCommand.Connection = sqlCon
                    Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Updating Database")

                    For Each fileName As String In files

                        ' Any name containing ".SQL" in any case qualifies, so "x.sql.bak" runs
                        ' too. Scripts run in the order Directory.GetFiles returns them, which is
                        ' not guaranteed sorted, with a 5 s pause after each.
                        If fileName.ToUpper.Contains(".SQL") Then
                            runSqlScript(sqlCon, fileName)
                            System.Threading.Thread.Sleep(5000)
                        End If
                    Next
                    ' Clears the KSTIMER row written by Timer1_Tick's five-minute warning once
                    ' this version's scripts are done.
                    myCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand.ExecuteNonQuery()
                    sqlCon.Close()

                    If Directory.Exists(tmpPath & "resources") Then
                        Dim di As New IO.DirectoryInfo(tmpPath & "resources")
                        ' Copies into the ImagePath read by login, recreating subfolders there.
                        Dim tdi As New IO.DirectoryInfo(ImagePath)
                        CopyAll(di, tdi)
                        ProgressBar1.Value = ProgressBar1.Value + 1
                    End If
                    Me.Show()


                Else
                    Dim sqlCon As New MySqlConnection(MasterControlstr)
                    Dim myCommand As New MySqlCommand
                    sqlCon.Open()
                    myCommand.Connection = sqlCon
                    myCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand.ExecuteNonQuery()
                    myCommand.CommandText = "INSERT INTO programline (program, crystalname) VALUES ('KSTIMER', '10')"
                    myCommand.ExecuteNonQuery()
                    sqlCon.Close()
                    System.Threading.Thread.Sleep(1500)

                    renameBuild()
                    Dim currentFilePath As String = Application.StartupPath & "\UPDATEs\UPDATE_" & versionNum & ".ZIP"
                    Dim tmpPath As String = Application.StartupPath & "\UPDATEs\" & versionNum & "\"

                    If File.Exists(tmpPath & "Rentazo.exe") Then
                        File.Move(tmpPath & "Rentazo.exe", Application.StartupPath & "\Rentazo.exe")
                    End If

                    Dim files As String() = Directory.GetFiles(tmpPath)
                    Dim sqlCon2 As New MySqlConnection(MasterControlstr)
                    Dim myCommand2 As New MySqlCommand
                    sqlCon2.Open()
                    myCommand2.Connection = sqlCon2
                    Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Updating Database")

                    For Each fileName As String In files

                        If fileName.ToUpper.Contains(".SQL") Then
                            runSqlScript(sqlCon2, fileName)
                            System.Threading.Thread.Sleep(5000)
                        End If
                    Next
                    myCommand2.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand2.ExecuteNonQuery()
                    sqlCon2.Close()

                    If Directory.Exists(tmpPath & "resources") Then
                        Dim di As New IO.DirectoryInfo(tmpPath & "resources")
                        Dim tdi As New IO.DirectoryInfo(ImagePath)
                        CopyAll(di, tdi)
                        ProgressBar1.Value = ProgressBar1.Value + 1
                    End If
                    Me.Show()

                End If

                ' Only real version numbers advance currentVersion; the _EXE entry is skipped, so
                ' the note reports the last real version.
                If versionNum.ToUpper.Contains("EXE") Then

                Else
                    currentVersion = versionNum

                End If
                count = count + 1
            Next

            Dim dateFinished As String = Format(DateAndTime.Now, "yyyy-MM-dd")
            Dim timeFinished As String = Format(DateAndTime.Now, "hh:mm:ss")
            ' Matches the row inserted at the start of this method, using its own dateStarted and
            ' timeStarted.
            query = "UPDATE versionStats SET dateFinished = @dateFinished, timeFinished = @timeFinished, note = @note WHERE facilityName = @facilityName AND dateStarted = @dateStarted AND timeStarted = @timeStarted"
            updateVersionsTable(query, New MySqlParameter("@dateFinished", dateFinished), New MySqlParameter("@timeFinished", timeFinished), New MySqlParameter("@note", "Version " & currentVersion), New MySqlParameter("@facilityName", corporateName), New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted))

            Me.statGrid.Rows.Add(timeFinished, "Update Successful")
            statGrid.Refresh()

            Dim appPath As String = Application.StartupPath
            ' Same drive-root placement as the backup note.
            Dim outputFileName As String = Mid(appPath, 1, 2) & "\RentaZo_Update.TXT"

            Dim outputFile As New StreamWriter(outputFileName)
            outputFile.WriteLine("RentaZo has been successfully updated to Version " & currentVersion & "!")
            outputFile.WriteLine("Thank you," & vbCrLf)
            outputFile.WriteLine("- Contoso Health Systems")
            outputFile.Close()
            Process.Start("notepad", """" & outputFileName & """")

            Dim myConnection As MySqlConnection = New MySqlConnection(MasterControlstr)
            Dim exitCommand As New MySqlCommand
            myConnection.Open()
            exitCommand.Connection = myConnection
            exitCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
            exitCommand.ExecuteNonQuery()
            myConnection.Close()

            ' Ends the whole application once every entry has been applied.
            Application.Exit()
        Catch ex As Exception
            ' Any failure from extraction, file moves, scripts or copying lands here. The
            ' exception text becomes the note of this run's row and the form closes; versions
            ' already applied stay in place.
            Dim errorDetail As String = ex.ToString
            MsgBox(ex.ToString)
           
            query = "UPDATE versionStats SET note = @note WHERE facilityName = @facilityName AND dateStarted = @dateStarted AND timeStarted = @timeStarted"
            updateVersionsTable(query, New MySqlParameter("@note", errorDetail), New MySqlParameter("@facilityName", corporateName), New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted))

            Me.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Immediate mode runs one pass per entry: download, free the executable name, extract, install
    ''' the executable, run the .sql scripts and copy resources. It then records success, writes the
    ''' note and exits. Scheduled mode splits these steps between startTimedUpdate and
    ''' finishTimedUpdate, so this code has matching copies in both.
    ''' </summary>
    Private Sub updateButton_Click(sender As Object, e As EventArgs) Handles updateButton.Click

        Dim requiredVersions As ArrayList
        Dim dateStarted As String = Format(DateAndTime.Now, "yyyy-MM-dd")
        Dim timeStarted As String = Format(DateAndTime.Now, "hh:mm:ss")
        Dim query As String = "INSERT IGNORE INTO versionStats (dateStarted, timeStarted, facilityName, note) VALUES (@dateStarted, @timeStarted, @facilityName, '')"
        Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Initializing Update...")
        statGrid.Refresh()
        requiredVersions = getRequiredVersions()
        Try
            updateVersionsTable(query, New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted), New MySqlParameter("@facilityName", corporateName))
            Dim count As Integer = 1
            For Each versionNum As String In requiredVersions

             
                System.Threading.Thread.Sleep(1000)
                Dim ftp As EnterpriseDT.Net.Ftp.FTPConnection = New EnterpriseDT.Net.Ftp.FTPConnection()
                ftp.ServerAddress = Rentazo_FTP_IP
                ftp.UserName = "ftp.contoso-health.example|ftpupdater" '<-- your username
                ftp.Password = "<FTP_PASSWORD>" '<-- your password
                ftp.Timeout = 1800000


                Try
                    ftp.Connect()
                    ftp.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
                    Dim currentDirectory As String = ftp.ServerDirectory
                    currentDirectory = ftp.ServerDirectory

                    statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Downloading Update " & count.ToString & " of " & requiredVersions.Count.ToString & " - " & versionNum)
                    statGrid.Refresh()
                    ' The progress bar moves one step before the download and one after
                    ' extraction; copying a resources folder adds another.
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    Me.Show()
                    ftp.DownloadFile(Application.StartupPath & "/UPDATEs/UPDATE_" & versionNum & ".ZIP", "UPDATE_" & versionNum & ".ZIP")

                    Try
                        ftp.Close()
                    Catch ex As Exception
                        ftp.Close(True)
                    End Try


                Catch ex As EnterpriseDT.Net.Ftp.ControlChannelIOException
                    If ftp.IsConnected Then ftp.Close(True)
                    ftp.Connect()
                    ftp.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
                    Dim currentDirectory As String = ftp.ServerDirectory
                    Try
                        ftp.ResumeTransfer()

                    Catch ex2 As Exception
                        ftp.DownloadFile(Application.StartupPath & "/UPDATEs/UPDATE_" & versionNum & ".ZIP", "UPDATE_" & versionNum & ".ZIP")
                    End Try
                    ftp.Close(True)
                End Try



                System.Threading.Thread.Sleep(2000)

                killSwitchTimer.Enabled = True
                killSwitchTimer.Interval = 1500
                ' Same ordering as the install phase: the old executable must be gone before the
                ' extracted one is moved to its name.
                If renameBuild() Then
                    Dim currentFilePath As String = Application.StartupPath & "\UPDATEs\UPDATE_" & versionNum & ".ZIP"
                    Dim tmpPath As String = Application.StartupPath & "\UPDATEs\" & versionNum & "\"
                    Directory.CreateDirectory(tmpPath)
                    extractFile(currentFilePath, tmpPath)
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    Me.Show()


                    If File.Exists(tmpPath & "Rentazo.exe") Then
                        File.Move(tmpPath & "Rentazo.exe", Application.StartupPath & "\Rentazo.exe")
                    End If

                    Dim files As String() = Directory.GetFiles(tmpPath)
                    Dim sqlCon As New MySqlConnection(MasterControlstr)
                    sqlCon.Open()
                    Dim myCommand As New MySqlCommand
                    myCommand.Connection = sqlCon
                    Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Updating Database")


                    For Each fileName As String In files

                        If fileName.ToUpper.Contains(".SQL") Then
                            runSqlScript(sqlCon, fileName)
                            System.Threading.Thread.Sleep(5000)
                        End If
                    Next
                    myCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand.ExecuteNonQuery()
                    sqlCon.Close()


                    If Directory.Exists(tmpPath & "resources") Then
                        Dim di As New IO.DirectoryInfo(tmpPath & "resources")
                        Dim tdi As New IO.DirectoryInfo(ImagePath)
                        CopyAll(di, tdi)
                        ProgressBar1.Value = ProgressBar1.Value + 1
                    End If
                    Me.Show()


                Else
                    Dim sqlCon As New MySqlConnection(MasterControlstr)
                    Dim myCommand As New MySqlCommand
                    sqlCon.Open()
                    myCommand.Connection = sqlCon
                    myCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand.ExecuteNonQuery()
                    myCommand.CommandText = "INSERT INTO programline (program, crystalname) VALUES ('KSTIMER', '10')"
                    myCommand.ExecuteNonQuery()
                    sqlCon.Close()
                    System.Threading.Thread.Sleep(1500)

                    renameBuild()
                    Dim currentFilePath As String = Application.StartupPath & "\UPDATEs\UPDATE_" & versionNum & ".ZIP"
                    Dim tmpPath As String = Application.StartupPath & "\UPDATEs\" & versionNum & "\"
                    Directory.CreateDirectory(tmpPath)

                    extractFile(currentFilePath, tmpPath)
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    Me.Show()

                    If File.Exists(tmpPath & "Rentazo.exe") Then
                        File.Move(tmpPath & "Rentazo.exe", Application.StartupPath & "\Rentazo.exe")
                    End If

                    Dim files As String() = Directory.GetFiles(tmpPath)
                    Dim sqlCon2 As New MySqlConnection(MasterControlstr)
                    Dim myCommand2 As New MySqlCommand
                    sqlCon2.Open()
                    myCommand2.Connection = sqlCon2
                    Me.statGrid.Rows.Add(Format(Date.Now, "hh:mm:ss"), "Updating Database")

                    For Each fileName As String In files
                        If fileName.ToUpper.Contains(".SQL") Then
                            runSqlScript(sqlCon2, fileName)
                            System.Threading.Thread.Sleep(5000)
                        End If
                    Next
                    myCommand2.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
                    myCommand2.ExecuteNonQuery()
                    sqlCon2.Close()

                    If Directory.Exists(tmpPath & "resources") Then
                        Dim di As New IO.DirectoryInfo(tmpPath & "resources")
                        Dim tdi As New IO.DirectoryInfo(ImagePath)
                        CopyAll(di, tdi)
                        ProgressBar1.Value = ProgressBar1.Value + 1
                    End If
                    Me.Show()

                End If
            

                ' The trailing _EXE entry leaves currentVersion at the last real version applied.
                If versionNum.ToUpper.Contains("EXE") Then

                Else
                    currentVersion = versionNum

                End If
                count = count + 1
            Next


            Dim dateFinished As String = Format(DateAndTime.Now, "yyyy-MM-dd")
            Dim timeFinished As String = Format(DateAndTime.Now, "hh:mm:ss")
            ' Matches only the row this click inserted, keyed by facility plus its own start date
            ' and time.
            query = "UPDATE versionStats SET dateFinished = @dateFinished, timeFinished = @timeFinished, note = @note WHERE facilityName = @facilityName AND dateStarted = @dateStarted AND timeStarted = @timeStarted"
            updateVersionsTable(query, New MySqlParameter("@dateFinished", dateFinished), New MySqlParameter("@timeFinished", timeFinished), New MySqlParameter("@note", "Version " & currentVersion), New MySqlParameter("@facilityName", corporateName), New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted))

            Me.statGrid.Rows.Add(timeFinished, "Update Successful")
            statGrid.Refresh()

            Dim appPath As String = Application.StartupPath
            Dim outputFileName As String = Mid(appPath, 1, 2) & "\RentaZo_Update.TXT"

            Dim outputFile As New StreamWriter(outputFileName)
            outputFile.WriteLine("RentaZo has been successfully updated to Version " & currentVersion & "!")
            outputFile.WriteLine("Thank you," & vbCrLf)
            outputFile.WriteLine("- Contoso Health Systems")
            outputFile.Close()
            Process.Start("notepad", """" & outputFileName & """")

            Dim myConnection As MySqlConnection = New MySqlConnection(MasterControlstr)
            Dim exitCommand As New MySqlCommand
            myConnection.Open()
            exitCommand.Connection = myConnection
            exitCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
            exitCommand.ExecuteNonQuery()
            myConnection.Close()

            Application.Exit()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim errorDetail As String = ex.ToString

            query = "UPDATE versionStats SET note = @note WHERE facilityName = @facilityName AND dateStarted = @dateStarted AND timeStarted = @timeStarted"
            updateVersionsTable(query, New MySqlParameter("@note", errorDetail), New MySqlParameter("@facilityName", corporateName), New MySqlParameter("@dateStarted", dateStarted), New MySqlParameter("@timeStarted", timeStarted))

            Me.Close()

        End Try


    End Sub


    ''' <summary>
    ''' Runs while waiting for the scheduled start. When the form is not minimized, it moves the
    ''' mouse pointer to a spot inside the form offset by the current second and minute. It also
    ''' refreshes the countdown the same way Form1_Load does. It starts the install once the time is
    ''' reached and the download phase is done. Five minutes before the start it writes a KSTIMER
    ''' row, once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Not WindowState = FormWindowState.Minimized Then
            Cursor.Position = New System.Drawing.Point(Now.Second + Location.X + 50, Now.Minute + Location.Y + 30)
        End If

        Label1.Text = "Update Will Begin in "
        Dim timeLeft As String = Math.Abs(DateDiff(DateInterval.Minute, CDate(Month(Now) & "/" & DateAndTime.Day(Now) & "/" & Year(Now) & " " & timeToStart), Now))
        Dim hoursLeft As String
        If CDbl(timeLeft) / 60 >= 1 Then
            hoursLeft = Format(CInt(timeLeft) \ 60, "00")
        Else
            hoursLeft = "00"
        End If
        timeLeft = Format(CInt(timeLeft Mod 60), "00")
        Label1.Text = Label1.Text & hoursLeft & ":" & timeLeft
        ' Same "HH:mm" string comparison as in Form1_Load.
        If Format(CDate(timeToStart), "HH:mm") <= Format(DateAndTime.Now, "HH:mm") Then
            Label1.Text = "Update Progress:"
            If initialFinished = True Then
                ' Timer1 is stopped before the install because renameBuild pumps messages; a
                ' still-enabled timer could tick inside the install and start it again.
                Timer1.Enabled = False
                finishTimedUpdate()
            End If
        End If
        ' Fires once, when now reaches the start minus five minutes, e.g. "14:25" for a "14:30"
        ' start, and killStarted prevents repeats. The row is replaced rather than added, because
        ' the DELETE runs first.
        If (Format((CDate(timeToStart)).AddMinutes(-5), "HH:mm") <= Format(DateAndTime.Now, "HH:mm")) And killStarted = False Then
            Dim myConnection As MySqlConnection = New MySqlConnection(MasterControlstr)
            Dim myCommand As New MySqlCommand
            killStarted = True
            myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandText = "DELETE FROM programline WHERE program = 'KSTIMER'"
            myCommand.ExecuteNonQuery()
            ' This row carries crystalname '5'; the update loops delete it again after each
            ' version's scripts and before exiting.
            myCommand.CommandText = "INSERT INTO programline (program, crystalname) VALUES ('KSTIMER', '5')"
            myCommand.ExecuteNonQuery()
            myConnection.Close()
        End If

    End Sub

End Class
