Imports Microsoft.Win32

''' <summary>
''' No licence can be valid here: every path that reaches modLicense's certificate check is refused
''' there, since this test assembly is not signed by the maker.
''' </summary>
Public Class LicenseTests
  Implements IDisposable

  Private Const Product As String = "SELLATECHelpersTests"
  Private Const Major As String = "1"
  ''' <summary>
  ''' Each test instance gets its own temp folder, which holds the licence file path used by every
  ''' call.
  ''' </summary>
  Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SELLATECHelpers.Tests." & Guid.NewGuid().ToString("N"))
  Private ReadOnly LicensePath As String = IO.Path.Combine(Folder, Product & ".lic")
  ''' <summary>
  ''' Refusal messages end with this path, as AssertRefusedAtCertificate checks.
  ''' </summary>
  Private ReadOnly Caller As String = GetType(LicenseTests).Assembly.Location

  Private StatusCode As Integer
  Private StatusMessage As String = ""

  Public Sub New()
    IO.Directory.CreateDirectory(Folder)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Removes the machine-wide key tree that a test may have written; False means no error when it
    ' is absent.
    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\SELLATEC Systems\" & Product, False)
    IO.Directory.Delete(Folder, True)
  End Sub

  ''' <summary>
  ''' Wraps CheckLicense with the fixed product and version, and leaves its status in the two fields
  ''' for the asserts.
  ''' </summary>
  Private Function Check(Optional TrialDays As Integer = 0) As Boolean
    Dim LicenseType = "", LicenseTo = ""
    Dim Installed, Expires As Date
    Return CheckLicense(Product, Major, "1.0.0", LicenseType, LicenseTo, Installed, Expires, TrialDays, LicensePath, StatusCode, StatusMessage)
  End Function

  Private Sub AssertRefusedAtCertificate()
    Assert.Equal(402, StatusCode)
    Assert.EndsWith("could not verify certificate of " & Caller, StatusMessage)
  End Sub

  <Fact>
  Public Sub NoLicenseGives101()
    ' With neither a registry value nor a licence file, CheckLicense fails with status 101.
    Assert.False(Check())
    Assert.Equal(101, StatusCode)
  End Sub

  <Fact>
  Public Sub LicenseInRegistryIsRefusedAtCertificate()
    Dim IniFile As New cSimuIniFile
    IniFile.Scope = cSimuIniFile.SimuIniFileEnums.icSIF_MACHINESCOPE
    IniFile.Subkey = "SOFTWARE\SELLATEC Systems"
    IniFile.RootSpec = Product & "\" & Major
    ' Stores the Base64 text that DecodesBase64AndFormatsUtcNow shows decoding to Product=X, as
    ' the default value of HKLM\SOFTWARE\SELLATEC Systems\SELLATECHelpersTests\1.
    IniFile.WriteProfileString("", "UHJvZHVjdD1YCg==")
    Assert.False(Check())
    AssertRefusedAtCertificate()
  End Sub

  <Fact>
  Public Sub LicenseInFileOnlyIsRefusedAtCertificate()
    SaveStringToFile(LicensePath, "UHJvZHVjdD1YCg==")
    Assert.False(Check())
    AssertRefusedAtCertificate()
    ' A licence found only in the file must not have been copied into the registry before the
    ' refusal.
    Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SELLATEC Systems\" & Product))
  End Sub

  <Fact>
  Public Sub TrialIsRefusedAtCertificate()
    Assert.False(Check(30))
    AssertRefusedAtCertificate()
    ' A refused trial must leave no licence file behind.
    Assert.False(FileExists(LicensePath))
  End Sub

  <Fact>
  Public Sub RequestAndActivationAreRefusedAtCertificate()
    ' A refused request returns an empty string instead of request text.
    Assert.Equal("", GenerateLicenseRequest(Product, Major, "1.0.0", "Someone", LicensePath, IO.Path.Combine(Folder, "request.txt"), StatusCode, StatusMessage))
    AssertRefusedAtCertificate()
    Assert.False(ActivateLicense(Product, Major, "UHJvZHVjdD1YCg==", LicensePath, StatusCode, StatusMessage))
    AssertRefusedAtCertificate()
  End Sub

  <Fact>
  Public Sub UpdateKeepsOldAttributesThatTheNewLeaveEmpty()
    Dim Old = "Product=Old" & vbCrLf & "LicenseTo=Old Owner" & vbCrLf & "Extra=1"
    ' Non-empty new values win (Product=New), empty ones keep the old value (LicenseTo=Old Owner),
    ' and extra attributes override matching old keys (Extra=2). Old keys keep their order, the
    ' remaining standard keys follow, empty if unknown, then new extra keys are appended
    ' (Added=3).
    Dim Updated = UpdateLicenseString("New", "", "", "", "", "", Nothing, #12/31/2030#, StatusCode, StatusMessage, "Extra=2" & vbCrLf & "Added=3", Old)
    Assert.Equal(0, StatusCode)
    Assert.Equal(
      "Product=New" & vbCrLf & "LicenseTo=Old Owner" & vbCrLf & "Extra=2" & vbCrLf & "FullVersion=" & vbCrLf &
      "ProductName=" & vbCrLf & "MajorVersion=" & vbCrLf & "LicenseType=" & vbCrLf & "InitialInstallDate=" & vbCrLf &
      "LicenseExpireDate=12/31/2030" & vbCrLf & "Added=3", Updated)
  End Sub

  <Fact>
  Public Sub LineWithoutEqualsGives106()
    ' A single line without "=" makes the whole parse return Nothing with status 106.
    Assert.Null(IniToDictionary("Product=X" & vbCrLf & "no equals", StatusCode, StatusMessage))
    Assert.Equal(106, StatusCode)
  End Sub

  <Fact>
  Public Sub DecodesBase64AndFormatsUtcNow()
    Assert.Equal("Product=X" & vbLf, DecodeBase64("UHJvZHVjdD1YCg=="))
    ' Only the shape is checked: two-digit fields, a four-digit year and a trailing UTC.
    Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d UTC$", UTCNowAsString())
  End Sub
End Class
