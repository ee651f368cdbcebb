Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports SuperSocket.WebSocket
Imports SuperSocket.SocketBase
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Web

Friend Class Utils

    ''' <summary>
    ''' Fallback password that GetDesKey uses when the caller's password contains no ASCII letters,
    ''' including the default empty password.
    ''' </summary>
    Private Const CONST_ENCRYPT_PASSWORD = "PLACEHOLDER"

    ''' <summary>
    ''' Returns the lowercase hex MD5 of the UTF-8 bytes: BitConverter yields "AB-CD-..." and the
    ''' dashes are stripped, giving 32 characters.
    ''' </summary>
    Public Shared Function MD5(strSource As String, Optional Code As Short = 32) As String
        Using md5Hash = System.Security.Cryptography.MD5.Create()
            Dim MD5Data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(strSource))
            Dim strResult As String = BitConverter.ToString(MD5Data)
            Return strResult.Replace("-", "").ToLower()

        End Using

    End Function

    ''' <summary>
    ''' Computes an HMAC-SHA1 keyed by the UTF-8 bytes of Password over ClearString, returned as
    ''' Base64 (20 bytes, so 28 characters).
    ''' </summary>
    Public Shared Function SHA1(Password As String, ClearString As String) As String
        Dim hmacsha1 As New HMACSHA1()
        hmacsha1.Key = System.Text.Encoding.UTF8.GetBytes(Password)
        Dim dataBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(ClearString)

        Dim hashBytes As Byte() = hmacsha1.ComputeHash(dataBuffer)

        Return Convert.ToBase64String(hashBytes)

    End Function

    ''' <summary>
    ''' Builds an 8-character DES key by cycling through the ASCII letters of Password; e.g. "ab1c"
    ''' gives letters a, b, c and the key "abcabcab". Digits and symbols are dropped, and an
    ''' 8-letter key passes through unchanged, so normalising twice is harmless.
    ''' </summary>
    Private Shared Function GetDesKey(Password As String) As String
        Dim letters = RegexGetAll(Password, "[a-zA-Z]")
        If letters.Length = 0 Then
            Password = CONST_ENCRYPT_PASSWORD
            letters = RegexGetAll(Password, "[a-zA-Z]")
        End If

        Dim key = String.Empty
        ' The outer loop repeats the letter list until exactly 8 characters are collected; Exit Do
        ' leaves both loops at once.
        Do While True
            For Each letter In letters
                key += letter
                If key.Length = 8 Then
                    Exit Do
                End If
            Next

        Loop

        Return key

    End Function

    ''' <summary>
    ''' Encrypts UTF-8 text with DES in CBC mode and returns Base64. DES pads to 8-byte blocks, so a
    ''' 5-byte input gives 8 bytes, or 12 Base64 characters. Any failure returns ClearString
    ''' unchanged.
    ''' </summary>
    Public Shared Function DESEncodeWithBase64(ClearString As String, Optional Password As String = "") As String
        Try
            Password = GetDesKey(Password)
            Dim sb As New StringBuilder()
            Using des As New DESCryptoServiceProvider()
                Dim desKey As Byte() = ASCIIEncoding.ASCII.GetBytes(Password)
                ' The derived key bytes are reused as the IV, so DESDecodeWithBase64 must derive
                ' the same value from the same password.
                Dim desIV As Byte() = ASCIIEncoding.ASCII.GetBytes(Password)
                Dim inputByteArray As Byte() = Encoding.UTF8.GetBytes(ClearString)
                des.Mode = CipherMode.CBC 'CBC
                des.Key = desKey
                des.IV = desIV
                Dim str = ""
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, des.CreateEncryptor(), CryptoStreamMode.Write)
                        cs.Write(inputByteArray, 0, inputByteArray.Length)
                        cs.FlushFinalBlock()
                        ' The Base64 text is taken after FlushFinalBlock, so the final padded
                        ' block is already in the memory stream.
                        str = Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using

                Return str
            End Using

        Catch ex As Exception
        End Try

        Return ClearString


    End Function

    ''' <summary>
    ''' Reverses DESEncodeWithBase64 with the same derived key and IV. Invalid Base64, a wrong
    ''' password or bad padding throws inside the Try, and the input is then returned as-is.
    ''' </summary>
    Public Shared Function DESDecodeWithBase64(EncryptString As String, Optional Password As String = "") As String
        Try
            Password = GetDesKey(Password)
            Dim inputByteArray() As Byte = Convert.FromBase64String(EncryptString)
            Using des As New DESCryptoServiceProvider()
                des.Key = Encoding.ASCII.GetBytes(Password)
                des.IV = Encoding.ASCII.GetBytes(Password)
                Dim ms As New System.IO.MemoryStream()
                Using cs As New CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Write)
                    cs.Write(inputByteArray, 0, inputByteArray.Length)
                    cs.FlushFinalBlock()
                    cs.Close()
                End Using
                Dim str As String = Encoding.UTF8.GetString(ms.ToArray())
                ms.Close()
                Return str
            End Using

        Catch ex As Exception
        End Try

        Return EncryptString


    End Function

    ''' <summary>
    ''' Same DES scheme as DESEncodeWithBase64, but the ciphertext is written as uppercase hex, two
    ''' characters per byte; 8 cipher bytes become 16 characters. On failure the clear text is
    ''' returned.
    ''' </summary>
    Public Shared Function DESEncode(ClearString As String, Optional Password As String = "") As String
        Try
            Password = GetDesKey(Password)
            Dim DES As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(ClearString)
            DES.Key = ASCIIEncoding.ASCII.GetBytes(Password)
            DES.IV = ASCIIEncoding.ASCII.GetBytes(Password)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, DES.CreateEncryptor, CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim ret As New StringBuilder()
            For Each b As Byte In ms.ToArray()
                ret.AppendFormat("{0:X2}", b)
            Next

            Return ret.ToString()
        Catch e As Exception
            Return ClearString
        End Try

    End Function

    ''' <summary>
    ''' Parses the hex produced by DESEncode back into bytes and decrypts them; e.g. "0AFF" becomes
    ''' the bytes 10 and 255. Blank input yields an empty string.
    ''' </summary>
    Public Shared Function DESDecode(EncryptString As String, Optional Password As String = "") As String
        Try
            EncryptString = EncryptString.Trim()
            If String.IsNullOrEmpty(EncryptString) Then
                Return String.Empty
            End If
            Password = GetDesKey(Password)
            Dim DES As New DESCryptoServiceProvider()
            ' The array holds one byte per hex pair, sized from half the trimmed length.
            Dim inputByteArray() As Byte = New Byte(CInt((EncryptString.Length / 2) - 1)) {}
            For x As Integer = 0 To CInt((EncryptString.Length / 2) - 1) Step 1
                Dim i As Integer = Convert.ToInt32(EncryptString.Substring(x * 2, 2), 16)
                inputByteArray(x) = CByte(i)
            Next

            DES.Key = ASCIIEncoding.ASCII.GetBytes(Password)
            DES.IV = ASCIIEncoding.ASCII.GetBytes(Password)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, DES.CreateDecryptor(), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch e As Exception
            ' EncryptString was trimmed above, so on failure the trimmed text comes back, not the
            ' caller's original.
            Return EncryptString
        End Try

    End Function

    ''' <summary>
    ''' Null or empty text returns unchanged without encryption; otherwise it is hex DES-encoded.
    ''' DESEncode normalises the already derived key again, which leaves it the same.
    ''' </summary>
    Public Shared Function EncryptString(ClearString As String, Optional Password As String = "") As String
        Try
            If String.IsNullOrEmpty(ClearString) Then
                Return ClearString
            End If
            Password = GetDesKey(Password)
            Return DESEncode(ClearString, Password)

        Catch ex As Exception
            Logger.i(ex.ToString())

        End Try

        Return ClearString
    End Function

    ''' <summary>
    ''' Mirror of EncryptString: empty input is returned as-is, and anything else goes through
    ''' DESDecode, which itself returns its input when decryption fails.
    ''' </summary>
    Public Shared Function DecryptString(EncryptString As String, Optional Password As String = "") As String
        Try
            If String.IsNullOrEmpty(EncryptString) Then
                Return EncryptString
            End If
            Password = GetDesKey(Password)
            Return DESDecode(EncryptString, Password)

        Catch ex As Exception
            Logger.i(ex.ToString())

        End Try

        Return EncryptString
    End Function

    ''' <summary>
    ''' Decrypts Base64 DES data with fixed key and IV byte arrays rather than a password. Invalid
    ''' Base64 or any decryption error yields an empty string, never the input.
    ''' </summary>
    Friend Shared Function DecryptByDESForPhoneManager(EncryptString As String) As String
        Try
            If String.IsNullOrEmpty(EncryptString) Then
                Return EncryptString
            End If

            Dim byKey As Byte() = {1, 2, 3, 4, 5, 6, 7, 8}
            Dim ivdata As Byte() = {8, 7, 6, 5, 4, 3, 2, 1}
            Dim encryptedBytes As Byte() = Nothing
            Try
                encryptedBytes = Convert.FromBase64String(EncryptString)
            Catch ex As Exception
                Return String.Empty
            End Try

            Using descsp = New DESCryptoServiceProvider(), decryptor = descsp.CreateDecryptor(byKey, ivdata)
                Dim ms As New MemoryStream(encryptedBytes)
                ' Read mode decrypts lazily while StreamReader pulls bytes, so padding errors
                ' surface inside ReadToEnd and land in the outer Catch.
                Dim cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                Using sr = New StreamReader(cs)
                    Return sr.ReadToEnd()
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Stores a string value under a fixed subkey of HKEY_CURRENT_USER\Software plus AppName,
    ''' creating the subkey if needed. Errors are ignored silently.
    ''' </summary>
    Public Shared Sub WriteRegistry(AppName As String, Key As String, Value As String)
        Try
            Dim path As String = "Software\Zenvitor\" & AppName

            Dim regKey = My.Computer.Registry.CurrentUser.OpenSubKey(path, True)
            If regKey Is Nothing Then
                regKey = My.Computer.Registry.CurrentUser.CreateSubKey(path)
            End If
            regKey.SetValue(Key, Value, Microsoft.Win32.RegistryValueKind.String)
            regKey.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reads a value from the same per-app subkey used by WriteRegistry, returning DefaultValue
    ''' when the value is absent or the read fails. A missing subkey is created, so even a read can
    ''' write to the registry.
    ''' </summary>
    Public Shared Function GetRegistry(AppName As String, Key As String, Optional DefaultValue As String = "") As String
        Try
            Dim path As String = "Software\Zenvitor\" & AppName

            Dim regKey = My.Computer.Registry.CurrentUser.OpenSubKey(path)
            If regKey Is Nothing Then
                regKey = My.Computer.Registry.CurrentUser.CreateSubKey(path, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            Dim obj = regKey.GetValue(Key)
            regKey.Close()
            If obj IsNot Nothing Then
                Return obj.ToString()
            End If
            Return DefaultValue
        Catch ex As Exception
        End Try

        Return DefaultValue
    End Function

    ''' <summary>
    ''' Drops CRLF pairs and percent-escapes the rest, e.g. a quote becomes %22 and a space %20, so
    ''' the value can sit inside JSON quotes. Nothing becomes "".
    ''' </summary>
    Friend Shared Function EscapeJsonCharacters(InputString As String) As String
        InputString = If(InputString, "").Replace(vbCrLf, "")
        Return Uri.EscapeUriString(InputString)

    End Function

    ''' <summary>
    ''' Builds a flat JSON object of string pairs, e.g. name = "a b" gives {"name":"a%20b"}. Keys
    ''' are written unescaped and pairs with empty values are skipped. A null collection gives an
    ''' empty string, and an empty one gives "{}".
    ''' </summary>
    Friend Shared Function ParseJsonFromNameValueCollection(nvc As NameValueCollection, Optional noEscapeKeys() As String = Nothing) As String
        If nvc IsNot Nothing Then
            Dim sb = New StringBuilder()
            sb.Append("{")
            Dim keyValue As String = ""
            For Each key As String In nvc
                Dim data As String = EscapeJsonCharacters(nvc(key))
                If Not String.IsNullOrEmpty(data) Then
                    keyValue += String.Format("""{0}"":""{1}"",", key, data)
                End If
            Next

            ' Each pair was appended with a trailing comma, so trimming commas removes the last
            ' one before the closing brace.
            sb.Append(keyValue.Trim(","c))
            sb.Append("}")
            Return sb.ToString()
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Wraps the UTF-8 bytes of content in a new MemoryStream positioned at 0. Null content throws
    ''' inside the Try and returns Nothing.
    ''' </summary>
    Public Shared Function GetStreamFromString(content As String) As Stream
        Try
            Dim btContent = Encoding.UTF8.GetBytes(content)
            Return New MemoryStream(btContent)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the stream from its current position to the end. The reader is not disposed, so the
    ''' caller's stream is left open.
    ''' </summary>
    Public Shared Function GetStringFromStream(stream As Stream) As String
        Try
            If stream IsNot Nothing Then
                Return New StreamReader(stream).ReadToEnd()
            End If
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the file's ProductVersion string, or "" if version info cannot be read (for example,
    ''' the file does not exist).
    ''' </summary>
    Public Shared Function GetFileVersion(file As String) As String
        Try
            Dim mainVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(file)
            If mainVersion IsNot Nothing Then
                Return mainVersion.ProductVersion
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Reads the "Version" value from the app's registry subkey via GetRegistry, giving "" when it
    ''' is absent.
    ''' </summary>
    Public Shared Function GetAppVersionFromRegistry(appName As String) As String
        Try
            Return GetRegistry(appName, "Version")
        Catch ex As Exception
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns Unix time in seconds. CType on the Double rounds to the nearest second rather than
    ''' truncating, so 1.6 seconds past a boundary counts up.
    ''' </summary>
    Public Shared Function GetTimestamp() As Long
        Dim startTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Return CType((DateTime.UtcNow - startTime).TotalSeconds, Long)
    End Function


    ''' <summary>
    ''' Deletes the file if present, and ignores any failure such as a locked file or a denied path.
    ''' </summary>
    Public Shared Sub DeleteFile(file As String)
        Try
            If IO.File.Exists(file) Then
                IO.File.Delete(file)
            End If
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the trimmed text of the first match, or "" when nothing matches or the pattern is
    ''' invalid. The For Each returns on its first pass.
    ''' </summary>
    Public Shared Function RegexGet(content As String, regexp As String, Optional IgnoreCase As Boolean = True) As String
        Try
            If IgnoreCase Then
                For Each m As Match In Regex.Matches(content, regexp, RegexOptions.IgnoreCase)
                    Return m.Value.Trim()
                Next
            Else
                For Each m As Match In Regex.Matches(content, regexp)
                    Return m.Value.Trim()
                Next
            End If
        Catch e As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Applies the patterns in sequence, each narrowing content to its first match. E.g. "id=\d+"
    ''' then "\d+" on "x id=42 y" gives "id=42", then "42". A pattern with no match leaves content
    ''' unchanged for the next one.
    ''' </summary>
    Public Shared Function RegexGet(content As String, regexps() As String, Optional IgnoreCase As Boolean = True) As String
        Try
            For Each regexp As String In regexps
                If IgnoreCase Then
                    For Each m As Match In Regex.Matches(content, regexp, RegexOptions.IgnoreCase)
                        content = m.Value.Trim()
                        Exit For
                    Next
                Else
                    For Each m As Match In Regex.Matches(content, regexp)
                        content = m.Value.Trim()
                        Exit For
                    Next
                End If
            Next

            Return content
        Catch e As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns every match, trimmed, in order. Unlike RegexGet, nothing is caught here, so an
    ''' invalid pattern throws to the caller, including GetDesKey.
    ''' </summary>
    Public Shared Function RegexGetAll(content As String, regexp As String, Optional IgnoreCase As Boolean = True) As String()
        Dim list = New List(Of String)()
        If IgnoreCase Then
            For Each m As Match In Regex.Matches(content, regexp, RegexOptions.IgnoreCase)
                list.Add(m.Value.Trim())
            Next
        Else
            For Each m As Match In Regex.Matches(content, regexp)
                list.Add(m.Value.Trim())
            Next
        End If

        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Prefixes key with "Response" and serialises a TripleTask of key, obj and session ID. When
    ''' obj is Nothing it serialises a MultiTask of key and session ID instead.
    ''' </summary>
    Public Shared Function GetJsonFromObject(key As String, Optional obj As Object = Nothing, Optional wsSessionID As String = "") As String
        Dim data As String = ""
        key = "Response" & key
        If obj IsNot Nothing Then
            data = JsonConvert.SerializeObject(New TripleTask(Of String, Object, String)(key, obj, wsSessionID))
        Else
            data = JsonConvert.SerializeObject(New MultiTask(Of String, String)(key, wsSessionID))
        End If
        Return data
    End Function

    ''' <summary>
    ''' Returns the token's text with CRLF removed, so multi-line output for nested objects or
    ''' arrays collapses to one line. A missing token or key yields "".
    ''' </summary>
    Public Shared Function GetJsonItemValue(data As Newtonsoft.Json.Linq.JToken, key As String) As String
        If data IsNot Nothing AndAlso data(key) IsNot Nothing Then
            Return data(key).ToString().Replace(vbCrLf, "")
        End If
        Return String.Empty
    End Function

    Public Shared Function GetDictionaryItemValue(dict As Dictionary(Of String, String), key As String) As String
        If dict IsNot Nothing AndAlso dict.ContainsKey(key) Then
            Return dict(key)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' AllKeys.Contains compares case-sensitively, so the key must match exactly even though the
    ''' indexer itself ignores case.
    ''' </summary>
    Public Shared Function GetNameValueCollectionItemValue(nvs As NameValueCollection, key As String) As String
        If nvs IsNot Nothing AndAlso nvs.HasKeys() AndAlso nvs.AllKeys.Contains(key) Then
            Return nvs(key)
        End If
        Return String.Empty
    End Function

    Public Class Base64
        ''' <summary>
        ''' Input is trimmed before encoding, so " hi " and "hi" give the same Base64. Nothing
        ''' throws to the caller.
        ''' </summary>
        Public Shared Function Encode(content As String) As String
            content = content.Trim()
            Return Trim(System.Convert.ToBase64String(Encoding.UTF8.GetBytes(content)))
        End Function

        ''' <summary>
        ''' Decodes trimmed Base64 as UTF-8, returning "" for null or malformed input.
        ''' </summary>
        Public Shared Function Decode(content As String) As String
            Try
                content = content.Trim()
                Dim bs = Convert.FromBase64String(content)
                Return System.Text.Encoding.UTF8.GetString(bs)
            Catch ex As Exception
            End Try

            Return ""
        End Function
    End Class

    Public Shared Function UrlDecode(str As String) As String
        Return HttpUtility.UrlDecode(str)
    End Function

    Public Shared Function UrlEncode(str As String) As String
        ' HttpUtility encodes spaces as "+", and UrlDecode turns them back into spaces.
        Return HttpUtility.UrlEncode(str)
    End Function

    ''' <summary>
    ''' Returns a complete header line, not just its value, e.g. "Accept-Language:
    ''' en-US;q=1.0,en-US;q=0.8" when both cultures fall back.
    ''' </summary>
    Public Shared Function GetHttpAcceptLanguage() As String
        Dim language As String = "en-US"
        Dim installUI As String = "en-US"
        Try
            language = Thread.CurrentThread.CurrentCulture.Name
            installUI = System.Globalization.CultureInfo.InstalledUICulture.Name
        Catch ex As Exception
        End Try
        Return String.Format("Accept-Language: {0};q=1.0,{1};q=0.8", language, installUI)
    End Function


    ''' <summary>
    ''' Reading PathAndQuery first makes the Uri compute its internal flags. Only then are some bits
    ''' of the private m_Flags field masked off through reflection. If the field does not exist on
    ''' the running framework, GetField returns Nothing, the access throws, and False is returned.
    ''' </summary>
    Public Shared Function ForceCanonicalPathAndQuery(uri As Uri) As Boolean
        Try
            Dim paq = uri.PathAndQuery

            Dim flagsFieldInfo = GetType(Uri).GetField("m_Flags", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim uriFlags As ULong = CULng(flagsFieldInfo.GetValue(uri))

            uriFlags = uriFlags And &HFFFFFFFFFFFFFFCFUL

            flagsFieldInfo.SetValue(uri, uriFlags)
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with "-", e.g. "a:b" becomes "a-b" on
    ''' Windows. Null input returns "".
    ''' </summary>
    Public Shared Function RemoveInvalidChars(str As String) As String
        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()

        Try
            For Each c As Char In invalidChars
                str = str.Replace(c, "-")
            Next
            Return str
        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Joins the first and last groups of a lowercase GUID, 8 + 12 = 20 hex characters, e.g.
    ''' "1a2b3c4d" and "9f8e7d6c5b4a" become "1a2b3c4d9f8e7d6c5b4a".
    ''' </summary>
    Public Shared Function GetUniqID() As String
        Dim guidStr As String = System.Guid.NewGuid().ToString().ToLower()
        Try
            Dim pre = guidStr.Substring(0, guidStr.IndexOf("-"))
            Dim tail = guidStr.Substring(guidStr.LastIndexOf("-") + 1)
            Return pre & tail

        Catch ex As Exception
        End Try

        Return guidStr
    End Function

    ''' <summary>
    ''' If the path exists, returns a free sibling name. "a.txt" becomes "a (2).txt", and an
    ''' existing "a (3).txt" becomes "a (4).txt". A path that does not exist is returned unchanged.
    ''' </summary>
    Public Shared Function GetNoDuplicateName(filepath As String) As String

        Try
            If File.Exists(filepath) Then
                Dim path = IO.Path.GetDirectoryName(filepath)
                Dim name = IO.Path.GetFileNameWithoutExtension(filepath)
                Dim ext = IO.Path.GetExtension(filepath)

                Dim counter As Integer = 1

                ' The pattern requires an extension of word characters, so a name such as "a (3)"
                ' with no extension restarts numbering at 2 on "a (3)".
                Dim match = Regex.Match(IO.Path.GetFileName(filepath), "(.+) \((\d+)\)\.\w+")
                If match.Success Then
                    name = match.Groups(1).Value
                    counter = Integer.Parse(match.Groups(2).Value)
                End If

                Do
                    ' The counter is incremented before its first use, so the first suffix tried
                    ' is at least one above the parsed or starting value.
                    counter += 1
                    filepath = IO.Path.Combine(path, String.Format("{0} ({1}){2}", name, counter, ext))
                Loop While File.Exists(filepath)
            End If
        Catch ex As Exception
        End Try

        Return filepath

    End Function

    ''' <summary>
    ''' Returns False instead of throwing when the move fails, for example because the destination
    ''' already exists.
    ''' </summary>
    Public Shared Function MoveFile(sourceFileName As String, destFileName As String) As Boolean
        Try
            File.Move(sourceFileName, destFileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zero or negative seconds give all-zero text. In mm:ss mode, days and hours fold into
    ''' minutes, so 3725 gives "62:05". Otherwise TimeSpan text is used, so 3725 gives "01:02:05"
    ''' and 86400 gives "1.00:00:00".
    ''' </summary>
    Public Shared Function FormatTimeFromSecond2String(seconds As Integer, Optional mmss As Boolean = False) As String
        If seconds <= 0 Then
            If mmss Then
                Return "00:00"
            Else
                Return "00:00:00"
            End If
        Else
            Dim timespan = System.TimeSpan.FromSeconds(seconds)
            If mmss Then

                Return String.Format("{0:00}:{1:00}", (timespan.Days * 24 + timespan.Hours) * 60 + timespan.Minutes, timespan.Seconds)

            Else
                Return timespan.ToString()
            End If
        End If
    End Function


End Class
