Imports System.IO

''' <summary>
''' Makes and checks the licence file. A file holds its key encrypted with that key, where the key
''' is built from the product name and the machine fingerprint as LicenseValidator builds it: the
''' enhanced fingerprint (GetMBNew) or the older one (GetMB).
''' </summary>
Public Class FingerprintManager
    Implements IDisposable

    ''' <summary>
    ''' The one source of the machine fingerprints and of the key function; every method that builds
    ''' a key goes through it.
    ''' </summary>
    Private ReadOnly oWrap As New NorveTec.MyIP

    ''' <summary>
    ''' ErrorMessage is set only when IsValid is False; RequiresMigrationFlag can be True only for a
    ''' match on the enhanced key.
    ''' </summary>
    Public Structure LicenseCheck
        Public IsValid As Boolean
        Public RequiresMigrationFlag As Boolean
        Public ErrorMessage As String
    End Structure

    ''' <summary>
    ''' BackupPath is set only when Success is True.
    ''' </summary>
    Public Structure MigrationOutcome
        Public Success As Boolean
        Public BackupPath As String
        Public ErrorMessage As String
    End Structure

    Public ReadOnly Property EnhancedFingerprint As String
        Get
            ' Nothing is cached: each read calls GetMBNew again.
            Return oWrap.GetMBNew()
        End Get
    End Property

    Public Function GenerateLicenseKey(productName As String, enhanced As Boolean) As String
        ' enhanced picks GetMBNew; otherwise GetMB is turned into a string. Either one goes to
        ' PKFunction together with productName.
        Return oWrap.PKFunction(productName, If(enhanced, oWrap.GetMBNew(), CStr(oWrap.GetMB)))
    End Function

    Public Function CreateLicenseFile(licPath As String, productName As String) As Boolean
        Try
            ' The "InvestV2" suffix is added here and in ValidateLicenseFile, so both build the
            ' same key. Any existing file is overwritten, and any exception gives False.
            File.WriteAllText(licPath, Seal(GenerateLicenseKey(productName & "InvestV2", True)))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ValidateLicenseFile(licPath As String, productName As String) As LicenseCheck
        Try
            ' Trim lets a file with a trailing newline or spaces still match.
            Dim content As String = File.ReadAllText(licPath).Trim
            ' The enhanced key is tried first; the older key is built only when that one does not
            ' match.
            If content = Seal(GenerateLicenseKey(productName & "InvestV2", True)) Then
                ' A file on the enhanced fingerprint while the setting still says otherwise.
                Return New LicenseCheck With {.IsValid = True, .RequiresMigrationFlag = Not My.Settings.fpMigrated}
            ElseIf content = Seal(GenerateLicenseKey(productName & "InvestV2", False)) Then
                ' A match on the older fingerprint is valid, and RequiresMigrationFlag stays
                ' False.
                Return New LicenseCheck With {.IsValid = True}
            End If
            Return New LicenseCheck With {.ErrorMessage = "The license file does not belong to this machine."}
        Catch ex As Exception
            ' A missing or unreadable file ends here with IsValid False and the exception's
            ' message.
            Return New LicenseCheck With {.ErrorMessage = ex.Message}
        End Try
    End Function

    Public Function MigrateLicenseFile(licPath As String, productName As String) As MigrationOutcome
        Try
            Dim backup As String = licPath & ".bak"
            ' The copy is made before the rewrite, so the old file survives if the write fails;
            ' True replaces an earlier backup.
            File.Copy(licPath, backup, True)
            If Not CreateLicenseFile(licPath, productName) Then Return New MigrationOutcome With {.ErrorMessage = "The license file could not be written."}
            ' The setting changes only after the new file is written, so a failed write leaves it
            ' as it was.
            My.Settings.fpMigrated = True
            My.Settings.Save()
            Return New MigrationOutcome With {.Success = True, .BackupPath = backup}
        Catch ex As Exception
            Return New MigrationOutcome With {.ErrorMessage = ex.Message}
        End Try
    End Function

    Private Shared Function Seal(key As String) As String
        ' The key is both the cipher's key and the data that is encrypted.
        Using qWrap As New NorveTec.OFXIP(key)
            Return qWrap.EncryptData(key)
        End Using
    End Function

    ''' <summary>
    ''' Nothing is released here, and oWrap is not disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
