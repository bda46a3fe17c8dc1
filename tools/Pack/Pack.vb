Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' Packs the plain game data of src/data-src into the files the game loads, with the game's own
''' RecordCache: every *.ini into data/*.sgf (each line encrypted, as SaveEncryptedIni writes),
''' Images.txt into placeholder images/*.sgi (PNG, EncryptFile), Sounds.txt into silent
''' sound/*.sgs (WAV), and data/FileList.sgfx listing each .sgi and .sgf with its hash, as
''' SaveIndex writes it. The key and IV are fixed, so packing the same sources gives the same
''' files. Prints the FileList hash that RecordCache.LoadFile checks.
''' usage: Pack.exe [source folder] [target folder]   (defaults src/data-src and src)
''' </summary>
Module Pack

    Function Main(ByVal args() As String) As Integer
        Dim source As String = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine("src", "data-src")))
        Dim target As String = Path.GetFullPath(If(args.Length > 1, args(1), "src"))

        ' A packed file left from an earlier run would be checked against the old FileList.
        For Each folder As String In New String() {"data", "images", "sound"}
            If Directory.Exists(Path.Combine(target, folder)) Then Directory.Delete(Path.Combine(target, folder), True)
            Directory.CreateDirectory(Path.Combine(target, folder))
        Next
        GameSettings.DataFolder = Path.Combine(target, "data")
        GameSettings.FileListPath = Path.Combine(GameSettings.DataFolder, "FileList.sgfx")
        GameSettings.SettingFilePath = Path.Combine(GameSettings.DataFolder, "Setting.sgf")
        GameSettings.RankingFilePath = Path.Combine(GameSettings.DataFolder, "Ranking.sgf")

        ' images: file,width,height,cellWidth,cellHeight,ARGB colour[,stage ini whose MAP is painted]
        For Each line As String In ReadList(Path.Combine(source, "Images.txt"))
            Dim f() As String = line.Split(","c)
            Dim image As String = Path.Combine(target, "images", f(0))
            Dim png As String = image & ".png"
            Using bitmap As New Bitmap(Integer.Parse(f(1)), Integer.Parse(f(2)), PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bitmap)
                    Dim colour As Color = Color.FromArgb(Convert.ToInt32(f(5), 16))
                    g.Clear(colour)
                    If f.Length > 6 Then PaintMap(g, Path.Combine(source, f(6)))
                    Dim cellWidth As Integer = Integer.Parse(f(3)), cellHeight As Integer = Integer.Parse(f(4))
                    If cellWidth > 0 AndAlso cellHeight > 0 Then
                        Using pen As New Pen(Color.FromArgb(colour.A, colour.R \ 2, colour.G \ 2, colour.B \ 2))
                            For x As Integer = 0 To bitmap.Width - 1 Step cellWidth
                                For y As Integer = 0 To bitmap.Height - 1 Step cellHeight
                                    g.DrawRectangle(pen, x, y, cellWidth - 1, cellHeight - 1)
                                Next
                            Next
                        End Using
                    End If
                End Using
                bitmap.Save(png, ImageFormat.Png)
            End Using
            RecordCache.EncryptFile(png, image)
            File.Delete(png)
            RecordCache.SetValue("SGI", Path.GetFileNameWithoutExtension(image), RecordCache.ComputeFileHash(image), GameSettings.FileListPath, False)
        Next

        ' sounds: name,milliseconds of 8 kHz 8-bit mono silence
        For Each line As String In ReadList(Path.Combine(source, "Sounds.txt"))
            Dim f() As String = line.Split(","c)
            Dim samples As Integer = 8 * Integer.Parse(f(1))
            Using w As New BinaryWriter(File.Create(Path.Combine(target, "sound", f(0))))
                w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + samples) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
                w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(samples)
                For i As Integer = 1 To samples
                    w.Write(CByte(128))
                Next
            End Using
        Next

        ' data: each X.ini becomes data/X.sgf, read the way RecordCache.LoadFile reads (";" lines are comments)
        For Each ini As String In Directory.GetFiles(source, "*.ini")
            Dim sgf As String = Path.Combine(GameSettings.DataFolder, Path.GetFileNameWithoutExtension(ini) & ".sgf")
            Dim section As String = ""
            For Each line As String In File.ReadAllLines(ini, GameSettings.TextEncoding)
                If line.StartsWith(";") Then Continue For
                If line.IndexOf("["c) = 0 AndAlso line.IndexOf("]"c) > 1 Then
                    section = line.Substring(1, line.IndexOf("]"c) - 1)
                ElseIf section.Length > 0 AndAlso line.IndexOf("="c) > 0 Then
                    RecordCache.SetValue(section, line.Substring(0, line.IndexOf("="c)), line.Substring(line.IndexOf("="c) + 1), sgf, False)
                End If
            Next
        Next

        ' Writes every .sgf, lists them in the FileList beside the images and records its hash.
        RecordCache.SaveIndex()
        Dim record As String = Path.Combine(Application.StartupPath, "このファイルは削除すること.ini")
        Console.WriteLine("FileList hash (RecordCache.LoadFile): " & RecordCache.GetValue("List", "FileList", "", record))
        File.Delete(record)
        Return 0
    End Function

    ''' <summary>The lines of a list file without blank and ";" lines.</summary>
    Private Function ReadList(ByVal file As String) As String()
        Return Array.FindAll(IO.File.ReadAllLines(file, GameSettings.TextEncoding), Function(l) l.Trim.Length > 0 AndAlso Not l.StartsWith(";"))
    End Function

    ''' <summary>Paints the stage's [MAP] rows in 32 px cells: road, exit, anchor and blocked ground.</summary>
    Private Sub PaintMap(ByVal g As Graphics, ByVal stageIni As String)
        Dim row As Integer = 0
        For Each line As String In File.ReadAllLines(stageIni, GameSettings.TextEncoding)
            If Not line.StartsWith("Y" & row.ToString("00") & "=") Then Continue For
            Dim cells() As String = line.Substring(4).Split(","c)
            For col As Integer = 0 To cells.Length - 1
                Dim colour As Color
                Select Case cells(col)
                    Case "1", "2", "3", "4" : colour = Color.FromArgb(200, 176, 112)
                    Case "5" : colour = Color.FromArgb(192, 64, 64)
                    Case "6" : colour = Color.FromArgb(64, 96, 192)
                    Case "7" : colour = Color.FromArgb(32, 80, 32)
                    Case Else : Continue For
                End Select
                Using brush As New SolidBrush(colour)
                    g.FillRectangle(brush, col * 32, row * 32, 32, 32)
                End Using
            Next
            row += 1
        Next
    End Sub

End Module
