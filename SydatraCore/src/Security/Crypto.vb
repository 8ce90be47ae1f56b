Imports System.Security.Cryptography
Imports System.Text

Namespace Security

    ''' <summary>
    ''' The program's cryptography: setting values encrypted with the installation's own key,
    ''' salted password hashes, keyed hashes and random codes.
    ''' </summary>
    Public NotInheritable Class Crypto

        ''' <summary>
        ''' There are 57 characters: 24 uppercase, 25 lowercase and 8 digits. GenerateCode maps each
        ''' random byte by modulo, so byte 200 gives 200 Mod 57 = 29, which is lowercase "f".
        ''' </summary>
        Private Const CODE_CHARS As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"
        ''' <summary>
        ''' A stored password hash is 16 salt bytes followed by 32 PBKDF2 bytes. That is 48 bytes,
        ''' or 64 Base64 characters.
        ''' </summary>
        Private Const SALT_SIZE As Integer = 16
        Private Const HASH_SIZE As Integer = 32
        Private Const ITERATIONS As Integer = 10000

        ''' <summary>
        ''' Both keys stay Nothing until Init runs, and GetKey refuses to hand them out before then.
        ''' </summary>
        Private Shared CipherKey As Byte()
        Private Shared HashKey As Byte()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Takes the installation's two stored keys; where one is missing, a new one is made and
        ''' handed to the setter to be stored.
        ''' </summary>
        Public Shared Sub Init(value1 As String, value2 As String, setter As Action(Of String, String))
            ' Both keys are replaced together, even when only one was missing. The new values go
            ' to the setter before they are decoded.
            If String.IsNullOrWhiteSpace(value1) OrElse String.IsNullOrWhiteSpace(value2) Then
                ' 32 bytes give an AES-256 key; the 64-byte value keys HMAC-SHA256.
                value1 = Convert.ToBase64String(GetRandomBytes(32))
                value2 = Convert.ToBase64String(GetRandomBytes(64))
                setter(value1, value2)
            End If
            CipherKey = Convert.FromBase64String(value1)
            HashKey = Convert.FromBase64String(value2)
        End Sub

        Public Shared Function Encrypt(value As String) As String
            Return Encrypt(value, GetKey(CipherKey))
        End Function

        ''' <summary>
        ''' Encrypts with the installation's key salted for one use, so that only the same salt decrypts
        ''' </summary>
        Public Shared Function Encrypt(value As String, salt As String) As String
            Return Encrypt(value, SaltKey(salt))
        End Function

        Public Shared Function Decrypt(value As String) As String
            Return Decrypt(value, GetKey(CipherKey))
        End Function

        Public Shared Function Decrypt(value As String, salt As String) As String
            Return Decrypt(value, SaltKey(salt))
        End Function

        Private Shared Function Encrypt(value As String, key As Byte()) As String
            Using aes = CreateAes(key)
                ' A fresh IV is made on each call, so the same value encrypts differently each
                ' time.
                aes.GenerateIV()
                Dim data = Encoding.UTF8.GetBytes(value)
                Using enc = aes.CreateEncryptor()
                    Dim cipher = enc.TransformFinalBlock(data, 0, data.Length)
                    ' The output is Base64 of the 16-byte IV followed by the ciphertext. With the
                    ' default block padding, a 5-byte value gives 16 + 16 = 32 bytes, or 44
                    ' characters.
                    Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
                End Using
            End Using
        End Function

        Private Shared Function Decrypt(value As String, key As Byte()) As String
            Dim data = Convert.FromBase64String(value)
            Using aes = CreateAes(key)
                ' The IV is the first BlockSize \ 8 = 16 bytes; the rest is the ciphertext.
                aes.IV = data.Take(aes.BlockSize \ 8).ToArray()
                Using dec = aes.CreateDecryptor()
                    Dim plain = dec.TransformFinalBlock(data, aes.IV.Length, data.Length - aes.IV.Length)
                    Return Encoding.UTF8.GetString(plain)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Creates a keyed hash with the installation's key
        ''' </summary>
        Public Shared Function CreateHMAC() As HMAC
            ' A new HMAC is created on each call, and the caller disposes it.
            Return New HMACSHA256(GetKey(HashKey))
        End Function

        ''' <summary>
        ''' Generates a random code of letters and digits that are not easily mistaken
        ''' </summary>
        Public Shared Function GenerateCode(length As Integer) As String
            Return New String(GetRandomBytes(length).Select(Function(b) CODE_CHARS(b Mod CODE_CHARS.Length)).ToArray())
        End Function

        Public Shared Function HashPassword(password As String) As String
            Dim salt = GetRandomBytes(SALT_SIZE)
            ' The salt is fresh per call, so one password hashes differently each time.
            ' VerifyPassword reads the salt back from the stored value.
            Using kdf = New Rfc2898DeriveBytes(password, salt, ITERATIONS)
                Return Convert.ToBase64String(salt.Concat(kdf.GetBytes(HASH_SIZE)).ToArray())
            End Using
        End Function

        Public Shared Function VerifyPassword(password As String, hash As String) As Boolean
            Dim data = Convert.FromBase64String(hash)
            ' A value that decodes to anything but 48 bytes is rejected. Text that is not Base64
            ' makes Convert.FromBase64String throw.
            If data.Length <> SALT_SIZE + HASH_SIZE Then Return False
            Using kdf = New Rfc2898DeriveBytes(password, data.Take(SALT_SIZE).ToArray(), ITERATIONS)
                ' The hash is derived again with the stored salt and the same iteration count,
                ' then compared with bytes 16 to 47.
                Return kdf.GetBytes(HASH_SIZE).SequenceEqual(data.Skip(SALT_SIZE))
            End Using
        End Function

        Private Shared Function CreateAes(key As Byte()) As Aes
            Dim alg = Aes.Create()
            alg.Key = key
            Return alg
        End Function

        Private Shared Function SaltKey(salt As String) As Byte()
            ' The per-use key is HMAC-SHA256 of the salt under the cipher key, which gives 32
            ' bytes, the same size as the main AES key.
            Using hmac = New HMACSHA256(GetKey(CipherKey))
                Return hmac.ComputeHash(Encoding.UTF8.GetBytes(salt))
            End Using
        End Function

        Private Shared Function GetKey(key As Byte()) As Byte()
            If key Is Nothing Then Throw New InvalidOperationException("The keys are not loaded: Crypto.Init has not run.")
            Return key
        End Function

        Private Shared Function GetRandomBytes(count As Integer) As Byte()
            ' The VB bound is count - 1, so count 0 gives an empty array, and GenerateCode(0)
            ' returns "".
            Dim data(count - 1) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(data)
            End Using
            Return data
        End Function

    End Class

End Namespace
