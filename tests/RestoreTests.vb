''' <summary>
''' Runs the built PAUDRestorer.exe with mono as the main application starts it, in a fresh folder
''' per test that serves as HOME and TMPDIR. The tests of one class run one after another, so
''' the wait test's RaporPAUD process meets no other run.
''' </summary>
Public Class RestoreTests
    Implements IDisposable

    ''' <summary>
    ''' Each test class instance gets its own root under the system temp folder, and the GUID in "N"
    ''' format adds 32 hex digits with no hyphens, so two runs never share folders.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "PAUDRestorerTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly appFolder As String = Path.Combine(root, "app")
    Private ReadOnly homeFolder As String = Path.Combine(root, "home")
    Private ReadOnly tempFolder As String = Path.Combine(root, "tmp")
    ''' <summary>
    ''' raporFolder and configFolder sit under homeFolder, and only raporFolder is passed to the
    ''' tool, so the tests expect the tool to find configFolder through HOME.
    ''' </summary>
    Private ReadOnly documentsFolder As String = Path.Combine(homeFolder, "Documents")
    Private ReadOnly raporFolder As String = Path.Combine(documentsFolder, "Rapor PAUD Jateng")
    Private ReadOnly configFolder As String = Path.Combine(homeFolder, ".paudjateng")
    Private ReadOnly toolPath As String = Path.Combine(appFolder, "PAUDRestorer.exe")
    ''' <summary>
    ''' Each Run overwrites exitCode, so a test must read it after its RunTool and before any later
    ''' Run.
    ''' </summary>
    Private exitCode As Integer

    Public Sub New()
        Directory.CreateDirectory(appFolder)
        Directory.CreateDirectory(homeFolder)
        Directory.CreateDirectory(tempFolder)
        ' The tool is copied into appFolder so that a RaporPAUD.exe placed beside it, as in the
        ' launch test, is the one it starts.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "PAUDRestorer.exe"), toolPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Standard error is not redirected, so only standard output comes back as the string the
    ''' assertions search.
    ''' </summary>
    Private Function Run(workingDirectory As String, fileName As String, ParamArray arguments As String()) As String
        Dim psi As New ProcessStartInfo(fileName, arguments) With {
            .WorkingDirectory = workingDirectory,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True
        }
        ' HOME and TMPDIR point the tool's home and temp folders into root, which lets tests look
        ' for leftover PAUDRestore_* folders in tempFolder.
        psi.Environment("HOME") = homeFolder
        psi.Environment("TMPDIR") = tempFolder

        Using started = Process.Start(psi)
            ' Closing input at once gives end of input to a tool that reads from the console,
            ' instead of leaving it waiting.
            started.StandardInput.Close()
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe while the test waits for it to end.
            Dim output = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            exitCode = started.ExitCode
            Return output
        End Using
    End Function

    Private Function RunTool(ParamArray arguments As String()) As String
        ' The working directory is root, not appFolder, so the launch test shows the tool finds
        ' RaporPAUD.exe by its own location.
        Return Run(root, "mono", {toolPath}.Concat(arguments).ToArray())
    End Function

    Private Shared Sub WriteFile(filePath As String, contents As String)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, contents)
    End Sub

    ' Zips the folders as the main application lays them out, then encrypts the ZIP with openssl
    ' unless passphrase is Nothing.
    Private Function MakeBackup(passphrase As String, Optional withConfig As Boolean = True) As String
        ' The two top-level folders mirror raporFolder and configFolder, and repeated calls reuse
        ' this folder, which is how the full-disk test's extra file ends up in the archive.
        Dim source = Path.Combine(root, "source")
        WriteFile(Path.Combine(source, "rapor-paud-jateng", "siswa.txt"), "Ani")
        WriteFile(Path.Combine(source, "rapor-paud-jateng", "Kelompok A", "nilai.txt"), "BSH")
        If withConfig Then WriteFile(Path.Combine(source, "paudjateng-config", "config.json"), "{""sekolah"":""TK Pelita""}")
        ' Zipping "." from inside source keeps entry paths relative, such as
        ' rapor-paud-jateng/siswa.txt, and writes backup.zip into root.
        Run(source, "zip", "-qr", "../backup.zip", ".")
        ' A plain ZIP lacks the 8-byte "Salted__" header, so ValidateBackupFile rejects it.
        If passphrase Is Nothing Then Return Path.Combine(root, "backup.zip")

        ' With -pbkdf2, openssl defaults to 10000 iterations of SHA-256, matching KEY_ITERATIONS
        ' and the SHA256 derivation in CryptoHelper; a wrong passphrase still yields a valid
        ' header, so it fails only at decryption.
        Run(root, "openssl", "enc", "-aes-256-cbc", "-pbkdf2", "-pass", "pass:" & passphrase, "-in", "backup.zip", "-out", "backup.enc")
        Return Path.Combine(root, "backup.enc")
    End Function

    Private Sub WriteOldData()
        WriteFile(Path.Combine(raporFolder, "lama.txt"), "old rapor")
        WriteFile(Path.Combine(configFolder, "lama.json"), "old config")
    End Sub

    Private Sub AssertOldDataUntouched()
        ' Comparing the full recursive file list shows that nothing was added, removed or renamed.
        Assert.Equal({Path.Combine(raporFolder, "lama.txt")}, Directory.GetFiles(raporFolder, "*", SearchOption.AllDirectories))
        Assert.Equal({Path.Combine(configFolder, "lama.json")}, Directory.GetFiles(configFolder, "*", SearchOption.AllDirectories))
    End Sub

    Private Sub AssertBackupRestored()
        Assert.Equal("Ani", File.ReadAllText(Path.Combine(raporFolder, "siswa.txt")))
        Assert.Equal("BSH", File.ReadAllText(Path.Combine(raporFolder, "Kelompok A", "nilai.txt")))
        Assert.Equal("{""sekolah"":""TK Pelita""}", File.ReadAllText(Path.Combine(configFolder, "config.json")))
    End Sub

    <Fact>
    Public Sub OneArgumentOnlyShowsUsage()
        Dim output = RunTool(MakeBackup("PAUDJateng-Backup"))

        Assert.Contains("[ERROR] Invalid arguments!", output)
        Assert.Contains("Usage: PAUDRestorer.exe ""backup_file"" ""target_path""", output)
        Assert.Equal(1, exitCode)
    End Sub

    <Fact>
    Public Sub MissingBackupFileIsReported()
        Dim output = RunTool(Path.Combine(root, "none.enc"), raporFolder)

        Assert.Contains($"[ERROR] Backup file not found: {Path.Combine(root, "none.enc")}", output)
        Assert.Equal(1, exitCode)
    End Sub

    <Fact>
    Public Sub UnprivilegedUserIsRefused()
        ' setpriv drops to user and group 65534 with no supplementary groups, and the tool must
        ' refuse before printing its start message.
        Dim output = Run(root, "setpriv", "--reuid=65534", "--regid=65534", "--clear-groups", "mono", toolPath, MakeBackup("PAUDJateng-Backup"), raporFolder)

        Assert.Contains("[ERROR] PAUDRestorer harus dijalankan sebagai Administrator!", output)
        Assert.DoesNotContain("Starting restore process", output)
        Assert.Equal(1, exitCode)
    End Sub

    <Fact>
    Public Sub RestoreReplacesDataAndLaunchesMainApplication()
        File.Copy(Path.Combine(AppContext.BaseDirectory, "RaporPAUD.exe"), Path.Combine(appFolder, "RaporPAUD.exe"))
        WriteOldData()

        ' A separator at the end of the target path, as a shell's completion gives it, is accepted.
        Dim output = RunTool(MakeBackup("PAUDJateng-Backup"), raporFolder & Path.DirectorySeparatorChar)

        Assert.Contains("Restore completed successfully!", output)
        AssertBackupRestored()
        Assert.False(File.Exists(Path.Combine(raporFolder, "lama.txt")))
        Assert.False(File.Exists(Path.Combine(configFolder, "lama.json")))
        ' Home must hold only Documents and .paudjateng, so the old folders that were moved aside
        ' were deleted, not left beside the restored ones.
        Assert.Equal(2, Directory.GetFileSystemEntries(homeFolder).Length)
        Assert.Equal(1, Directory.GetFileSystemEntries(documentsFolder).Length)
        ' The temporary extraction folder must be gone after a successful restore.
        Assert.Empty(Directory.GetDirectories(tempFolder, "PAUDRestore_*"))
        Assert.Contains($"RaporPAUD stand-in started in {appFolder}", output)
        Assert.Contains("Main application launched successfully!", output)
        Assert.Equal(0, exitCode)
    End Sub

    <Fact>
    Public Sub FirstRestoreWithoutMainApplicationRestoresThenReportsIt()
        ' With no RaporPAUD.exe in appFolder, the data is still restored, and only the launch
        ' fails with exit code 1.
        Dim output = RunTool(MakeBackup("PAUDJateng-Backup"), raporFolder)

        Assert.Contains("Restore completed successfully!", output)
        AssertBackupRestored()
        Assert.Contains("[ERROR] Main application not found: RaporPAUD.exe", output)
        Assert.Equal(1, exitCode)
    End Sub

    <Fact>
    Public Sub UnencryptedZipIsRejected()
        WriteOldData()
        Dim output = RunTool(MakeBackup(Nothing), raporFolder)

        Assert.Contains("[ERROR] Invalid backup file format!", output)
        Assert.Contains("[ERROR] Restore failed!", output)
        Assert.Equal(1, exitCode)
        AssertOldDataUntouched()
    End Sub

    <Fact>
    Public Sub OtherPassphraseIsARestoreError()
        WriteOldData()
        Dim output = RunTool(MakeBackup("another passphrase"), raporFolder)

        Assert.Contains("[ERROR] Restore error", output)
        Assert.Contains("[ERROR] Restore failed!", output)
        Assert.Equal(1, exitCode)
        AssertOldDataUntouched()
        ' The failure path must also remove its temporary extraction folder.
        Assert.Empty(Directory.GetDirectories(tempFolder, "PAUDRestore_*"))
    End Sub

    <Fact>
    Public Sub BackupWithoutConfigLeavesOldDataUntouched()
        WriteOldData()
        ' The missing config folder must be detected before either data folder is touched.
        Dim output = RunTool(MakeBackup("PAUDJateng-Backup", withConfig:=False), raporFolder)

        Assert.Contains("[ERROR] Configuration data not found in backup!", output)
        Assert.Equal(1, exitCode)
        AssertOldDataUntouched()
    End Sub

    <Fact>
    Public Sub FullDiskLeavesOldDataUntouched()
        ' About 1 MB of one repeated character compresses to a small archive but cannot fit in the
        ' 256 KiB home mount, so copying fails partway.
        WriteFile(Path.Combine(root, "source", "rapor-paud-jateng", "foto.txt"), New String("x"c, 1000000))
        Dim backup = MakeBackup("PAUDJateng-Backup")
        ' The tmpfs hides homeFolder's real contents, and mounting it needs root privileges.
        Run(root, "mount", "-t", "tmpfs", "-o", "size=256k", "tmpfs", homeFolder)
        Try
            WriteOldData()
            Dim output = RunTool(backup, raporFolder)

            Assert.Contains("[ERROR] Restore failed!", output)
            AssertOldDataUntouched()
            ' After the failure, only the two original folders remain, with no moved-aside or
            ' partly copied copies.
            Assert.Equal(2, Directory.GetFileSystemEntries(homeFolder).Length)
        Finally
            ' Unmounting in Finally lets Dispose delete root even when an assertion fails.
            Run(root, "umount", homeFolder)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreWaitsForRunningMainApplication()
        Dim mainApp = Path.Combine(root, "RaporPAUD")
        ' A copy of sleep named RaporPAUD runs under the process name that the tool waits on, and
        ' the argument 3 keeps it alive for three seconds.
        File.Copy("/bin/sleep", mainApp)
        Dim backup = MakeBackup("PAUDJateng-Backup")

        Using running = Process.Start(mainApp, "3")
            Dim output = RunTool(backup, raporFolder)

            Assert.Contains("Still waiting for main application to close... (0s)", output)
            Assert.Contains("Main application has closed.", output)
            Assert.Contains("Restore completed successfully!", output)
            ' Waiting here ensures the process is gone before Dispose deletes root.
            running.WaitForExit()
        End Using
    End Sub
End Class
