Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Text
Imports System.IO
''' <summary>
''' Tracks unlock state from either a key checksum or an RSA-encrypted date stored in the registry
''' under HKLM. IsDLLUnlocked reports only mvarLicenseUnlocked.
''' </summary>
Friend Class LicenseManager
    Private mvarDLLUnlocked As Boolean = True
    Private mvarLicenseUnlocked As Boolean = False
    Private mvarLicenseRecordCounter As Integer = 0
    ''' <summary>
    ''' Serializes RefreshUnlockState, so concurrent validation calls do not both change the counter
    ''' and flags.
    ''' </summary>
    Private mvarMutexObject As New System.Threading.Mutex
    'Declare the registry path
    Private mvarRegistryPath As String
    'Declare the Encryption key file name constants
    Private Const constKeyFileNamePR As String = "PR.xml"
    Private Const constKeyFileNamePU As String = "PU.xml"
    ' Define other private variables.
    Private mvarHashAddition As String

    Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)

        Me.mvarRegistryPath = RegistryPath
        Me.mvarHashAddition = HashAddition

    End Sub


    ''' <summary>
    ''' Checks the Date Flag in the registry.  If the LicenseUnlocked flag 
    ''' is found to be true, it checks the registry to see if the flag has been 
    ''' tampered with.  If it has been then the flag is reset.  If the flag
    ''' is found to be true it also makes sure that the date the flag was set 
    ''' is not 30 days older than the current date.  In this case the flag is 
    ''' reset.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RefreshUnlockState()
        ' Every Return below still goes through Finally, so the mutex is always released.
        mvarMutexObject.WaitOne()
        Try
            'Read only if Flag is true and DLL is unlocked
            If Not (mvarLicenseUnlocked AndAlso mvarDLLUnlocked) Then
                ' Only a registry-based unlock gets here. A checksum unlock sets mvarDLLUnlocked
                ' to False, so it is never rechecked.
                Return
            End If
            ' The registry is read only on every fifth call. For example, calls 5, 10 and 15 read
            ' it, because the counter goes back to 0 each time.
            mvarLicenseRecordCounter = mvarLicenseRecordCounter + 1
            'Check after every five calls as reading the registry everytime a call is made is very costly
            If mvarLicenseRecordCounter Mod 5 <> 0 Then
                Return
            End If
            mvarLicenseRecordCounter = 0
            'OpenSubKey for Reading
            Dim regKeyBase As Microsoft.Win32.RegistryKey
            ' If the key or its KEY value has been removed since unlocking, the next check relocks
            ' the component.
            regKeyBase = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mvarRegistryPath, False)
            'Check if key exists
            If IsNothing(regKeyBase) Then
                mvarDLLUnlocked = True
                mvarLicenseUnlocked = False
                Return
            End If
            'Key Exists.  Read Key
            Dim LicenseKey As String = CType(regKeyBase.GetValue("KEY"), String)
            'Check if key value is not empty
            If (LicenseKey = "") Then
                mvarDLLUnlocked = True
                mvarLicenseUnlocked = False
                Return
            End If
            'Decrypt contents of the key
            If DateTime.Compare(DateTime.Now(), Convert.ToDateTime(DecryptString(LicenseKey)).AddDays(30)) > 0 Then
                ' The stored date is more than 30 days in the past, so relock.
                mvarLicenseUnlocked = False
                mvarDLLUnlocked = True
            ElseIf DateTime.Compare(DateTime.Now(), Convert.ToDateTime(DecryptString(LicenseKey))) < 0 Then
                ' The stored date is later than now, so relock.
                mvarLicenseUnlocked = False
                mvarDLLUnlocked = True
            End If
        Catch ex As Exception
            'catch error
            mvarLicenseUnlocked = False
            ' A value that fails to decrypt, or that does not parse as a date in the current
            ' culture, also relocks.
            mvarDLLUnlocked = True
        Finally
            mvarMutexObject.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Initialize the encryption/decryption key from the embedded resource file based
    ''' on the assembly of the calling DLL
    ''' </summary>
    ''' <param name="EncryptionKey"></param>
    ''' <param name="AssemblyReference"></param>
    ''' <remarks></remarks>
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        Try
            Dim MyAssemblyName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString
            Dim MyStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(MyAssemblyName & "." & AssemblyReference)
            Dim MyStreamReader As New StreamReader(MyStream)
            EncryptionKey = MyStreamReader.ReadToEnd()
            MyStreamReader.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks whether DLL has been unlocked
    ''' </summary>
    ''' <value></value>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return mvarLicenseUnlocked
        End Get

    End Property


    ''' <summary>
    ''' Checks the pass string with the inital hash string or the Date Flag in the registry.
    ''' </summary>
    ''' <param name="PassString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function TryUnlock(ByVal PassString As String) As Boolean
        ' Reset first, so a failed or repeated call always leaves the component locked unless a
        ' check below succeeds.
        Dim sha1Obj As New SHA1CryptoServiceProvider()
        'Reset the variables if called multiple times
        mvarDLLUnlocked = True
        mvarLicenseUnlocked = False
        Try
            Dim splitString() As String
            'Check if PassString is present
            If IsNothing(PassString) Then Return False
            PassString = PassString.Trim()
            If PassString = "" Then Return False
            'Check if license is password protected
            splitString = PassString.Split("_"c)
            ' The key must have exactly one underscore. The text before it is hashed, and the text
            ' after it must match the hash.
            If splitString.Length = 2 Then
                ' Base64 of SHA-1 over the UTF-8 bytes of the first part followed by HashAddition
                ' decoded from Base64 as ASCII. The match is exact and case-sensitive.
                Dim CheckSum As String = Convert.ToBase64String(sha1Obj.ComputeHash(System.Text.Encoding.UTF8.GetBytes(splitString(0) & System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(mvarHashAddition)))))
                If CheckSum = splitString(1) Then
                    ' The checksum path clears mvarDLLUnlocked, which keeps RefreshUnlockState
                    ' from ever relocking it.
                    mvarDLLUnlocked = False
                    mvarLicenseUnlocked = True
                    Return mvarLicenseUnlocked
                End If
            End If
            'OpenSubKey for Reading
            Dim regKeyBase As Microsoft.Win32.RegistryKey
            ' This fallback is used when the key has no underscore or fails the checksum. It
            ' unlocks if the registry date is less than 30 days old.
            regKeyBase = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mvarRegistryPath, False)
            'Check if key exists
            If Not IsNothing(regKeyBase) Then
                'Key Exists.  Read Key
                Dim LicenseKey As String = CType(regKeyBase.GetValue("KEY"), String)
                'Check if key value is not empty
                If LicenseKey <> "" AndAlso DateTime.Compare(DateTime.Now(), Convert.ToDateTime(DecryptString(LicenseKey)).AddDays(30)) < 0 Then
                    mvarLicenseUnlocked = True
                    mvarDLLUnlocked = True
                End If
            End If
        Catch ex As Exception
            mvarDLLUnlocked = True
            mvarLicenseUnlocked = False
            Return mvarLicenseUnlocked
        End Try
        Return mvarLicenseUnlocked
    End Function


    ''' <summary>
    ''' Decrypts with the RSA key from the PR.xml resource using PKCS#1 v1.5 padding, the meaning of
    ''' passing False. The bytes are read as ASCII text.
    ''' </summary>
    Private Function DecryptString(ByVal EncryptedString As String) As String
        Dim rsaObject As New System.Security.Cryptography.RSACryptoServiceProvider()
        Dim RSAPrivateKey As String
        InitializeEncryptionKey(RSAPrivateKey, constKeyFileNamePR)
        rsaObject.FromXmlString(RSAPrivateKey)
        Dim CipherText As Byte() = Convert.FromBase64String(EncryptedString)
        Return System.Text.Encoding.ASCII.GetString(rsaObject.Decrypt(CipherText, False))
    End Function

    Private Function EncryptString(ByVal PlainString As String) As String
        Dim rsaObject As New System.Security.Cryptography.RSACryptoServiceProvider()
        Dim RSAPublicKey As String
        InitializeEncryptionKey(RSAPublicKey, constKeyFileNamePU)
        rsaObject.FromXmlString(RSAPublicKey)
        Dim PlainText As Byte() = System.Text.Encoding.ASCII.GetBytes(PlainString)
        Return Convert.ToBase64String(rsaObject.Encrypt(PlainText, False))
    End Function


End Class
