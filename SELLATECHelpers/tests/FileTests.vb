''' <summary>
''' Checks the file helpers against real files in a scratch folder. Each test instance makes its own
''' folder under the temp path, named with a new GUID, and Dispose removes it afterwards. The tests
''' save, append, read, delete and date files through the helpers. They use System.IO directly only
''' to check or set attributes and write times.
''' </summary>
Public Class FileTests
  Implements IDisposable

  Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SELLATECHelpers.Tests." & Guid.NewGuid().ToString("N"))

  Public Sub New()
    IO.Directory.CreateDirectory(Folder)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Read-only flags set by the tests are cleared first, since a read-only file would make the
    ' recursive delete fail.
    For Each Name In IO.Directory.GetFiles(Folder)
      IO.File.SetAttributes(Name, IO.FileAttributes.Normal)
    Next
    IO.Directory.Delete(Folder, True)
  End Sub

  Private Function InFolder(Name As String) As String
    Return IO.Path.Combine(Folder, Name)
  End Function

  <Fact>
  Public Sub SavedStringIsReadBack()
    Dim Path = InFolder("a.txt")
    SaveStringToFile(Path, "line 1" & vbCrLf & "line 2")
    Assert.True(FileExists(Path))
    Assert.True(FolderExists(Folder))
    Assert.Equal("line 1" & vbCrLf & "line 2", ReadStringFromFile(Path))
    ' A character outside ASCII must round-trip as well, not only plain text.
    SaveStringToFile(Path, "Zoë")
    Assert.Equal("Zoë", ReadStringFromFile(Path))
  End Sub

  <Fact>
  Public Sub MissingOrEmptyFileIsReadAsEmptyString()
    Assert.False(FileExists(InFolder("missing.txt")))
    Assert.Equal("", ReadStringFromFile(InFolder("missing.txt")))
    SaveStringToFile(InFolder("empty.txt"), "")
    ' An empty file must also read as an empty string, even though the scripting
    ' TextStream.ReadAll raises an error when it is already at end of stream.
    Assert.Equal("", ReadStringFromFile(InFolder("empty.txt")))
  End Sub

  <Fact>
  Public Sub SaveMakesReadOnlyAndOverwritesAReadOnlyFile()
    Dim Path = InFolder("ro.txt")
    SaveStringToFile(Path, "first", True)
    Assert.True(IO.File.GetAttributes(Path).HasFlag(IO.FileAttributes.ReadOnly))
    ' Saving without the read-only flag must replace a read-only file's text and leave the file
    ' writable.
    SaveStringToFile(Path, "second")
    Assert.Equal("second", ReadStringFromFile(Path))
    Assert.False(IO.File.GetAttributes(Path).HasFlag(IO.FileAttributes.ReadOnly))
  End Sub

  <Fact>
  Public Sub AppendCreatesThenAppends()
    Dim Path = InFolder("log.txt")
    AppendToFile(Path, "one")
    AppendToFile(Path, "two")
    Assert.Equal("onetwo", ReadStringFromFile(Path))
  End Sub

  <Fact>
  Public Sub ReadOnlyFileIsDeletedOnlyWithDeleteIfReadOnly()
    Dim Path = InFolder("ro.txt")
    SaveStringToFile(Path, "keep", True)
    ' Without the flag the delete is refused and the file stays.
    Assert.ThrowsAny(Of Exception)(Sub() DeleteFile(Path))
    Assert.True(FileExists(Path))
    DeleteFile(Path, True)
    Assert.False(FileExists(Path))
  End Sub

  <Fact>
  Public Sub NewestFileInFolderIsNamed()
    Dim Modified As Date
    Assert.Equal("", GetNewestFileInFolder(Folder, Modified))
    SaveStringToFile(InFolder("old.txt"), "old")
    SaveStringToFile(InFolder("new.txt"), "new")
    SaveStringToFile(InFolder("older.txt"), "older")
    ' Write times are set after all three saves, so the newest-dated file is the one saved in the
    ' middle, not the last one written.
    IO.File.SetLastWriteTime(InFolder("old.txt"), #1/2/2020#)
    IO.File.SetLastWriteTime(InFolder("new.txt"), #3/4/2024#)
    IO.File.SetLastWriteTime(InFolder("older.txt"), #5/6/2010#)
    Assert.Equal("new.txt", GetNewestFileInFolder(Folder, Modified))
    ' Modified comes back by reference holding the chosen file's write time.
    Assert.Equal(#3/4/2024#, Modified)
  End Sub
End Class
