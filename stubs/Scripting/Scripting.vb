' Stand-in for the Windows Scripting runtime (scrrun.dll, a COM library that cannot be had here):
' only the members that modFile and modLicense call, doing the real work over System.IO.

Public Enum IOMode
  ForReading = 1
  ForWriting = 2
  ForAppending = 8
End Enum

<Flags>
Public Enum FileAttribute
  [ReadOnly] = 1
  Hidden = 2
End Enum

Public Enum Tristate
  TristateUseDefault = -2
  TristateTrue = -1
  TristateFalse = 0
End Enum

Public Class FileSystemObject
  Public Function FileExists(FileSpec As String) As Boolean
    Return IO.File.Exists(FileSpec)
  End Function

  Public Function FolderExists(FolderSpec As String) As Boolean
    Return IO.Directory.Exists(FolderSpec)
  End Function

  ''' <summary>Opens a text file; Create makes a missing file when writing or appending. TristateTrue writes Unicode (UTF-16), TristateFalse ASCII, whose Write refuses any other character. TristateUseDefault reads a file with a Unicode byte-order mark as Unicode, any other as the system's ANSI text.</summary>
  Public Function OpenTextFile(FileName As String, Optional IOMode As IOMode = IOMode.ForReading, Optional Create As Boolean = False, Optional Format As Tristate = Tristate.TristateFalse) As TextStream
    If Not IO.File.Exists(FileName) AndAlso (IOMode = IOMode.ForReading OrElse Not Create) Then
      Throw New IO.FileNotFoundException("File not found", FileName)
    End If
    If IOMode = IOMode.ForReading Then Return New TextStream(New IO.StreamReader(FileName, Text.Encoding.Default, Format = Tristate.TristateUseDefault))
    Dim Ascii = Text.Encoding.GetEncoding("us-ascii", Text.EncoderFallback.ExceptionFallback, Text.DecoderFallback.ReplacementFallback)
    Return New TextStream(New IO.StreamWriter(FileName, IOMode = IOMode.ForAppending, If(Format = Tristate.TristateTrue, Text.Encoding.Unicode, Ascii)))
  End Function

  Public Function GetFile(FilePath As String) As File
    If Not IO.File.Exists(FilePath) Then Throw New IO.FileNotFoundException("File not found", FilePath)
    Return New File(New IO.FileInfo(FilePath))
  End Function

  Public Function GetFolder(FolderPath As String) As Folder
    If Not IO.Directory.Exists(FolderPath) Then Throw New IO.DirectoryNotFoundException("Path not found: " & FolderPath)
    Return New Folder(New IO.DirectoryInfo(FolderPath))
  End Function

  ''' <summary>Deletes a file; a read-only one is refused unless Force is True.</summary>
  Public Sub DeleteFile(FileSpec As String, Optional Force As Boolean = False)
    Dim Info = GetFile(FileSpec)
    If Info.Attributes And FileAttribute.ReadOnly Then
      If Not Force Then Throw New UnauthorizedAccessException("Permission denied: " & FileSpec)
      Info.Attributes = Info.Attributes Xor FileAttribute.ReadOnly
    End If
    IO.File.Delete(FileSpec)
  End Sub
End Class

Public Class TextStream
  Private ReadOnly Reader As IO.StreamReader
  Private ReadOnly Writer As IO.StreamWriter

  Friend Sub New(Reader As IO.StreamReader)
    Me.Reader = Reader
  End Sub

  Friend Sub New(Writer As IO.StreamWriter)
    Me.Writer = Writer
  End Sub

  Public ReadOnly Property AtEndOfStream As Boolean
    Get
      Return Reader.EndOfStream
    End Get
  End Property

  ''' <summary>Reads the rest of the file; at its end, as in an empty file, this raises an error.</summary>
  Public Function ReadAll() As String
    If AtEndOfStream Then Throw New IO.EndOfStreamException("Input past end of file")
    Return Reader.ReadToEnd()
  End Function

  ''' <summary>Raises an error, before anything is written, for a character the file's format cannot hold.</summary>
  Public Sub Write(Text As String)
    Writer.Encoding.GetByteCount(If(Text, ""))
    Writer.Write(Text)
  End Sub

  Public Sub Close()
    If Reader IsNot Nothing Then Reader.Close()
    If Writer IsNot Nothing Then Writer.Close()
  End Sub
End Class

Public Class File
  Private ReadOnly Info As IO.FileInfo

  Friend Sub New(Info As IO.FileInfo)
    Me.Info = Info
  End Sub

  Public ReadOnly Property Name As String
    Get
      Return Info.Name
    End Get
  End Property

  Public Property Attributes As FileAttribute
    Get
      Info.Refresh()
      Return CType(Info.Attributes And (IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden), FileAttribute)
    End Get
    Set(Value As FileAttribute)
      Dim Kept = Info.Attributes And Not (IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.Normal)
      Info.Attributes = Kept Or CType(Value, IO.FileAttributes)
    End Set
  End Property

  Public ReadOnly Property DateLastModified As Date
    Get
      Info.Refresh()
      Return Info.LastWriteTime
    End Get
  End Property
End Class

Public Class Folder
  Private ReadOnly Info As IO.DirectoryInfo

  Friend Sub New(Info As IO.DirectoryInfo)
    Me.Info = Info
  End Sub

  Public ReadOnly Property Files As Files
    Get
      Return New Files(Info.GetFiles())
    End Get
  End Property
End Class

Public Class Files
  Implements IEnumerable

  Private ReadOnly Items As IO.FileInfo()

  Friend Sub New(Items As IO.FileInfo())
    Me.Items = Items
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return Items.Length
    End Get
  End Property

  Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    For Each Info In Items
      Yield New File(Info)
    Next
  End Function
End Class

''' <summary>Keys in the order they were added; Add refuses a key that is already there.</summary>
Public Class Dictionary
  Private ReadOnly Items As New OrderedDictionary

  Public Sub Add(Key As Object, Item As Object)
    Items.Add(Key, Item)
  End Sub

  Public Function Exists(Key As Object) As Boolean
    Return Items.Contains(Key)
  End Function

  Default Public Property Item(Key As Object) As Object
    Get
      Return Items(Key)
    End Get
    Set(Value As Object)
      Items(Key) = Value
    End Set
  End Property

  Public Sub Remove(Key As Object)
    Items.Remove(Key)
  End Sub

  Public Function Keys() As Object()
    Dim Result(Items.Count - 1) As Object
    Items.Keys.CopyTo(Result, 0)
    Return Result
  End Function
End Class
