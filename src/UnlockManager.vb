' Tracks whether the component is unlocked, either permanently by a hashed key or as a 30-day
' trial whose start date is stored RSA-encrypted in the registry under HKEY_LOCAL_MACHINE.
' ValidateKey sets the state from a key and falls back to the trial value, while CheckExpiry later
' rechecks that trial value on every fifth call and locks the component if the value is missing,
' expired or dated in the future. The trial value is decrypted with an RSA key read from an
' embedded resource. Every failure leaves the state locked and in trial mode.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Friend Class UnlockManager
    Private _IsTrial As Boolean
    Private _IsUnlocked As Boolean
    ''' <summary>
    ''' Counts CheckExpiry calls made while unlocked in trial mode, so the registry is read only on
    ''' every fifth call.
    ''' </summary>
    Private _CheckCounter As Integer
    ''' <summary>
    ''' Serializes CheckExpiry so that the counter and the flags change together.
    ''' </summary>
    Private _Lock As Mutex
    Private _RegistryPath As String
    Private Const PRIVATE_KEY_RESOURCE As String = "PR.xml"
    Private Const PUBLIC_KEY_RESOURCE As String = "PU.xml"
    Private _HashAddition As String

    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
        _IsTrial = True
        _IsUnlocked = False
        _CheckCounter = 0
        _Lock = New Mutex()
        _RegistryPath = RegistryPath
        _HashAddition = HashAddition
    End Sub

    Friend Sub CheckExpiry()
        _Lock.WaitOne()
        Try
            Dim Key As RegistryKey
            Dim KeyValue As String
            Try
                ' A permanent unlock is never rechecked, and a locked instance stays locked until
                ' ValidateKey runs again.
                If _IsUnlocked AndAlso _IsTrial Then
                    _CheckCounter += 1
                    ' Calls 1 to 4 only increment the counter; call 5 resets it to 0 and reads the
                    ' registry.
                    If _CheckCounter Mod 5 = 0 Then
                        _CheckCounter = 0
                        Key = Registry.LocalMachine.OpenSubKey(_RegistryPath, False)
                        If IsNothing(Key) Then
                            _IsTrial = True
                            _IsUnlocked = False
                        Else
                            KeyValue = CStr(Key.GetValue("KEY"))
                            If KeyValue = "" Then
                                _IsTrial = True
                                _IsUnlocked = False
                            ElseIf DateTime.Compare(DateTime.Now, Convert.ToDateTime(DecryptValue(KeyValue)).AddDays(30)) > 0 Then
                                _IsUnlocked = False
                                _IsTrial = True
                            ElseIf DateTime.Compare(DateTime.Now, Convert.ToDateTime(DecryptValue(KeyValue))) < 0 Then
                                _IsUnlocked = False
                                _IsTrial = True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A decryption failure or an unparsable date locks the component instead of
                ' leaving the previous state.
                _IsUnlocked = False
                _IsTrial = True
            End Try
        Finally
            _Lock.ReleaseMutex()
        End Try
    End Sub

    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        ' On any failure the error is swallowed and EncryptionKey keeps its old value, which is
        ' Nothing for DecryptValue, so its FromXmlString call then throws and the caller's Catch
        ' locks the component.
        Try
            Dim AssemblyName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString()
            ' The resource name is the assembly name, a dot, then the file name, for example
            ' "Name.PR.xml".
            Dim ResourceStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(AssemblyName & "." & AssemblyReference)
            Dim Reader As New System.IO.StreamReader(ResourceStream)
            EncryptionKey = Reader.ReadToEnd()
            Reader.Close()
        Catch ex As Exception
        End Try
    End Sub

    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return _IsUnlocked
        End Get
    End Property

    Friend Function ValidateKey(ByVal Key As String) As Boolean
        Dim Hasher As New SHA1CryptoServiceProvider()
        ' Resetting the flags first means every early Return False leaves the manager locked.
        _IsTrial = True
        _IsUnlocked = False
        Dim KeyParts() As String
        Dim RegKey As RegistryKey
        Dim KeyValue As String
        Try
            If IsNothing(Key) Then
                Return False
            End If
            Key = Key.Trim()
            If Key = "" Then
                Return False
            End If
            Dim ExpiryDate As DateTime
            ' The key must have exactly two parts: "a_b" qualifies, while "a_b_c" or a key with no
            ' "_" falls through to the trial check in the registry.
            KeyParts = Key.Split("_"c)
            ' Hashes the first part, with the decoded suffix appended, as UTF-8 through SHA-1, and
            ' compares the Base64 result with the second part case-sensitively.
            If KeyParts.Length = 2 AndAlso Convert.ToBase64String(Hasher.ComputeHash(Encoding.UTF8.GetBytes(KeyParts(0) & Encoding.ASCII.GetString(Convert.FromBase64String(_HashAddition))))) = KeyParts(1) Then
                _IsTrial = False
                _IsUnlocked = True
            Else
                RegKey = Registry.LocalMachine.OpenSubKey(_RegistryPath, False)
                If Not IsNothing(RegKey) Then
                    KeyValue = CStr(RegKey.GetValue("KEY"))
                    If KeyValue <> "" Then
                        Dim CurrentTime As DateTime = DateTime.Now
                        ExpiryDate = Convert.ToDateTime(DecryptValue(KeyValue))
                        ' Grants a trial unlock while the current time is before the stored date
                        ' plus 30 days; unlike CheckExpiry, this check does not reject a date in
                        ' the future.
                        If DateTime.Compare(CurrentTime, ExpiryDate.AddDays(30)) < 0 Then
                            _IsUnlocked = True
                            _IsTrial = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _IsTrial = True
            _IsUnlocked = False
        End Try
        Return _IsUnlocked
    End Function

    ''' <summary>
    ''' Decrypts with the key from PR.xml, using PKCS#1 v1.5 padding because OAEP is False, and
    ''' returns the plaintext as ASCII text for Convert.ToDateTime.
    ''' </summary>
    Private Function DecryptValue(ByVal Value As String) As String
        Dim Rsa As New RSACryptoServiceProvider()
        Dim KeyXml As String = Nothing
        InitializeEncryptionKey(KeyXml, PRIVATE_KEY_RESOURCE)
        Rsa.FromXmlString(KeyXml)
        Return Encoding.ASCII.GetString(Rsa.Decrypt(Convert.FromBase64String(Value), False))
    End Function

    Private Function EncryptValue(ByVal Value As String) As String
        Dim Rsa As New RSACryptoServiceProvider()
        Dim KeyXml As String = Nothing
        InitializeEncryptionKey(KeyXml, PUBLIC_KEY_RESOURCE)
        Rsa.FromXmlString(KeyXml)
        Return Convert.ToBase64String(Rsa.Encrypt(Encoding.ASCII.GetBytes(Value), False))
    End Function
End Class
