Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Keeps every loaded INI-style file in memory as nested Hashtables and reads and writes them
''' through GetValue and SetValue. Files with .sgf or .sgfx extensions hold one Base64 AES-encrypted
''' line per text line. Before such a file is read, its SHA-512 hash is compared against the file
''' list, and the process exits on a mismatch.
''' </summary>
Friend Module RecordCache
    '仮想INIファイル。すべて読み込んだ状態にする
    Private loadedFiles As New Hashtable
    'AES暗号化用オブジェクト
    Private aes As RijndaelManaged = Nothing

	'仮想INIファイル読み込み
	'「False」が返って来たら失敗。「True」で無事
	Public Function LoadFile(ByVal fileName As String) As Boolean
		' A path already in loadedFiles returns False, so callers such as GetValue check
		' ContainsKey first and treat this False as "already loaded" rather than failure.
		If loadedFiles.ContainsKey(fileName) = True Then Return False
		If IO.File.Exists(fileName) = False Then Return False

		Dim targetVirtualIniData As Hashtable
        ' The section name starts as a placeholder; entries are only stored once a section header
        ' has set isNewSection, so lines before the first header are dropped.
        Dim sectionName As String = "None"		'セクション名
        Dim entryKey As String = "None" '実際のキー名
        Dim value As String = ""		'実際の値

		'それぞれのハッシュを宣言
		targetVirtualIniData = New Hashtable
        Dim sectionHash As New Hashtable

		' Stays False for a section name already seen, so entries under a repeated header go into
		' a Hashtable that is never attached and are discarded.
		Dim isNewSection As Boolean = False


		'仮想INIファイルに追加
		loadedFiles.Add(fileName, targetVirtualIniData)

        Dim isEncrypted As Boolean
        If Path.GetExtension(fileName).CompareTo(".sgf") = 0 _
        OrElse Path.GetExtension(fileName).CompareTo(".sgfx") = 0 Then
            isEncrypted = True
            Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
            ' The file list is checked against a fixed hash, and every other encrypted file except
            ' the settings and ranking files is checked against the list, so the list must verify
            ' first.
            If fileName.CompareTo(GameSettings.FileListPath) = 0 Then
                Dim fileListHash As String = ComputeFileHash(GameSettings.FileListPath)
                If fileListHash.CompareTo("8a5aec2fe8e24bc43a4ea781e827bb7be01ccb2f9adaf827a4e19449a382de247ed9fa9c0ca24477ef98643cd91ea457ce08244b1cfafd0d229762c924722e67") <> 0 Then
                    Environment.Exit(0)
                End If
            ElseIf baseName.CompareTo(Path.GetFileNameWithoutExtension(GameSettings.SettingFilePath)) = 0 Then
            ElseIf baseName.CompareTo(Path.GetFileNameWithoutExtension(GameSettings.RankingFilePath)) = 0 Then
            Else
                ' Calling GetValue on the file list loads it through this same method if needed;
                ' the expected hash is stored under section "SGF" keyed by the file's base name.
                If RecordCache.GetValue("SGF", baseName, "", GameSettings.FileListPath).CompareTo(ComputeFileHash(fileName)) <> 0 Then
                    MessageBox.Show("Error:" & baseName)
                    Environment.Exit(0)
                End If
            End If
        Else
            isEncrypted = False
        End If

		'ファイルオープン
		Dim sr As StreamReader = Nothing
		' The empty table was registered before this point, so a read that fails below leaves the
		' path marked as loaded with whatever sections were filled in.
		Try

			sr = New StreamReader(fileName, GameSettings.TextEncoding)
			' Peek returns -1 at end of stream, so the loop ends after the last line.
			While sr.Peek() >= 0			'ファイルが終わるまで繰り返し

                'ファイル(.ini)から、1行読み込む
                Dim line As String = sr.ReadLine()
                If isEncrypted = True Then
                    ' Each line was encrypted separately by SaveEncryptedIni, so each one decrypts
                    ' on its own; malformed Base64 throws and ends the load as a failure.
                    line = DecryptText(line)
                End If

                If line.Length > 0 Then
                    ' Requires "[" at index 0 and "]" at index 2 or later, so "[]" is not treated
                    ' as a header; text after "]" is ignored.
                    If line.IndexOf("["c) = 0 AndAlso line.IndexOf("]"c) > 1 Then


                        ' For "[Main]" the "]" is at index 5, so Substring(1, 4) yields "Main".
                        sectionName = line.Substring(1, line.IndexOf("]"c) - 1)
                        sectionHash = New Hashtable()
                        If targetVirtualIniData.ContainsKey(sectionName) = False Then
                            isNewSection = True
                            targetVirtualIniData.Add(sectionName, sectionHash)
                        Else
                            isNewSection = False
                        End If

                    ElseIf isNewSection = True AndAlso line.IndexOf("="c) > 0 Then
                        ' Splits on the first "=" only, so "a=b=c" gives key "a" and value "b=c";
                        ' the check above requires the key to be non-empty.
                        entryKey = line.Substring(0, line.IndexOf("="c))
                        value = line.Substring(line.IndexOf("="c) + 1, line.Length - line.IndexOf("="c) - 1)
                        ' A duplicate key within one section makes Add throw, which the Catch
                        ' turns into a False return.
                        sectionHash.Add(entryKey, value)
                    End If
                End If

            End While

            'ファイルクローズ
            sr.Close()

            Return True
		Catch ex As Exception
			If sr IsNot Nothing Then sr.Close()
			Return False
		End Try
	End Function

	'読み込み
	Public Function GetValue(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal filePath As String) As String
		' Loads lazily on first access; any lookup on a file that cannot be loaded returns
		' defaultValue.
		If loadedFiles.ContainsKey(filePath) = False AndAlso LoadFile(filePath) = False Then Return defaultValue

		Dim targetVirtualIniData As Hashtable = DirectCast(loadedFiles(filePath), Hashtable)
		If targetVirtualIniData.ContainsKey(section) = False Then Return defaultValue

		targetVirtualIniData = DirectCast(targetVirtualIniData(section), Hashtable)
		If targetVirtualIniData.ContainsKey(key) = False Then Return defaultValue
		' Values are stored as strings, so ToString returns the stored text unchanged.
		Return targetVirtualIniData(key).ToString
	End Function

	'書き込み
    Public Sub SetValue(ByVal section As String, ByVal key As String, ByVal value As String, ByVal filePath As String, ByVal saveNow As Boolean)
        '保存の必要があるならTrue
        Dim needsSave As Boolean = False
        '仮想INIファイルがまだ読み込まれていない場合、読み込む
        If loadedFiles.ContainsKey(filePath) = False AndAlso LoadFile(filePath) = False Then
            ' A file whose read failed part-way keeps the sections read before the failure.
            If loadedFiles.ContainsKey(filePath) = False Then loadedFiles.Add(filePath, New Hashtable())
            ' A file that could not be loaded is always written when saveNow is True, even if it
            ' ends up with only this entry.
            needsSave = True
        End If

        '対象ファイル(仮想INI)の取得
        Dim targetVirtualIniData As Hashtable = DirectCast(loadedFiles(filePath), Hashtable)

        '対象ファイルにセクションがなかったら追加
        If targetVirtualIniData.ContainsKey(section) = False Then
            targetVirtualIniData.Add(section, New Hashtable())
            needsSave = True
        End If

        targetVirtualIniData = DirectCast(targetVirtualIniData(section), Hashtable)

        'セクションの指定したエントリがなかったら追加
        If targetVirtualIniData.ContainsKey(key) = False Then
            targetVirtualIniData.Add(key, value)
            needsSave = True
        ElseIf needsSave = True Then
            targetVirtualIniData(key) = value
        ElseIf targetVirtualIniData(key).ToString.CompareTo(value) <> 0 Then
            needsSave = True
            targetVirtualIniData(key) = value
        End If

        '保存が必要な状況かつ saveNow が True の場合
        If needsSave = True AndAlso saveNow = True Then
            ' Always writes the encrypted format to filePath itself, whatever the extension.
            SaveEncryptedIni(filePath)
        End If
    End Sub

    'SetValue して保存
    Public Sub SetAndSave(ByVal section As String, ByVal key As String, ByVal value As String, ByVal filePath As String)
        SetValue(section, key, value, filePath, True)
    End Sub

    '仮想INIファイルを書き込む
    Public Sub SaveIniFile(ByVal filePath As String)
        If loadedFiles.ContainsKey(filePath) = False AndAlso LoadFile(filePath) = False Then
            If loadedFiles.ContainsKey(filePath) = False Then loadedFiles.Add(filePath, New Hashtable())
        End If

        '書き込む情報
        Try
            If Directory.Exists(GameSettings.IniFolder) = False Then
                Try
                    ' Any failure to create the folder abandons the save silently.
                    Directory.CreateDirectory(".ini")
                Catch ex As Exception
                    Return
                End Try
            End If
            ' Writes plain text to IniFolder, named after the base name with ".ini", leaving the
            ' source file untouched.
            Dim sw As New StreamWriter(Path.Combine(GameSettings.IniFolder, Path.GetFileNameWithoutExtension(filePath) & ".ini"), False, GameSettings.TextEncoding)
            Dim targetVirtualIniData As Hashtable = DirectCast(loadedFiles(filePath), Hashtable)


            Dim d As DictionaryEntry
            Dim d2 As DictionaryEntry
            Dim hash As Hashtable
            Dim output As String

            ' Sections and keys come out in Hashtable enumeration order, which need not match the
            ' order in the original file.
            For Each d In targetVirtualIniData
                hash = DirectCast(targetVirtualIniData(d.Key.ToString), Hashtable)
                output = "[" & d.Key.ToString & "]"
                sw.WriteLine(output)


                For Each d2 In hash
                    output = d2.Key.ToString & "=" & d2.Value.ToString
                    sw.WriteLine(output)
                Next

            Next

            sw.Close()
        Catch ex As Exception

        End Try

    End Sub

    '仮想INIファイルを書き込む
    Public Sub SaveEncryptedIni(ByVal filePath As String)
        If loadedFiles.ContainsKey(filePath) = False AndAlso LoadFile(filePath) = False Then
            If loadedFiles.ContainsKey(filePath) = False Then loadedFiles.Add(filePath, New Hashtable())
        End If

        '書き込む情報
        Try
            If Directory.Exists(GameSettings.DataFolder) = False Then
                Try
                    Directory.CreateDirectory(GameSettings.DataFolder)
                Catch ex As Exception
                    Return
                End Try
            End If

            ' Overwrites the file in place; False means the stream is not appended to.
            Dim sw As New StreamWriter(filePath, False, GameSettings.TextEncoding)
            Dim targetVirtualIniData As Hashtable = DirectCast(loadedFiles(filePath), Hashtable)


            Dim d As DictionaryEntry
            Dim d2 As DictionaryEntry
            Dim hash As Hashtable
            Dim output As String

            For Each d In targetVirtualIniData
                hash = DirectCast(targetVirtualIniData(d.Key.ToString), Hashtable)
                output = "[" & d.Key.ToString & "]"
                ' One ciphertext per line, matching the per-line decryption in LoadFile; Base64
                ' output contains no line breaks.
                sw.WriteLine(EncryptText(output))


                For Each d2 In hash
                    sw.WriteLine(EncryptText(d2.Key.ToString & "=" & d2.Value.ToString))
                Next

            Next

            sw.Close()
        Catch ex As Exception

        End Try

    End Sub
    '仮想INIファイルを書き込む
    Public Sub SaveIndex()
        ' Makes sure the file list is in memory before entries are added to it; the result is
        ' ignored because False may only mean it is already loaded.
        LoadFile(GameSettings.FileListPath)
        Dim list As New ArrayList
        '書き込む情報
        Dim d As DictionaryEntry
        For Each d In loadedFiles
            ' Selects only .sgf files loaded in memory that do not yet exist on disk; these are
            ' written and their fresh hashes queued for the list.
            If Path.GetExtension(d.Key.ToString).CompareTo(".sgf") = 0 AndAlso IO.File.Exists(d.Key.ToString) = False Then
                SaveEncryptedIni(d.Key.ToString)
                list.Add("SGF," & Path.GetFileNameWithoutExtension(d.Key.ToString) & "," & ComputeFileHash(d.Key.ToString) & "," & GameSettings.FileListPath)
            End If
        Next

        Dim record As String
        If list.Count > 0 Then
            For Each record In list
                ' Records are built as "section,key,hash,path" strings, so fields(0) to fields(3)
                ' map straight onto SetAndSave's arguments.
                Dim fields() As String = Split(record, ",")
                ' The settings and ranking files are never registered, matching the exemption in
                ' LoadFile.
                If fields(1).CompareTo(Path.GetFileNameWithoutExtension(GameSettings.SettingFilePath)) <> 0 _
                AndAlso fields(1).CompareTo(Path.GetFileNameWithoutExtension(GameSettings.RankingFilePath)) <> 0 Then
                    SetAndSave(fields(0), fields(1), fields(2), fields(3))
                End If
            Next
            ' The list is written before its own hash is computed on the next line, so the stored
            ' hash matches the bytes on disk.
            SaveEncryptedIni(GameSettings.FileListPath)
            SetAndSave("List", Path.GetFileNameWithoutExtension(GameSettings.FileListPath), ComputeFileHash(GameSettings.FileListPath), System.IO.Path.Combine(Application.StartupPath, "このファイルは削除すること.ini"))
        End If

    End Sub

    ''' <summary>
	''' SHA512によるハッシュ値の生成
	''' </summary>
	''' <param name="filePath"></param>
	''' <returns></returns>
	Public Function ComputeFileHash(ByVal filePath As String) As String
		' Returns "" for a missing or unreadable file instead of throwing.
		If File.Exists(filePath) = True Then
            Try
                Dim fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim sha As New System.Security.Cryptography.SHA512Managed()

                Dim bs As Byte() = sha.ComputeHash(fs)
                fs.Close()
                Dim result As New System.Text.StringBuilder()
                For Each b As Byte In bs
                    ' SHA-512 yields 64 bytes, so the result is 128 lowercase hex characters.
                    result.Append(b.ToString("x2"))
                Next
                Return result.ToString()
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' 暗号化する
    ''' </summary>
    Public Function EncryptText(ByVal str As String) As String
        '気を利かせて自動生成
        If aes Is Nothing Then InitAes()

        Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        Dim encrypt As ICryptoTransform = aes.CreateEncryptor()

        ' The whole string is one final block, so padding is applied and the ciphertext length
        ' rounds up to the block size.
        Dim encBytes As Byte() = encrypt.TransformFinalBlock(strBytes, 0, strBytes.Length)
        encrypt.Dispose()

        Return Convert.ToBase64String(encBytes)
    End Function

    ''' <summary>
    ''' 暗号化する
    ''' </summary>
    Public Function EncryptFile(ByVal readFilePath As String, ByVal writeFilePath As String) As Boolean
        If File.Exists(readFilePath) = False Then Return False
        Dim writeFolder As String = Path.GetDirectoryName(writeFilePath)
        ' A bare file name has an empty directory part, which skips folder creation.
        If writeFolder <> "" AndAlso IO.Directory.Exists(writeFolder) = False Then Directory.CreateDirectory(writeFolder)
        '気を利かせて自動生成
        If aes Is Nothing Then InitAes()

        Try
            Dim destFile As New FileStream(writeFilePath, FileMode.Create, FileAccess.Write)
            Dim encrypt As ICryptoTransform = aes.CreateEncryptor(aes.Key, aes.IV)
            Dim cse As New CryptoStream(destFile, encrypt, CryptoStreamMode.Write)

            Dim readFile As New FileStream(readFilePath, FileMode.Open, FileAccess.Read)
            Dim buffer As Byte() = New Byte(1023) {}
            Dim readLen As Integer
            Do
                readLen = readFile.Read(buffer, 0, buffer.Length)
                If readLen = 0 Then Exit Do
                cse.Write(buffer, 0, readLen)
            Loop

            readFile.Close()
            ' Closing the CryptoStream flushes the final padded block, so it must happen before
            ' destFile is closed.
            cse.Close()
            encrypt.Dispose()
            destFile.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 復号化して画像を読み込む
    ''' </summary>
    Public Function LoadBitmap(ByVal readFilePath As String) As Bitmap
        If File.Exists(readFilePath) = False Then
            Environment.Exit(0)
            Return New Bitmap(1, 1)
        End If
        ' Encrypted images are verified against the file list's "SGI" section before decryption; a
        ' mismatch exits the process.
        If GetValue("SGI", Path.GetFileNameWithoutExtension(readFilePath), "", GameSettings.FileListPath).CompareTo(ComputeFileHash(readFilePath)) <> 0 Then
            Environment.Exit(0)
            Return New Bitmap(1, 1)
        End If
        '気を利かせて自動生成
        If aes Is Nothing Then InitAes()

		Try
			Dim sourceFile As New FileStream(readFilePath, FileMode.Open, FileAccess.Read)
			Dim decrypt As ICryptoTransform = aes.CreateDecryptor(aes.Key, aes.IV)
			Dim cse As New CryptoStream(sourceFile, decrypt, CryptoStreamMode.Read)

            Dim newBitmap As Bitmap
            Dim ms As New MemoryStream()
            Dim readBytes As Byte() = New Byte(1023) {}
			Dim readSize As Integer
			Do
                readSize = cse.Read(readBytes, 0, readBytes.Length)
                If readSize = 0 Then Exit Do
                ms.Write(readBytes, 0, readSize)
            Loop
            ' The decrypted bytes are buffered in memory first so Bitmap can read them from a
            ' seekable stream.
            newBitmap = New Bitmap(ms)
            ms.Close()
            cse.Close()
            decrypt.Dispose()
            sourceFile.Close()
            Return newBitmap
        Catch ex As Exception
            ' Any decryption or image-format failure ends the process instead of returning a
            ' placeholder.
            Environment.Exit(0)
            Return New Bitmap(1, 1)
        Finally
		End Try
	End Function

	''' <summary>
	''' 復号化
	''' </summary>
	Public Function DecryptText(ByVal str As String) As String
		'気を利かせて自動生成
        If aes Is Nothing Then InitAes()

        ' Outside the Try, so invalid Base64 propagates to the caller.
        Dim strBytes As Byte() = System.Convert.FromBase64String(str)
        Dim decrypt As ICryptoTransform = aes.CreateDecryptor()
        Dim decBytes As Byte()
        Try
            decBytes = decrypt.TransformFinalBlock(strBytes, 0, strBytes.Length)
        Catch ex As Exception
            ' A failed decryption yields an empty string, which LoadFile skips as a blank line
            ' after the message box is shown.
            decBytes = System.Text.Encoding.UTF8.GetBytes("")
            MessageBox.Show(str & vbCrLf & ex.ToString)
        End Try

        decrypt.Dispose()

        Return System.Text.Encoding.UTF8.GetString(decBytes)
    End Function

    '暗号化するためのIVとパスワード Rfc2898DeriveBytesで強化
    Private Sub InitAes()
        ' Created once and shared by all encrypt and decrypt calls; every method calls this lazily
        ' when aes is Nothing.
        aes = New RijndaelManaged()
        Dim salt As Byte() = System.Text.Encoding.UTF8.GetBytes("SALT_PLACEHOLDER")
        Dim keyDerivation As New Security.Cryptography.Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", salt)
        keyDerivation.IterationCount = 1000
        ' RijndaelManaged defaults to a 256-bit key and a 128-bit block, so this takes 32 bytes
        ' for the key.
        aes.Key = keyDerivation.GetBytes(aes.KeySize \ 8)
        ' Continues from the same derivation stream, so the IV is the next 16 bytes after the key
        ' and is the same on every run.
        aes.IV = keyDerivation.GetBytes(aes.BlockSize \ 8)
	End Sub
End Module
