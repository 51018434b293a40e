Imports System.IO.Compression

''' <summary>
''' Downloads an update archive to a temporary file, extracts each entry into the running program's
''' folder, then deletes the temporary file. Extraction errors are shown per entry and recorded in
''' one flag, so later entries are still tried. Only when no error was recorded is MANDARA10.exe
''' started from that folder and the form closed. A failed download exits early with the cursor
''' restored.
''' </summary>
Public Class Form1
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        'カーソルを砂時計にする
        Me.Cursor = Cursors.WaitCursor


        Dim dirPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Dim UpdateZipFile As String = "new_mandara10.zip"

        ' GetTempFileName creates an empty file. The download overwrites it, and the same path is
        ' later opened and deleted.
        Dim tmpPath As String = System.IO.Path.GetTempFileName()

        Dim wc As New System.Net.WebClient()
        Try
            wc.DownloadFile("http://updates.example/mandara/download/" & UpdateZipFile, tmpPath)
        Catch ex As Exception

            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
            MsgBox("更新できませんでした。", MsgBoxStyle.Exclamation)
            Exit Sub
        Finally
            wc.Dispose()
        End Try

        Dim bErr As Boolean = False
        Try
            Using zip As ZipArchive = ZipFile.OpenRead(tmpPath)

                For Each entry As ZipArchiveEntry In zip.Entries
                    Try
                        Dim filePath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(dirPath, entry.FullName))
                        ' An entry such as "..\x.dll" resolves outside the program folder. Adding
                        ' the separator stops a sibling folder like "dir2" from matching the
                        ' prefix "dir". Such entries go to the per-entry catch and mark the update
                        ' as failed.
                        If Not filePath.StartsWith(dirPath & System.IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                            Throw New System.IO.IOException("展開先がフォルダーの外です: " & entry.FullName)
                        End If

                        '展開先のディレクトリが存在しない場合は、作成する
                        Dim dirToExtract As String
                        dirToExtract = System.IO.Path.GetDirectoryName(filePath)
                        If System.IO.Directory.Exists(dirToExtract) = False Then
                            MakeFolder(dirToExtract)
                        End If

                        'ディレクトリのエントリはフォルダーを作るだけにする
                        If entry.Name = "" Then Continue For
                        ' Existing files are overwritten, which replaces the installed version.
                        entry.ExtractToFile(filePath, True)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        bErr = True
                    End Try
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            bErr = True
        End Try

        Try
            ' Runs whether or not extraction failed. A delete failure is shown but is not counted
            ' as an update error.
            Kill(tmpPath)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Me.Cursor = Cursors.Default

        If bErr = False Then
            MsgBox("更新が完了しました。")

            Try
                System.Diagnostics.Process.Start(dirPath & "\MANDARA10.exe")
            Catch ex As Exception
                MsgBox("MANDARA10.exeが実行できません。", MsgBoxStyle.Exclamation)
            Finally
                'フォームを閉じる
                Me.Close()
            End Try
        Else

            MsgBox("更新できませんでした。", MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Function MakeFolder(ByVal Path As String) As Boolean

        Try
            ' CreateDirectory also creates any missing parent folders. On failure the message is
            ' shown and False is returned.
            System.IO.Directory.CreateDirectory(Path)
            MakeFolder = True
        Catch ex As Exception
            MsgBox(ex.Message)
            MakeFolder = False
        End Try
    End Function
End Class
