Imports Microsoft.Win32

''' <summary>
''' Keeps profile strings in the registry, under Subkey\RootSpec of the hive that Scope names. The
''' name "" is the key's default value; a missing key or value gives the default passed in.
''' </summary>
Public Class cSimuIniFile

  Public Enum SimuIniFileEnums
    icSIF_MACHINESCOPE = 1
  End Enum

  Public Scope As SimuIniFileEnums
  Public Subkey As String = ""
  Public RootSpec As String = ""

  Private ReadOnly Property Hive As RegistryKey
    Get
      If Scope = SimuIniFileEnums.icSIF_MACHINESCOPE Then Return Registry.LocalMachine
      Return Registry.CurrentUser
    End Get
  End Property

  Private ReadOnly Property KeyPath As String
    Get
      Return Subkey & "\" & RootSpec
    End Get
  End Property

  Public Function ReadProfileString(Name As String, DefaultValue As String) As String
    Using Key As RegistryKey = Hive.OpenSubKey(KeyPath)
      If Key Is Nothing Then Return DefaultValue
      Dim Value = Key.GetValue(Name)
      If Value Is Nothing Then Return DefaultValue
      Return Value.ToString()
    End Using
  End Function

  Public Sub WriteProfileString(Name As String, Value As String)
    Using Key As RegistryKey = Hive.CreateSubKey(KeyPath)
      Key.SetValue(Name, Value)
    End Using
  End Sub

End Class
