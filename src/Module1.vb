' Restores a program's rapor data and configuration from an encrypted backup file, run as a
' console tool that takes the backup file and the target folder as its two arguments. Main checks
' for elevation and arguments, waits for the main application's process to exit, calls
' RestoreFromBackup, and relaunches the main application if the restore succeeds.
' RestoreFromBackup validates the backup and decrypts it into a unique temporary folder. It then
' checks that both data folders are present, moves the current data aside, copies the extracted
' data in, and deletes the moved-aside copies only after that. Every failure path waits for a key
' press and then exits with code 1.
Imports System.IO
Imports System.Security.Principal

Module Module1
    Private Const APP_NAME As String = "PAUDRestorer v1.0"
    ''' <summary>
    ''' File name looked for beside this tool and in the current directory when the main application
    ''' is relaunched after a successful restore.
    ''' </summary>
    Private Const MAIN_APP_NAME As String = "RaporPAUD.exe"

    ''' <summary>
    ''' args(0) is the backup file and args(1) is the folder that receives the rapor data; any
    ''' further arguments are ignored.
    ''' </summary>
    Sub Main(args As String())
        Console.Title = APP_NAME
        Console.ForegroundColor = ConsoleColor.White
        Console.Clear()

        ShowHeader()

        ' Check if running as administrator
        If Not IsRunningAsAdministrator() Then
            ' Elevation is required before anything else runs, because the restore writes to the
            ' target path and deletes old data there.
            ShowError("PAUDRestorer harus dijalankan sebagai Administrator!")
            ShowInfo("Aplikasi akan melakukan restart otomatis dengan privileges Administrator...")

            ' PauseAndExit ends the process, so nothing after this point runs for a non-elevated
            ' user.
            PauseAndExit(1)
            Return
        End If

        ShowSuccess("Running as Administrator - OK!")
        Console.WriteLine()

        Try
            ' Get arguments: backup_file_path and target_restore_path
            If args.Length < 2 Then
                ' With fewer than two arguments the tool cannot tell the source from the target,
                ' so it stops before touching any file.
                ShowError("Invalid arguments!")
                Console.WriteLine("Usage: PAUDRestorer.exe ""backup_file"" ""target_path""")
                Console.WriteLine()
                Console.WriteLine("Press any key to exit...")
                Console.ReadKey()
                Environment.Exit(1)
                Return
            End If

            ' Trimming quote characters handles arguments such as "C:\Data\", which Windows
            ' command-line parsing turns into C:\Data" with a trailing quote; trimming leaves
            ' C:\Data\.
            Dim backupFilePath As String = args(0).Trim(""""c)
            Dim targetPath As String = args(1).Trim(""""c)

            ShowInfo($"Backup File: {backupFilePath}")
            ShowInfo($"Target Path: {targetPath}")
            Console.WriteLine()

            ' Check if backup file exists
            If Not File.Exists(backupFilePath) Then
                ShowError($"Backup file not found: {backupFilePath}")
                PauseAndExit(1)
                Return
            End If

            ' Wait for main application to close
            ShowInfo("Waiting for main application to close...")
            ' This returns after at most about 30 seconds even if the process is still running,
            ' and the two-second sleep that follows gives the closed process time to release its
            ' file handles.
            WaitForMainAppToClose()

            ' Additional wait to ensure files are released
            System.Threading.Thread.Sleep(2000)

            ShowInfo("Starting restore process...")
            Console.WriteLine()

            ' Perform restore
            Dim restoreSuccess As Boolean = RestoreFromBackup(backupFilePath, targetPath)

            ' A successful restore relaunches the main application and exits with code 0; a failed
            ' restore keeps the window open so the errors can be read.
            If restoreSuccess Then
                ShowSuccess("Restore completed successfully!")
                Console.WriteLine()

                ' Launch main application
                LaunchMainApplication()

                ' Wait a moment before closing
                ShowInfo("Process completed. Exiting...")
                System.Threading.Thread.Sleep(2000)
                Environment.Exit(0)
            Else
                ShowError("Restore failed!")
                PauseAndExit(1)
            End If
        Catch ex As Exception
            ' Exceptions thrown outside RestoreFromBackup land here, for example from the file
            ' check or the wait loop, and the stack trace is printed for diagnosis.
            ShowError($"Fatal error: {ex.Message}")
            Console.WriteLine()
            Console.WriteLine("Stack trace:")
            Console.WriteLine(ex.StackTrace)
            PauseAndExit(1)
        End Try
    End Sub

    ' Check if running with administrator privileges
    Private Function IsRunningAsAdministrator() As Boolean
        ' Any failure while reading the current Windows identity is treated as not being an
        ' administrator, so Main stops instead of running without enough rights.
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(identity)
            ' Under UAC, this is true only when the process runs with an elevated token, not
            ' merely when the user belongs to the Administrators group.
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ShowHeader()
        Console.WriteLine("========================================")
        Console.WriteLine("    PAUD Jateng - Data Restore Tool")
        Console.WriteLine("========================================")
        Console.WriteLine()
    End Sub

    Private Sub ShowInfo(message As String)
        ' Each Show helper sets a colour for its single line and resets it to white, so later
        ' plain WriteLine output stays white.
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.WriteLine($"[INFO] {message}")
        Console.ForegroundColor = ConsoleColor.White
    End Sub

    Private Sub ShowSuccess(message As String)
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine($"[SUCCESS] {message}")
        Console.ForegroundColor = ConsoleColor.White
    End Sub

    Private Sub ShowError(message As String)
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine($"[ERROR] {message}")
        Console.ForegroundColor = ConsoleColor.White
    End Sub

    Private Sub ShowProgress(message As String, percentage As Integer)
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.WriteLine($"[PROGRESS {percentage}%] {message}")
        Console.ForegroundColor = ConsoleColor.White
    End Sub

    ''' <summary>
    ''' This matches processes by name without the .exe extension, so any running process with that
    ''' name, whatever its path, keeps the loop waiting.
    ''' </summary>
    Private Sub WaitForMainAppToClose()
        Dim maxWaitTime As Integer = 30 ' Maximum 30 seconds

        For i = 0 To maxWaitTime - 1
            Dim processes = Process.GetProcessesByName("RaporPAUD")
            If processes.Length = 0 Then
                ShowInfo("Main application has closed.")
                Return
            End If
            System.Threading.Thread.Sleep(1000)

            ' The message prints when i is 0, 5, 10, 15, 20 and 25, after that many seconds of
            ' polling plus one second of sleep.
            If i Mod 5 = 0 Then
                ShowInfo($"Still waiting for main application to close... ({i}s)")
            End If
        Next

        ' After the timeout the restore goes ahead, so files that are still locked can make the
        ' later copy or move steps throw.
        ShowInfo("Proceeding with restore (timeout reached)...")
    End Sub

    Private Function RestoreFromBackup(backupFilePath As String, targetPath As String) As Boolean
        Try
            ' Validate backup file
            ShowProgress("Validating backup file...", 10)

            ' Validation runs before any temporary folder is created, so a rejected file leaves
            ' nothing behind.
            If Not CryptoHelper.ValidateBackupFile(backupFilePath) Then
                ShowError("Invalid backup file format!")
                Return False
            End If

            ' Create temporary extraction directory
            ShowProgress("Creating temporary extraction directory...", 20)
            ' The "N" format gives 32 hex digits with no hyphens, so each run extracts into its
            ' own folder and never mixes with leftovers from an earlier run.
            Dim tempExtractPath = Path.Combine(Path.GetTempPath(), "PAUDRestore_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(tempExtractPath)

            Try
                ' Decrypt and extract backup
                ShowProgress("Decrypting and extracting backup...", 40)
                CryptoHelper.ExtractEncryptedBackup(backupFilePath, tempExtractPath)

                ' Validate extracted content
                ShowProgress("Validating extracted content...", 60)
                Dim extractedRaporPath = Path.Combine(tempExtractPath, "rapor-paud-jateng")
                Dim extractedConfigPath = Path.Combine(tempExtractPath, "paudjateng-config")

                ' Both folders are checked before any existing data is moved, so a backup missing
                ' either part leaves the installed data untouched; these early returns still run
                ' the Finally cleanup.
                If Not Directory.Exists(extractedRaporPath) Then
                    ShowError("Rapor data not found in backup!")
                    Return False
                End If

                If Not Directory.Exists(extractedConfigPath) Then
                    ShowError("Configuration data not found in backup!")
                    Return False
                End If

                ' Remove old directories and files
                ShowProgress("Removing old data...", 70)

                ' Config lives under the user profile folder, while rapor data lives at the target
                ' path that the main application passes, so the two roots differ on purpose here.
                Dim userProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                Dim ConfigPath As String = Path.Combine(userProfilePath, ".paudjateng")

                ' Old data is moved aside beside its folder and deleted only once the backup's data
                ' is copied in; if a step fails before that, it is put back. A separator at the end
                ' of the target path is dropped, so old rapor data is set beside its folder, not in it.
                Dim oldDataSuffix = "." & Path.GetFileName(tempExtractPath)
                ' For example, a target of C:\Data\ with a temporary folder named
                ' PAUDRestore_ab12… gives C:\Data.PAUDRestore_ab12…, which is a sibling of the
                ' target folder.
                Dim oldRaporPath = targetPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & oldDataSuffix
                Dim oldConfigPath = ConfigPath & oldDataSuffix

                Try
                    ShowInfo($"Removing old rapor data from: {targetPath}")
                    FileHelper.ReplaceDirectory(targetPath, oldRaporPath)

                    ShowInfo($"Removing old config data from: {ConfigPath}")
                    FileHelper.ReplaceDirectory(ConfigPath, oldConfigPath)

                    ' Restore data
                    ShowProgress("Restoring rapor data...", 80)
                    ShowInfo($"Copying rapor data to: {targetPath}")
                    FileHelper.CopyDirectory(extractedRaporPath, targetPath)

                    ShowProgress("Restoring configuration data...", 90)
                    ShowInfo($"Copying config data to: {ConfigPath}")
                    FileHelper.CopyDirectory(extractedConfigPath, ConfigPath)
                Catch
                    ' The rollback moves the set-aside copies back in the same order, and the
                    ' rethrow lets the outer Catch report the error and return False.
                    FileHelper.ReplaceDirectory(oldRaporPath, targetPath)
                    FileHelper.ReplaceDirectory(oldConfigPath, ConfigPath)
                    Throw
                End Try

                ' The old copies are removed only after both copies have finished, so until then a
                ' failure can still restore them.
                FileHelper.SafeDeleteDirectory(oldRaporPath)
                FileHelper.SafeDeleteDirectory(oldConfigPath)

                ' Clean up temporary files
                ShowProgress("Cleaning up temporary files...", 95)
                ' Deleting here keeps the normal path tidy, and the Finally block repeats the
                ' deletion only if the folder still exists.
                Directory.Delete(tempExtractPath, True)

                ShowProgress("Restore completed!", 100)
                Return True

            Finally
                ' Ensure temporary directory is always cleaned up
                Try
                    ' Errors in this cleanup are swallowed so that a leftover temporary folder
                    ' cannot hide the real result of the restore or the exception that is being
                    ' reported.
                    If Directory.Exists(tempExtractPath) Then
                        Directory.Delete(tempExtractPath, True)
                    End If
                Catch ex As Exception
                    ' Ignore cleanup errors
                End Try
            End Try

        Catch ex As Exception
            ' Every exception inside the restore, including ones rethrown after rollback, becomes
            ' a False result, and Main then reports the failure.
            ShowError($"Restore error: {ex.Message}")
            Return False
        End Try
    End Function

    Private Sub LaunchMainApplication()
        Try
            ShowInfo("Launching main application...")
            ' The application folder is tried first, with the current directory as a fallback for
            ' when the tool is started from somewhere else.
            Dim mainAppPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, MAIN_APP_NAME)

            If Not File.Exists(mainAppPath) Then
                mainAppPath = Path.Combine(Environment.CurrentDirectory, MAIN_APP_NAME)
                If Not File.Exists(mainAppPath) Then
                    ShowError($"Main application not found: {MAIN_APP_NAME}")
                    ShowInfo("Please start the application manually.")
                    ' This ends the whole process with code 1 even though the data restore has
                    ' already succeeded.
                    PauseAndExit(1)
                    Return
                End If
            End If

            Dim psi As New ProcessStartInfo()
            psi.FileName = mainAppPath
            ' Shell execution together with the application's own folder as the working directory
            ' starts it as if it had been opened normally, so relative paths resolve against its
            ' install folder.
            psi.UseShellExecute = True
            psi.WorkingDirectory = Path.GetDirectoryName(mainAppPath)

            Process.Start(psi)
            ShowSuccess("Main application launched successfully!")

        Catch ex As Exception
            ShowError($"Failed to launch main application: {ex.Message}")
            ShowInfo("Please start the application manually.")
            PauseAndExit(1)
        End Try
    End Sub

    Private Sub PauseAndExit(exitCode As Integer)
        Console.WriteLine()
        Console.WriteLine("Press any key to exit...")
        Console.ReadKey()
        ' Environment.Exit terminates the process at once, so callers never continue past
        ' PauseAndExit.
        Environment.Exit(exitCode)
    End Sub
End Module
