Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace BELREDOR.OMCommon

    ''' <summary>
    ''' Helpers shared by the server: one char maps to one byte (ISO-8859-1), the error log and the
    ''' chat log.
    ''' </summary>
    Public Module Func
        ''' <summary>
        ''' ISO-8859-1 maps each byte value 0 to 255 to the char with the same code, so
        ''' BytesToString followed by StringToBytes gives back the same bytes; for example, byte
        ''' 0xE9 becomes 'é' and then 0xE9 again.
        ''' </summary>
        Private ReadOnly _latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
        ''' <summary>
        ''' AppendFile and ChatLog share this lock, so writes to the same file from different
        ''' threads do not overlap, and a chat folder is created together with its append.
        ''' </summary>
        Private ReadOnly _fileLock As New Object

        Public Function StringToBytes(ByVal s As String) As Byte()
            Return _latin1.GetBytes(s)
        End Function

        Public Function BytesToString(ByVal b() As Byte) As String
            Return _latin1.GetString(b)
        End Function

        ''' <summary>
        ''' Decodes count bytes starting at index, one char per byte, so the result has exactly
        ''' count chars.
        ''' </summary>
        Public Function BytesToString(ByVal b() As Byte, ByVal index As Integer, ByVal count As Integer) As String
            Return _latin1.GetString(b, index, count)
        End Function

        ''' <summary>
        ''' Appends one time-stamped line to ls.log in the current folder.
        ''' </summary>
        Public Sub AppendFile(ByVal msg As String)
            ' Any failure to write the log is swallowed, so callers, including ChatLog's error
            ' path, never see an exception from here.
            Try
                SyncLock _fileLock
                    ' The path is built from the current directory on every call, so the log
                    ' follows the process's working folder at that moment; each line is the local
                    ' time, a space, the message and CRLF.
                    File.AppendAllText(Path.Combine(Environment.CurrentDirectory, "ls.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg & vbCrLf)
                End SyncLock
            Catch
            End Try
        End Sub

        Public Sub Write_Msg(ByVal msg As String)
            Console.WriteLine(msg)
            ' The console write happens first and is outside AppendFile's error handling.
            AppendFile(msg)
        End Sub

        ''' <summary>
        ''' Appends a CSV row (time, from, to, message) to ChatLogPath\yyyyMMdd\userhost.csv while
        ''' logging is on.
        ''' </summary>
        Public Sub ChatLog(ByVal userHost As String, ByVal fromName As String, ByVal toName As String, ByVal msg As String)
            ' While gCHATLOG is False, nothing is written and no folder is created.
            If Not gCHATLOG Then Exit Sub
            Try
                ' The folder gets one name per local day under gCHATLOGPATH. Now is read here and
                ' again for the row time, so a row written just at midnight can land in the
                ' earlier day's folder.
                Dim folder As String = gCHATLOGPATH & "\" & Now.ToString("yyyyMMdd")
                ' Each field is quoted, so commas and quotes inside a name or message stay in one
                ' column; for example, say "hi", x becomes "say ""hi"", x".
                Dim row As String = CsvField(Now.ToString("HH:mm:ss")) & "," & CsvField(fromName) & "," & CsvField(toName) & "," & CsvField(msg) & vbCrLf
                SyncLock _fileLock
                    ' CreateDirectory does nothing when the folder already exists, so it is called
                    ' on every row.
                    Directory.CreateDirectory(folder)
                    ' Rows are appended as ISO-8859-1, one byte per char, to one file per userHost
                    ' per day, built from userHost as given.
                    File.AppendAllText(folder & "\" & userHost & ".csv", row, _latin1)
                End SyncLock
            Catch ex As Exception
                ' A failure here goes to ls.log instead of reaching the caller.
                AppendFile("*** Error in ChatLog: " & ex.Message)
            End Try
        End Sub

        Public Sub ChatLog(ByVal m As LogMessage)
            ' UserName becomes the file-name part of the chat log path.
            ChatLog(m.UserName, m.FromName, m.ToName, m.Message)
        End Sub

        Private Function CsvField(ByVal s As String) As String
            ' Doubles every quote and then wraps the whole text in quotes.
            Return """" & Replace(s, """", """""") & """"
        End Function

        Public Function Compress(ByVal s As String) As Byte()
            Using ms As New MemoryStream
                ' This stream writes raw Deflate with no zlib or gzip header. It must be disposed
                ' before ms.ToArray so its last block is flushed, which is why ToArray sits
                ' outside this Using. MemoryStream.ToArray still works after disposing closes ms.
                Using z As New Compression.DeflateStream(ms, Compression.CompressionMode.Compress)
                    Dim b() As Byte = StringToBytes(s)
                    z.Write(b, 0, b.Length)
                End Using
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>
        ''' Returns bytes; BytesToString turns them back into the text given to Compress. Data that
        ''' is not valid raw Deflate makes the stream throw, and nothing here catches it.
        ''' </summary>
        Public Function Decompress(ByVal b() As Byte) As Byte()
            Using z As New Compression.DeflateStream(New MemoryStream(b), Compression.CompressionMode.Decompress), ms As New MemoryStream
                z.CopyTo(ms)
                Return ms.ToArray
            End Using
        End Function

        Public Class LogMessage
            Public Property UserName As String
            Public Property FromName As String
            Public Property ToName As String
            Public Property Message As String
        End Class
    End Module

    ''' <summary>
    ''' AES-CBC with a key and an initial vector made from two texts.
    ''' </summary>
    Public Class Packet
        ''' <summary>
        ''' A 32-byte SHA-256 digest, so any key text gives an AES-256 key.
        ''' </summary>
        Private ReadOnly _key() As Byte
        ''' <summary>
        ''' A 16-byte MD5 digest, matching the 16-byte block size that AES needs for the initial
        ''' vector.
        ''' </summary>
        Private ReadOnly _iv() As Byte

        Public Sub New(ByVal key As String, ByVal iv As String)
            Using sha As SHA256 = SHA256.Create, md5 As MD5 = MD5.Create
                _key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
                _iv = md5.ComputeHash(Encoding.UTF8.GetBytes(iv))
            End Using
        End Sub

        Public Function Pack(ByVal b() As Byte) As Byte()
            ' Aes.Create defaults to CBC with PKCS7 padding, so the output length is the input
            ' length rounded up to the next multiple of 16; 5 bytes give 16 and 16 bytes give 32.
            Using aes As Aes = Aes.Create, t As ICryptoTransform = aes.CreateEncryptor(_key, _iv)
                Return t.TransformFinalBlock(b, 0, b.Length)
            End Using
        End Function

        ''' <summary>
        ''' Data that does not decrypt gives a single zero byte.
        ''' </summary>
        Public Function UnPack(ByVal b() As Byte) As Byte()
            ' Any decryption failure, such as a wrong key, bad padding or a length that is not a
            ' multiple of 16, becomes {0}. A plaintext that really is one zero byte looks the same
            ' as a failure.
            Try
                Using aes As Aes = Aes.Create, t As ICryptoTransform = aes.CreateDecryptor(_key, _iv)
                    Return t.TransformFinalBlock(b, 0, b.Length)
                End Using
            Catch ex As Exception
                Return New Byte() {0}
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Option values kept encrypted in ls.cfg, as Base64 text.
    ''' </summary>
    Public Module modSettingEnc
        Public Function EncryptStr(ByVal s As String, ByVal key As String) As String
            If String.IsNullOrEmpty(s) Then Return String.Empty
            ' The same text makes both the key and the initial vector; they differ because SHA-256
            ' and MD5 hash it differently. For example, "abc" is 3 bytes, which encrypt to 16
            ' bytes, which become 24 Base64 chars.
            Return Convert.ToBase64String(New Packet(key, key).Pack(Encoding.UTF8.GetBytes(s)))
        End Function

        ''' <summary>
        ''' Empty or unreadable text gives an empty string.
        ''' </summary>
        Public Function DecryptStr(ByVal s As String, ByVal key As String) As String
            If String.IsNullOrEmpty(s) Then Return String.Empty
            Try
                Dim b() As Byte = New Packet(key, key).UnPack(Convert.FromBase64String(s))
                ' This is UnPack's failure marker.
                If b.Length = 1 AndAlso b(0) = 0 Then Return String.Empty
                Return Encoding.UTF8.GetString(b)
            Catch ex As FormatException
                Return String.Empty
            End Try
        End Function
    End Module

    ''' <summary>
    ''' The settings file: one Name=Value line per option.
    ''' </summary>
    Public Class ConfigOpt
        ''' <summary>
        ''' Set by Initialize and written to by Store, so Initialize must run first.
        ''' </summary>
        Private Shared _path As String
        ''' <summary>
        ''' Names compare without case, so "Port" and "PORT" are one option. This dictionary is also
        ''' the lock for every member.
        ''' </summary>
        Private Shared ReadOnly _options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub Initialize(ByVal path As String)
            SyncLock _options
                _path = path
                ' A second Initialize drops the old options. A missing file leaves the set empty
                ' but keeps the path, so Store creates the file.
                _options.Clear()
                If Not File.Exists(path) Then Exit Sub
                For Each line As String In File.ReadAllLines(path)
                    ' Splits at the first '=', so a value may itself contain '='. "Key = a=b"
                    ' gives name "Key" and value " a=b": the name is trimmed but the value is not.
                    ' Lines with no '=' or a leading '=' are skipped, and a later duplicate name
                    ' wins.
                    Dim i As Integer = line.IndexOf("="c)
                    If i > 0 Then _options(line.Substring(0, i).Trim) = line.Substring(i + 1)
                Next
            End SyncLock
        End Sub

        Public Shared Function GetOption(ByVal name As String, ByVal defaultValue As String) As String
            SyncLock _options
                Dim value As String = Nothing
                If _options.TryGetValue(name, value) Then Return value
                Return defaultValue
            End SyncLock
        End Function

        Public Shared Sub SetOption(ByVal name As String, ByVal value As String)
            SyncLock _options
                ' Changes stay in memory until Store.
                _options(name) = value
            End SyncLock
        End Sub

        Public Shared Sub Store()
            SyncLock _options
                ' Rewrites the whole file from the dictionary, so skipped lines are not kept and
                ' the order is the dictionary's own. Each name keeps the case it had when first
                ' stored.
                File.WriteAllLines(_path, _options.Select(Function(o) o.Key & "=" & o.Value))
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' A dictionary whose every call holds one lock, so that threads can share it.
    ''' </summary>
    Public Class SafeDictionary(Of TKey, TValue)
        ''' <summary>
        ''' This dictionary is also the lock object and is never handed out; Copy returns a new
        ''' list.
        ''' </summary>
        Private ReadOnly _items As New Dictionary(Of TKey, TValue)

        Public Sub Add(ByVal key As TKey, ByVal value As TValue)
            SyncLock _items
                ' A duplicate key throws ArgumentException, which is why User.AddFileSendQueue
                ' removes the key first.
                _items.Add(key, value)
            End SyncLock
        End Sub

        Public Function Remove(ByVal key As TKey) As Boolean
            SyncLock _items
                Return _items.Remove(key)
            End SyncLock
        End Function

        Public Function ContainsKey(ByVal key As TKey) As Boolean
            SyncLock _items
                Return _items.ContainsKey(key)
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(ByVal key As TKey) As TValue
            Get
                SyncLock _items
                    ' A missing key throws KeyNotFoundException, which User.GetFileRouter catches.
                    ' ContainsKey followed by Item is two separate locks, not one atomic step.
                    Return _items(key)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _items
                    Return _items.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' A copy of the values, taken under the lock.
        ''' </summary>
        Public ReadOnly Property Values As List(Of TValue)
            Get
                Return Copy()
            End Get
        End Property

        Public Function Copy() As List(Of TValue)
            SyncLock _items
                ' The snapshot does not change with the dictionary, so callers can remove entries
                ' while looping over it, as User.Dispose and AnonymousConnections.Dispose do.
                Return New List(Of TValue)(_items.Values)
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock _items
                _items.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
