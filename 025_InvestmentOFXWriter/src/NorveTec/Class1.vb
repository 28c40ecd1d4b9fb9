Imports System.Management
Imports Microsoft.Win32
Namespace NorveTec
Class MyIP

    ' This function get multiple items of information of the computer to generate the unique ID for this computer 
    ' Just by replace this function, you will have your own function to generate the ID of this computer 
    Friend Function GetMB() As Object
        Dim MBString As New List(Of String)
        Dim moSearcher As ManagementObjectSearcher = Nothing

        ' Get UniqueID for processor information 
        Try
            moSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_Processor")
            For Each moItem As ManagementObject In moSearcher.Get()
                If IsNothing(moItem("ProcessorId")) = False Then
                    MBString.Add(moItem("ProcessorId"))
                End If

                If IsNothing(moItem("Name")) = False Then
                    MBString.Add(moItem("Name"))
                End If

            Next
        Catch ex As Exception
            MBString.Add("NoProc" & ex.Message.ToString)
        End Try

        ' Get UniqueID for physical partitions of computer 
        Try
            moSearcher = New ManagementObjectSearcher("SELECT * FROM win32_logicaldisk")
            For Each moItem As ManagementObject In moSearcher.Get()
                If IsNothing(moItem("VolumeSerialNumber")) = False Then
                    MBString.Add(moItem("VolumeSerialNumber"))
                End If

                If IsNothing(moItem("Size")) = False Then
                    MBString.Add(moItem("Size"))
                End If
            Next
        Catch ex As Exception
            MBString.Add("NoDisk" & ex.Message.ToString)
        End Try

        ' Get UniqueID for base-board 
        Try
            moSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")
            For Each moItem As ManagementObject In moSearcher.Get()
                If IsNothing(moItem("Manufacturer")) = False Then
                    MBString.Add(moItem("Manufacturer"))
                End If

                If IsNothing(moItem("SerialNumber")) = False Then
                    MBString.Add(moItem("SerialNumber"))
                End If
            Next
        Catch ex As Exception
            MBString.Add("NoMbrd" & ex.Message.ToString)
        End Try

        Return System.Text.RegularExpressions.Regex.Replace(String.Join(String.Empty, MBString.ToArray), "\s", String.Empty)
    End Function
    Friend Function GetMBNew() As String
        Dim identifiers As New Dictionary(Of String, String)()

        ' OS MachineGuid - always present on Windows Vista+
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)
                If key IsNot Nothing Then
                    Dim val = key.GetValue("MachineGuid")
                    If val IsNot Nothing Then
                        Dim s = val.ToString()
                        If Not String.IsNullOrWhiteSpace(s) AndAlso Not IsGenericSerial(s) Then
                            identifiers("MachineGuid") = s.Trim().ToUpperInvariant()
                        End If
                    End If
                End If
            End Using
        Catch
        End Try

        ' Physical hard disk serial - filter out USB drives (removable devices)
        Try
            Using searcher As New ManagementObjectSearcher("SELECT SerialNumber, Model, MediaType, InterfaceType, Index FROM Win32_DiskDrive WHERE MediaType = 'Fixed hard disk media'")
                Dim drives = searcher.Get().Cast(Of ManagementObject)() _
                    .OrderBy(Function(d) GetPropertyValue(d, "Index")) _
                    .ToList()

                Dim diskSerials As New List(Of String)()

                For Each drive In drives
                    Dim serial = GetPropertyValue(drive, "SerialNumber")
                    Dim interfaceType = GetPropertyValue(drive, "InterfaceType")

                    ' Skip USB drives (removable devices)
                    If String.IsNullOrWhiteSpace(interfaceType) OrElse interfaceType.IndexOf("USB", StringComparison.OrdinalIgnoreCase) = -1 Then
                        ' Only accept fixed hard disks, never USB
                        If Not String.IsNullOrWhiteSpace(serial) AndAlso Not IsGenericSerial(serial) Then
                            diskSerials.Add(serial.Trim())
                        End If
                    End If
                Next

                If diskSerials.Count > 0 Then
                    identifiers("PhysicalDiskSerial") = String.Join("|", diskSerials)
                End If
            End Using
        Catch
        End Try

        ' Motherboard serial - only accept if not generic
        Try
            Using searcher As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard")
                Dim boards = searcher.Get().Cast(Of ManagementObject)().ToList()

                If boards.Count > 0 Then
                    Dim serial = GetPropertyValue(boards(0), "SerialNumber")
                    ' Only accept if it's a real serial, not a generic placeholder
                    If Not String.IsNullOrWhiteSpace(serial) AndAlso Not IsGenericSerial(serial) Then
                        identifiers("MotherboardSerial") = serial.Trim()
                    End If
                End If
            End Using
        Catch
        End Try

        ' CPU ProcessorId as last resort (less unique but available if all else fails)
        Try
            Using searcher As New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                Dim processors = searcher.Get().Cast(Of ManagementObject)().ToList()

                If processors.Count > 0 Then
                    Dim procId = GetPropertyValue(processors(0), "ProcessorId")
                    If Not String.IsNullOrWhiteSpace(procId) Then
                        identifiers("ProcessorId") = procId.Trim()
                    End If
                End If
            End Using
        Catch
        End Try

        Return NormalizeString(String.Join(String.Empty, identifiers.Values.ToArray()))
    End Function

    Private Shared Function NormalizeString(ByVal input As String) As String
        If String.IsNullOrWhiteSpace(input) Then
            Return String.Empty
        End If
        Return System.Text.RegularExpressions.Regex.Replace(input.ToUpperInvariant(), "\s+", String.Empty)
    End Function

    Private Shared Function GetPropertyValue(ByVal obj As ManagementObject, ByVal propertyName As String) As String
        Try
            Dim value = obj(propertyName)
            If value IsNot Nothing Then
                Return value.ToString()
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Private Shared Function IsGenericSerial(ByVal serial As String) As Boolean
        ' Detect generic/placeholder serials that OEMs don't customize
        If String.IsNullOrWhiteSpace(serial) Then
            Return True
        End If

        Dim clean = serial.Trim().ToUpperInvariant()

        ' Common generic serials
        Dim generics = {"0000000000", "1111111111", "DEFAULT", "TO BE FILLED", "NOT APPLICABLE",
                       "N/A", "NONE", "FFFFFFFFFF", "00000000-0000-0000-0000-000000000000",
                       "SYSTEM SERIAL NUMBER", "CHASSIS SERIAL NUMBER", "SERIAL NUMBER"}

        For Each genericSerial In generics
            If clean.Contains(genericSerial) Then
                Return True
            End If
        Next

        Return False
    End Function

    Function PKFunction(ByVal Key As String, ByVal Value As String) As String
        Dim bKey() As Byte = (New System.Text.ASCIIEncoding).GetBytes(Key)
        Dim bText() As Byte = (New System.Text.ASCIIEncoding).GetBytes(Value)
        Dim cMD5 As New System.Security.Cryptography.HMACMD5(bKey)
        Dim bHash() As Byte = cMD5.ComputeHash(bText)
        Dim i As Integer
        Dim sHash As String = Nothing
        For i = 0 To bHash.Length - 1
            sHash = sHash + bHash(i).ToString("x").PadLeft(2, "0")
        Next
        Return sHash
    End Function
