Imports System.IO

Public Class TempFile

    Public Function GetGuidFileName(sExt As String) As String
        'get a Guid filename, used if we want the file to stick around

        Dim sOutputPath As String = GetTempFolderPath()

        If Not Directory.Exists(sOutputPath) Then
            Directory.CreateDirectory(sOutputPath)
        End If

        Dim sFileName As String = System.Guid.NewGuid().ToString("N") & "." & sExt
        Return sOutputPath & "\" & sFileName

    End Function

    Public Function GetTempFileName(sExt As String) As String
        'get a temp filename, that will be deleted next time some one calls this file routine

        Dim sOutputPath As String = GetTempFolderPath()

        If Not Directory.Exists(sOutputPath) Then
            Directory.CreateDirectory(sOutputPath)
        End If

        'the .tmp file seems to be different everytime, but this lot  always works better
        Dim fi As System.IO.FileInfo
        Dim sFile As String
        ' Each call to Path.GetTempFileName creates an empty file in the system temp folder. Only
        ' its name is reused here, so that file is deleted at once.
        For n = 1 To 10
            sFile = System.IO.Path.GetTempFileName
            fi = New System.IO.FileInfo(sFile)
            fi.Delete()

            ' A file named tmpAB12.tmp becomes tmpAB12 plus "." and sExt inside our folder.
            ' Replace removes every ".tmp" in the name.
            sFile = sOutputPath & "\" & Replace(fi.Name, ".tmp", "") & "." & sExt

            If Not File.Exists(sFile) Then
                ' Only the name is returned; the file itself is not created.
                Return sFile
            End If

        Next

        'If all else fails - use the Guid method
        Dim sFileName As String = System.Guid.NewGuid.ToString("N") & "." & sExt
        Return sOutputPath & "\" & sFileName

    End Function

    ''' <summary>
    ''' Path.GetTempPath ends with a separator, so plain concatenation gives a valid path.
    ''' </summary>
    Private Function GetTempFolderPath() As String
        'Our own folder in the temp directory

        Dim sPath As String = System.IO.Path.GetTempPath() & "DbAdmin"

        Return sPath

    End Function

    Public Sub DeleteOldFiles()
        'Deletes any files older than 10 days in our folder in the temp directory.

        Dim sPath As String = GetTempFolderPath()

        If Not Directory.Exists(sPath) Then
            Exit Sub
        End If

        ' Process the list of files found in the directory.
        Dim fileEntries As String() = Directory.GetFiles(sPath)

        Dim fi As System.IO.FileInfo

        For n = 0 To fileEntries.Length - 1
            fi = New System.IO.FileInfo(fileEntries(n))
            ' Age uses CreationTime. A file created ten days and one minute ago is deleted. Files
            ' that cannot be deleted are skipped silently, and subfolders are not searched.
            If fi.CreationTime < DateTime.Now.AddDays(-10) Then
                Try
                    fi.Delete()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub


End Class
