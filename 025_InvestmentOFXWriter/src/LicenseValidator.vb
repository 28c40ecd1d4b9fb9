' Decides whether the program may run, either as licensed or within a 30-day trial.
' ValidateLicense first gathers candidate start dates from several places: a stored setting,
' folder and file creation times, a registry value and a marker file. If no licence file sits
' beside the executable, it measures the trial from the earliest of those dates; otherwise
' FingerprintManager judges the file. Gathering dates also writes state, so later runs find the
' same earliest date: it may reset the config file's write time, creates or updates the registry
' value, and creates the marker file. Problems are reported through the optional log callback
' rather than thrown to the caller.
Imports System.IO
Imports System.Management
Imports System.Configuration
Imports System.Text.RegularExpressions

Public Class LicenseValidator
    ''' <summary>
    ''' The numeric values are set explicitly and don't follow declaration order, so compare against
    ''' named members rather than by numeric ranges.
    ''' </summary>
    Public Enum ValidationResult
        Valid = 1
        TrialActive = 3
        TrialExpired = 2
        InvalidLicense = 0
        [Error] = 9
    End Enum

    ''' <summary>
    ''' DaysRemaining is filled only by the trial path, where it can be zero or negative once the
    ''' trial has expired.
    ''' </summary>
    Public Structure ValidationResultData
        Public Result As ValidationResult
        Public Message As String
        Public DaysRemaining As Integer
        Public ErrorDetails As String

        Public Sub New(result As ValidationResult, Optional message As String = "",
                       Optional daysRemaining As Integer = 0, Optional errorDetails As String = "")
            Me.Result = result
            Me.Message = message
            Me.DaysRemaining = daysRemaining
            Me.ErrorDetails = errorDetails
        End Sub
    End Structure

    ''' <summary>
    ''' Timestamps are collected on every call, even when a licence file exists, so their writes to
    ''' the registry and marker file happen for licensed users too. Any exception escaping the steps
    ''' below becomes an Error result, with the exception text in ErrorDetails.
    ''' </summary>
    Public Shared Function ValidateLicense(Optional logCallback As Action(Of String) = Nothing) As ValidationResultData
        Try
            Dim itemList As List(Of Double) = CollectTimestamps(logCallback)

            Dim oWrap = New NorveTec.MyIP
            ' fpMigrated chooses which of the two wrapper calls supplies the string mixed into the
            ' key, and ValidateExistingLicense can set that flag, so the source switches once the
            ' flag is saved as true.
            Dim oStr As String = If(My.Settings.fpMigrated, oWrap.GetMBNew(), CStr(oWrap.GetMB))
            Dim qWrap = New NorveTec.OFXIP(oWrap.PKFunction(My.Application.Info.AssemblyName & "InvestV2", oStr))
            Dim expectedKey As String = oWrap.PKFunction(My.Application.Info.AssemblyName & "InvestV2", oStr).ToString.Trim
            Dim licenseFile As String = Path.Combine(My.Application.Info.DirectoryPath, "InvLicense.dat")

            ' Only the presence of the file chooses the path; its contents are judged later.
            If Not File.Exists(licenseFile) Then
                Return ValidateTrialPeriod(itemList, logCallback)
            Else
                Return ValidateExistingLicense(licenseFile, qWrap, expectedKey, oWrap, logCallback)
            End If
        Catch ex As Exception
            LogMessage($"Err tallanor_validation: {ex.Message}", logCallback)
            Return New ValidationResultData(ValidationResult.Error, "Validation error", 0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns dates as OLE Automation doubles, which are day counts where one unit is one day.
    ''' Source order matters, because the registry and marker steps use the minimum of what has been
    ''' collected before them. Each source has its own Try, so one failing source doesn't stop the
    ''' rest.
    ''' </summary>
    Private Shared Function CollectTimestamps(Optional logCallback As Action(Of String) = Nothing) As List(Of Double)
        Dim itemList As New List(Of Double)
        Dim oWrap = New NorveTec.MyIP

        ' 1. Config Settings
        Try
            Dim encryptedData As String = My.Settings.qScripts
            ' The stored value is either encrypted text or a plain number, 0 for no stored date
            ' (kept out, so it takes no part in the earliest date below). Its key uses the
            ' assembly name without the suffix used for the licence key.
            If IsBase64String(encryptedData) Then
                Dim oStr As String = If(My.Settings.fpMigrated, oWrap.GetMBNew(), CStr(oWrap.GetMB))
                Dim qWrap = New NorveTec.OFXIP(oWrap.PKFunction(My.Application.Info.AssemblyName, oStr))
                itemList.Add(CDbl(qWrap.DecryptData(encryptedData)))
            ElseIf CDbl(encryptedData) <> 0 Then
                itemList.Add(CDbl(encryptedData))
            End If
        Catch ex As Exception
            LogMessage($"Err reading qScripts: {ex.Message}", logCallback)
        End Try

        ' Current date
        itemList.Add(Date.Today.ToOADate)

        ' 2. Startup dates
        Try
            itemList.Add(New DirectoryInfo(Application.StartupPath).CreationTime.Date.ToOADate)
        Catch ex As Exception
            LogMessage($"Error reading directory timestamp: {ex.Message}", logCallback)
        End Try

        ' 3. User config directories
        Try
            Dim dirList As New List(Of String)
            Dim appName As String = My.Application.Info.CompanyName
            ' The company name is cut to 25 characters and spaces become underscores; a
            ' 30-character name keeps only its first 25.
            appName = appName.Substring(0, Math.Min(25, appName.Length)).Replace(" ", "_")

            Dim localPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), appName)
            If Directory.Exists(localPath) Then
                dirList.AddRange(Directory.GetDirectories(localPath, $"{My.Application.Info.AssemblyName.Replace(" ", "_")}*"))
            End If

            Dim rmacPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName)
            If Directory.Exists(rmacPath) Then
                dirList.AddRange(Directory.GetDirectories(rmacPath, $"{My.Application.Info.AssemblyName.Replace(" ", "_")}*"))
            End If

            For Each dirPath In dirList
                itemList.Add(Directory.GetCreationTime(dirPath).ToOADate)
            Next
        Catch ex As Exception
            LogMessage($"Error reading config directories: {ex.Message}", logCallback)
        End Try

        ' 4. Config file timestamps
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Try
            If File.Exists(config.FilePath) Then
                ' If the write time is not after the creation time, or is earlier than the program
                ' folder's creation, it is moved to the folder's creation time. So the value added
                ' below is never earlier than that folder's creation.
                If File.GetLastWriteTime(config.FilePath).ToOADate <= File.GetCreationTime(config.FilePath).ToOADate OrElse
                   File.GetLastWriteTime(config.FilePath).ToOADate < New DirectoryInfo(Application.StartupPath).CreationTime.ToOADate Then

                    File.SetLastWriteTime(config.FilePath, New DirectoryInfo(Application.StartupPath).CreationTime)
                End If
                itemList.Add(File.GetLastWriteTime(config.FilePath).ToOADate)
            End If
            config.Save()
        Catch ex As Exception
            LogMessage($"Err reading config timestamp: {ex.Message}", logCallback)
        End Try

        ' 5. Registry
        Try
            ' Open or create the registry key with write access
            Dim PKModifiers As Microsoft.Win32.RegistryKey =
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\PKLics", True)

            ' If the key doesn't exist, create it
            If PKModifiers Is Nothing Then
                ' A missing key is created and seeded with the earliest date found so far. The
                ' folder-creation fallback covers an empty list.
                PKModifiers = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\PKLics")
                'record the earliest date
                PKModifiers.SetValue("AppName", If(itemList.Count <= 0, New DirectoryInfo(Application.StartupPath).CreationTime.ToOADate, itemList.Min))
            Else
                'get the record
                Dim intCount As Double = CDbl(PKModifiers.GetValue("AppName", 0))
                'if more than 3 dates collected and the record is before the earliest of them
                If itemList.Count > 3 AndAlso intCount < itemList.Min Then
                    ' Reached only with more than three dates and a stored value below all of
                    ' them. For example, a stored 45000 against a collected minimum of 45100 is
                    ' rewritten to 45100, and 45000 is not added to the list.
                    PKModifiers.SetValue("AppName", itemList.Min)
                Else
                    ' Otherwise the stored value joins the list; a missing value reads as 0 and is
                    ' dropped in the clean-up below.
                    itemList.Add(intCount)
                End If
            End If
            PKModifiers.Flush()

        Catch ex As Exception
            LogMessage($"Err reading registry: {ex.Message}", logCallback)
        End Try

        ' 6. History marker
        Try
            ' The marker lives in the user's History special folder, and its creation time counts
            ' as one of the dates.
            Dim InvHistory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.History), "invest.css")

            If File.Exists(InvHistory) Then
                itemList.Add(File.GetCreationTime(InvHistory).ToOADate)
            Else
                File.WriteAllText(InvHistory, $".main {{.margin: 20px}}")
                ' A newly written marker contributes the earliest date already known instead of
                ' today, so creating it adds no new earliest date.
                itemList.Add(If(itemList.Count <= 0, Date.Today.ToOADate, itemList.Min))
            End If
        Catch ex As Exception
            LogMessage($"Err reading history marker: {ex.Message}", logCallback)
        End Try

        ' Clean up list
        itemList.RemoveAll(Function(x) x = 0)
        If itemList.Count > 0 Then
            ' Logs each date as its age in days; a date 12 days ago shows as 12.
            LogMessage($"Info: Timestamps collected: {String.Join(", ", itemList.Select(Function(x) DateDiff(DateInterval.Day, Date.FromOADate(x), Date.Today)))}", logCallback)
        End If

        Return itemList
    End Function

    ''' <summary>
    ''' The trial lasts 30 days from the earliest collected date. Examples: earliest 10 days ago
    ''' gives 20 remaining and TrialActive; exactly 30 days ago gives 0 and TrialExpired; 35 days
    ''' ago gives -5 and "expired 5 days ago".
    ''' </summary>
    Private Shared Function ValidateTrialPeriod(itemList As List(Of Double), Optional logCallback As Action(Of String) = Nothing) As ValidationResultData
        If itemList.Count = 0 Then
            Return New ValidationResultData(ValidationResult.TrialExpired, "No timestamp data available")
        End If

        Dim LDate As Double = itemList.Min
        Dim output As Long = DateDiff(DateInterval.Day, Date.FromOADate(LDate), Date.Today)
        Dim daysRemaining As Long = 30 - output

        If daysRemaining <= 0 Then
            Return New ValidationResultData(ValidationResult.TrialExpired, $"Trial expired {Math.Abs(daysRemaining)} days ago", CInt(daysRemaining))
        Else
            Return New ValidationResultData(ValidationResult.TrialActive, $"Trial: {daysRemaining} days remaining", CInt(daysRemaining))
        End If
    End Function

    ''' <summary>
    ''' FingerprintManager alone decides validity here. The key and wrapper arguments are passed in
    ''' but not read.
    ''' </summary>
    Private Shared Function ValidateExistingLicense(licenseFile As String, qWrap As NorveTec.OFXIP,
                                              expectedKey As String, oWrap As NorveTec.MyIP,
                                              Optional logCallback As Action(Of String) = Nothing) As ValidationResultData

        Try
            Using fpManager As New FingerprintManager()
                Dim fpResult = fpManager.ValidateLicenseFile(licenseFile, My.Application.Info.AssemblyName)

                If fpResult.IsValid Then
                    ' A file already in the newer format only needs the saved flag set, so the
                    ' migration below is skipped.
                    If fpResult.RequiresMigrationFlag Then
                        My.Settings.fpMigrated = True
                        My.Settings.Save()
                        LogMessage("License was already using enhanced fingerprint - migration flag updated.", logCallback)
                    End If
                    ' Check if migration needed
                    If Not My.Settings.fpMigrated Then
                        Dim migResult = fpManager.MigrateLicenseFile(licenseFile, My.Application.Info.AssemblyName)
                        If migResult.Success Then
                            LogMessage($"License migrated to enhanced security. Backup: {migResult.BackupPath}", logCallback)
                        Else
                            LogMessage($"Migration warning: {migResult.ErrorMessage}", logCallback)
                        End If
                    End If
                    Return New ValidationResultData(ValidationResult.Valid, "Licensed")
                Else
                    Return New ValidationResultData(ValidationResult.InvalidLicense, fpResult.ErrorMessage)
                End If
            End Using

        Catch ex As Exception
            LogMessage($"Error validating license file: {ex.Message}", logCallback)
            Return New ValidationResultData(ValidationResult.Error, "License file error", 0, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Accepts only text whose trimmed length is a multiple of four, made of letters, digits, plus
    ''' and slash, with at most three '=' at the end. "QUJD" passes; "12345" fails on length.
    ''' </summary>
    Private Shared Function IsBase64String(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        s = s.Trim()
        Return (s.Length Mod 4 = 0) AndAlso Regex.IsMatch(s, "^[a-zA-Z0-9\+/]*={0,3}$")
    End Function

    ''' <summary>
    ''' A missing callback makes logging a no-op, so every caller may omit it.
    ''' </summary>
    Private Shared Sub LogMessage(message As String, Optional logCallback As Action(Of String) = Nothing)
        If logCallback IsNot Nothing Then
            logCallback(message)
        End If
    End Sub

End Class
