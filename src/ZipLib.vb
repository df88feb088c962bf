Option Strict On
Option Explicit On
Option Compare Binary

Imports System.IO

Namespace CrmSynchAddIn
Public Class ZipLib
    Private Const ClassName As String = "ZipLib."

    ''' <summary>
    ''' Writes every file under SourceDirectory into DestinationFile, replacing any existing file.
    ''' Errors are logged rather than thrown, so a failed run can leave a partial or empty archive
    ''' behind.
    ''' </summary>
    Public Sub ZipDirectory(ByVal SourceDirectory As String, ByVal DestinationFile As String, Optional ByVal Level As Short = 9, Optional ByVal Recursive As Boolean = True)
        Dim strFiles As String() = Directory.GetFiles(SourceDirectory)
        Dim objCrc32 As New ICSharpCode.SharpZipLib.Checksums.Crc32
        Dim strProcedureName As String = ClassName & "ZipDirectory"
        gclsBase.Logger.Verbose(strProcedureName, "Zipping contents of " & SourceDirectory)
        Try
            ' Using releases the archive and its file even when a step below throws.
            Using strmZipOutputStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = _
            New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(DestinationFile))
                ' Level is clamped into 0 to 9. For example, 12 becomes 9 and -1 becomes 0.
                If Level > 9 Then Level = 9
                If Level < 0 Then Level = 0
                strmZipOutputStream.SetLevel(Level)   '0-9, 9 being the highest level of compression
                ZipFiles(SourceDirectory, strmZipOutputStream, objCrc32, SourceDirectory, Recursive)
                ' Finish is important to ensure trailing information for a Zip file is appended.  Without this
                ' the created file may not open due to missing information.
                strmZipOutputStream.Finish()
                strmZipOutputStream.Close()
            End Using
        Catch ex As Exception
            gclsBase.Logger.Error(strProcedureName, ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Errors are caught per directory. A failure skips the rest of that directory and its
    ''' subfolders, but the calling loop still goes on with sibling directories.
    ''' </summary>
    Private Sub ZipFiles(ByVal strDirectory As String, ByRef strmZipOutputStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream, ByRef objCrc32 As ICSharpCode.SharpZipLib.Checksums.Crc32, ByVal RootDir As String, Optional ByVal Recursive As Boolean = True)
        Dim strFiles As String() = Directory.GetFiles(strDirectory)
        Dim strFile As String = Nothing
        Dim strmFile As FileStream = Nothing
        Dim strProcedureName As String = ClassName & "ZipFiles"

        Try
            For Each strFile In strFiles
                gclsBase.Logger.Verbose(strProcedureName, "Zipping " & strFile & " in " & strDirectory)
                strmFile = File.OpenRead(strFile)
                ' The whole file is read into one buffer sized from its length, and CInt limits
                ' this to files under 2 GB. An empty file gives a zero-length buffer.
                Dim abyBuffer(CInt(strmFile.Length - 1)) As Byte
                strmFile.Read(abyBuffer, 0, abyBuffer.Length)
                ' Entry names are the full path with RootDir removed, then cleaned. For example,
                ' root C:\data and file C:\data\sub\a.txt give sub/a.txt. Replace removes every
                ' occurrence of RootDir, not only the leading one.
                Dim objZipEntry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(ICSharpCode.SharpZipLib.Zip.ZipEntry.CleanName(strFile.Replace(RootDir, ""), True))
                With objZipEntry
                    ' Entries are stamped with the current time, not the file's own modification
                    ' time.
                    .DateTime = DateTime.Now
                    strFile = ICSharpCode.SharpZipLib.Zip.ZipEntry.CleanName(strFile, True)
                    .Size = strmFile.Length
                    strmFile.Close()
                    ' The one Crc32 object is shared by all entries and recursion levels, so it
                    ' must be reset for each file.
                    objCrc32.Reset()
                    objCrc32.Update(abyBuffer)
                    .Crc = objCrc32.Value
                End With
                strmZipOutputStream.PutNextEntry(objZipEntry)
                strmZipOutputStream.Write(abyBuffer, 0, abyBuffer.Length)
            Next
            If Recursive Then
                Dim dirs As String() = Directory.GetDirectories(strDirectory)
                Dim dir As String
                For Each dir In dirs
                    ZipFiles(dir, strmZipOutputStream, objCrc32, RootDir, True)
                Next
            End If
        Catch ex As Exception
            gclsBase.Logger.Error(strProcedureName, "Directory=" & strDirectory & "; File=" & strFile & ";" & ex.Message)
            ' A file whose reading failed is still open here; closing a closed one does nothing.
            If strmFile IsNot Nothing Then strmFile.Close()
        End Try
    End Sub
End Class
End Namespace
