''' <summary>
''' Zips the log files. The class name hides the framework's ZipFile, which is therefore named in
''' full.
''' </summary>
Public Class zipFile

    ''' <summary>
    ''' Copies the files of cytaVioLogDir into a new zipFolder and writes that folder to the archive
    ''' filename, so the archive is never written into the folder that it reads. Errors reach the
    ''' caller.
    ''' </summary>
    Public Function prepareToZipFiles(ByVal filename As String, ByVal cytaVioLogDir As String, ByVal zipFolder As String) As Boolean
        If IO.Directory.Exists(zipFolder) Then IO.Directory.Delete(zipFolder, True)
        IO.Directory.CreateDirectory(zipFolder)
        For Each logFile As String In IO.Directory.GetFiles(cytaVioLogDir)
            IO.File.Copy(logFile, IO.Path.Combine(zipFolder, IO.Path.GetFileName(logFile)))
        Next
        System.IO.Compression.ZipFile.CreateFromDirectory(zipFolder, filename)
        Return IO.File.Exists(filename)
    End Function

End Class
