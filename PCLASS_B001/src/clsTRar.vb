Imports SharpCompress.Archives
Imports SharpCompress.Common

Namespace pub.Tools

    '解压RAR等压缩文件
    Public Class clsTRar
        '把压缩文件的全部内容解压到文件夹, 完成后才返回
        Public Sub UnRARSpaceFile(ByVal strArchive As String, ByVal strFolder As String)
            strArchive = strArchive.Replace("\", Path.DirectorySeparatorChar)
            strFolder = strFolder.Replace("\", Path.DirectorySeparatorChar)
            ' Creates the target folder if it is absent.
            Directory.CreateDirectory(strFolder)
            Using archive As IArchive = ArchiveFactory.Open(strArchive)
                ' ArchiveFactory detects the archive format; ExtractFullPath keeps each entry's
                ' subfolders, and Overwrite replaces files already there.
                archive.WriteToDirectory(strFolder, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
            End Using
        End Sub
    End Class

End Namespace
