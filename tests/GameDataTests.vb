Imports System.IO

''' <summary>
''' The packed game data shipped beside the program (tools/Pack, copied to the output folder).
''' </summary>
Public Class GameDataTests

    ''' <summary>
    ''' Every .sgf and .sgi the shipped FileList.sgfx lists (SGF and SGI entries, decrypted as
    ''' LoadFile reads them) is shipped, nothing else is, and each loads through RecordCache with
    ''' that FileList: a data file gives back its first key, an image decrypts to a bitmap. A
    ''' FileList or file whose hash does not match ends the process instead.
    ''' </summary>
    <Fact>
    Public Sub EveryListedFileIsShippedAndLoads()
        Dim listed As New List(Of String)
        Dim kind As String = ""
        For Each line As String In File.ReadAllLines(GameSettings.FileListPath)
            Dim text As String = RecordCache.DecryptText(line)
            If text.StartsWith("[") Then
                kind = text
            ElseIf kind = "[SGF]" Then
                listed.Add(Path.Combine(GameSettings.DataFolder, text.Split("="c)(0) & ".sgf"))
            ElseIf kind = "[SGI]" Then
                listed.Add(Path.Combine(GameSettings.ImageFolder, text.Split("="c)(0) & ".sgi"))
            End If
        Next
        Dim shipped As New List(Of String)(Directory.GetFiles(GameSettings.DataFolder, "*.sgf"))
        shipped.AddRange(Directory.GetFiles(GameSettings.ImageFolder, "*.sgi"))
        listed.Sort()
        shipped.Sort()
        Assert.Equal(shipped, listed)

        For Each file As String In listed
            If file.EndsWith(".sgf") Then
                Dim lines() As String = IO.File.ReadAllLines(file)
                Dim section As String = RecordCache.DecryptText(lines(0)).Trim("["c, "]"c)
                Dim entry() As String = RecordCache.DecryptText(lines(1)).Split(New Char() {"="c}, 2)
                Assert.Equal(entry(1), RecordCache.GetValue(section, entry(0), "(missing)", file))
            Else
                Using image As Bitmap = RecordCache.LoadBitmap(file)
                    Assert.True(image.Width > 1, file)
                End Using
            End If
        Next
    End Sub

End Class