End Class

Public Class OFXIP
    Implements IDisposable

    Private TripleDes As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider

        ' Hash the key 
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Sub New()

        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash("GCheckoutAPIFX", TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub

    Sub New(ByVal key As String)

        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub

    ' Encrypt text
    <System.Reflection.Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Public Function EncryptData( _
                        ByVal plaintext As String) _
                            As String

        Try
            ' Convert the plaintext string to a byte array. 
            Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

            ' Create the stream.
            Dim ms As New System.IO.MemoryStream
            ' Create the encoder to write to the stream.
            Dim encStream As New System.Security.Cryptography.CryptoStream(ms, _
            TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
            encStream.FlushFinalBlock()

            ' Convert the encrypted stream to a printable string.
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ' Decrypt the text
    <System.Reflection.Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Public Function DecryptData( _
                        ByVal encryptedtext As String) _
                            As String

        Try
            ' Convert the encrypted text string to a byte array.
            If IsBase64String(encryptedtext) Then
                Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext.Trim())

                ' Create the stream.
                Dim ms As New System.IO.MemoryStream
                ' Create the decoder to write to the stream.
                Dim decStream As New System.Security.Cryptography.CryptoStream(ms, _
                    TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

                ' Use the crypto stream to write the byte array to the stream.
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                Try
                    decStream.FlushFinalBlock()
                Catch ex As Exception

                End Try
                ' Convert the plaintext stream to a string. 
                Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
            Else
                Return encryptedtext
            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Private Function IsBase64String(ByVal s As String) As Boolean
        s = s.Trim()
        Return (s.Length Mod 4 = 0) AndAlso System.Text.RegularExpressions.Regex.IsMatch(s, "^[a-zA-Z0-9\+/]*={0,3}$", System.Text.RegularExpressions.RegexOptions.None)
    End Function


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose( _
    ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                TripleDes.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() _
    Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
End Class
End Namespace
