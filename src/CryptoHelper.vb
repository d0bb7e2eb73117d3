''' <summary>
''' Reads the backups written by the main application: a ZIP archive encrypted as
''' "openssl enc -aes-256-cbc -pbkdf2" writes it, that is "Salted__", an 8-byte salt, then the
''' AES-256-CBC ciphertext with PKCS7 padding.
''' </summary>
Module CryptoHelper
    Private Const BACKUP_PASSPHRASE As String = "PAUDJateng-Backup"
    Private Const SALT_HEADER As String = "Salted__"
    Private Const SALT_LENGTH As Integer = 8
    Private Const KEY_ITERATIONS As Integer = 10000

    ' A backup must hold more than its 16-byte header.
    Public Function ValidateBackupFile(backupFilePath As String) As Boolean
        Using input = File.OpenRead(backupFilePath)
            If input.Length <= SALT_HEADER.Length + SALT_LENGTH Then Return False

            Dim header(SALT_HEADER.Length - 1) As Byte
            input.Read(header, 0, header.Length)
            Return Text.Encoding.ASCII.GetString(header) = SALT_HEADER
        End Using
    End Function

    ''' <summary>
    ''' Key and IV are the first 48 bytes of PBKDF2-HMAC-SHA256 of the passphrase with the salt.
    ''' A wrong passphrase or a damaged file throws.
    ''' </summary>
    Public Sub ExtractEncryptedBackup(backupFilePath As String, extractPath As String)
        Using input = File.OpenRead(backupFilePath)
            Dim salt(SALT_LENGTH - 1) As Byte
            input.Position = SALT_HEADER.Length
            input.Read(salt, 0, salt.Length)

            Using keyDerivation As New Rfc2898DeriveBytes(BACKUP_PASSPHRASE, salt, KEY_ITERATIONS, HashAlgorithmName.SHA256),
                  cipher = Aes.Create()
                cipher.Key = keyDerivation.GetBytes(32)
                cipher.IV = keyDerivation.GetBytes(16)

                Using decrypted As New CryptoStream(input, cipher.CreateDecryptor(), CryptoStreamMode.Read),
                      archive As New ZipArchive(decrypted, ZipArchiveMode.Read)
                    archive.ExtractToDirectory(extractPath)
                End Using
            End Using
        End Using
    End Sub
End Module
