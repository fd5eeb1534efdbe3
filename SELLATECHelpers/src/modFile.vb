Imports Scripting.FileAttribute
Imports Scripting.Tristate
Imports System
Imports Scripting
Imports Scripting.FileSystemObject


Public Module modFile

#Region "File Functions"
  Public Function FileExists(FullPath As String) As Boolean
    Return (New Scripting.FileSystemObject).FileExists(FullPath)
  End Function

  Public Function FolderExists(FullPath As String) As Boolean
    Return (New Scripting.FileSystemObject).FolderExists(FullPath)
  End Function

  Public Function ReadStringFromFile(FullPath As String) As String
    Dim outText As String
    outText = ""
    Dim F As New FileSystemObject
    ' A missing or empty file yields an empty string rather than an error. A file that starts with
    ' a Unicode byte-order mark is read as Unicode.
    If F.FileExists(FullPath) Then
      Dim Stream As TextStream
      Stream = F.OpenTextFile(FullPath, IOMode.ForReading, False, TristateUseDefault)
      Try
        If Not Stream.AtEndOfStream Then outText = Stream.ReadAll()
      Finally
        Stream.Close()
      End Try
    End If

    F = Nothing

    Return outText
  End Function

  ''' <summary>
  ''' Saves a String to a text file
  ''' </summary>
  ''' <param name="FullPath">Full path to the file to save to</param>
  ''' <param name="FileContent">The content of the file</param>
  Public Sub SaveStringToFile(FullPath As String, FileContent As String, Optional MakeReadOnly As Boolean = False, Optional MakeHidden As Boolean = False)
    Dim F As New FileSystemObject

    ' Attributes are cleared first so that opening an existing read-only file for writing is not
    ' refused.
    If F.FileExists(FullPath) Then
      Dim f1 As File = F.GetFile(FullPath)
      If f1.Attributes And [ReadOnly] Then f1.Attributes = f1.Attributes Xor [ReadOnly]
      If f1.Attributes And Hidden Then f1.Attributes = (f1.Attributes Xor Hidden)
    End If

    Dim Stream As TextStream
    ' ForWriting replaces any existing content. True creates a missing file. Text is written as
    ' ASCII, or as Unicode when it holds any other character, which ASCII cannot hold.
    Stream = F.OpenTextFile(FullPath, IOMode.ForWriting, True, If(FileContent Like "*[!" & ChrW(0) & "-" & ChrW(127) & "]*", TristateTrue, TristateFalse))
    'returns file reference (TextStream object), if needed later
    Stream.Write(FileContent)
    Stream.Close()

    ' Attributes are applied only after writing, since a read-only file could not have been
    ' written.
    If MakeReadOnly Or MakeHidden Then
      Dim f2 As File
      f2 = F.GetFile(FullPath)
      If MakeReadOnly AndAlso Not (f2.Attributes And [ReadOnly]) Then
        f2.Attributes = f2.Attributes Xor [ReadOnly]
      End If
      If MakeHidden AndAlso Not (f2.Attributes And Hidden) Then
        f2.Attributes = f2.Attributes Xor Hidden
      End If
      f2 = Nothing
    End If
    F = Nothing
  End Sub

  Public Sub AppendToFile(FileName As String, FileContent As String)
    Dim F As New FileSystemObject
    Dim Stream As TextStream
    Stream = F.OpenTextFile(FileName, IOMode.ForAppending, True)
    'returns file reference (TextStream object), if needed later
    Try
      Stream.Write(FileContent)
    Finally
      Stream.Close()
    End Try
    F = Nothing
  End Sub

  Public Sub DeleteFile(FullPath As String, Optional DeleteIfReadOnly As Boolean = False)
    Dim F As New FileSystemObject
    ' Without DeleteIfReadOnly, deleting a read-only file fails.
    F.DeleteFile(FullPath, DeleteIfReadOnly)
    F = Nothing
  End Sub
#End Region

  Public Function GetNewestFileInFolder(Folder As String, Optional ByRef DateLastModified As DateTime = #12:00:00 AM#) As String
    Dim Fld = (New FileSystemObject).GetFolder(Folder)
    Dim files As Files = Fld.Files
    Dim f As File
    ' An empty folder returns an empty string and leaves DateLastModified unchanged.
    If files.Count = 0 Then Return ""
    Dim LastModified As Date = New DateTime(1900, 01, 01)
    Dim fileName As String = ""
    For Each f In files
      ' The strict comparison keeps the first file found on ties. A file dated before 1900 is
      ' never chosen, so the result stays empty.
      If f.DateLastModified > LastModified Then
        ' Only the name is returned, not the full path.
        fileName = f.Name
        LastModified = f.DateLastModified
      End If
    Next

    DateLastModified = LastModified
    Return fileName
  End Function


End Module
