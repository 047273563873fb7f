Namespace LanleRen
Public Class Encryption

    ''' <summary>
    ''' Holds the last progress figure written through Percent by EncryptStream or DecryptStream; it
    ''' starts at 0 and is not reset between runs.
    ''' </summary>
    Dim intPercent As Integer = 0
    ''' <summary>
    ''' Holds the bytes-per-second figure computed by CalcBps and exposed through Speedbps.
    ''' </summary>
    Private lngSpeedbps As Long
    ''' <summary>
    ''' Base64 text decoded in New and assigned to sa.IV.
    ''' </summary>
    Private myb64IV As String = "REPLACE_WITH_BASE64_IV"
    Private myb64KEY As String = "REPLACE_WITH_BASE64_KEY"
    ''' <summary>
    ''' Built once in New; both stream methods and EncryptString draw fresh transforms from it, so
    ''' every operation uses the same key and IV.
    ''' </summary>
    Private sa As Security.Cryptography.SymmetricAlgorithm

    ''' <summary>
    ''' New sets this to TripleDES and builds sa from it there, so assigning it afterwards does not
    ''' change sa.
    ''' </summary>
    Public SelectedKeyType As KeyType = KeyType.TripleDES

    ''' <summary>
    ''' Each member's name, not its number, is what New passes to SymmetricAlgorithm.Create.
    ''' </summary>
    Public Enum KeyType
        DES = &H1
        RC2 = &H2
        Rijndael = &H3
        TripleDES = &H0
    End Enum

    'Accepts ticks elapsed and previous and current source position
    'Returns estimated bytes/sec transfer speed
    Private Function CalcBps(ByVal TimeElapsed As Long, ByVal StartSize As Long, ByVal EndSize As Long) As Long

        ' Ticks are 100 ns, so dividing by 10,000,000 gives seconds; 5,000,000 bytes over
        ' 20,000,000 ticks (2 s) gives 2,500,000.
        CalcBps = (EndSize - StartSize) / (TimeElapsed / 10000000)
        lngSpeedbps = CalcBps

    End Function

    'Decrypts file to file using streams
    Public Sub DecryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)

        Dim fsIn As IO.FileStream = Nothing
        Dim fsOut As IO.FileStream = Nothing

        Try

            ' Create truncates an existing output file, and the Finally block closes both streams
            ' after DecryptStream returns.
            fsIn = New IO.FileStream(FileInPath, IO.FileMode.Open, IO.FileAccess.Read)
            fsOut = New IO.FileStream(FileOutPath, IO.FileMode.Create, IO.FileAccess.Write)

            DecryptStream(fsIn, fsOut)

        Catch ex As Exception

            Throw ex

        Finally

            If fsIn IsNot Nothing Then fsIn.Close()
            fsIn = Nothing
            If fsOut IsNot Nothing Then fsOut.Close()
            fsOut = Nothing

        End Try

    End Sub

    'Decrypts input stream and writes to output stream
    Public Sub DecryptStream(ByVal fsIn As IO.Stream, ByRef fsOut As IO.Stream)

        Dim prevPos As Integer = 0
        Dim Read As Integer = 0
        Dim bytesin As Long = 0
        Dim lastBpsCalc As Long = 0
        Dim ticksDiff As Long = 0

        Dim dec As Security.Cryptography.ICryptoTransform
        ' A new decryptor per call keeps one run's transform state out of the next.
        dec = sa.CreateDecryptor()

        ' A VB array bound of 2048 gives 2049 elements, so each read asks for up to 2049 bytes.
        Dim Buffer(2048) As Byte
        Dim cs As Security.Cryptography.CryptoStream = New Security.Cryptography.CryptoStream(fsIn, dec, Security.Cryptography.CryptoStreamMode.Read)
        ' Rewinds the ciphertext source so decryption starts at its first byte.
        fsIn.Position = 0
        Read = cs.Read(Buffer, 0, Buffer.Length)
        lastBpsCalc = Now.Ticks
        Do While Read > 0
            fsOut.Write(Buffer, 0, Read)
            ticksDiff = Now.Ticks - lastBpsCalc
            ' Speed is recalculated at most about once per second, measured over source bytes
            ' consumed since the last calculation.
            If ticksDiff > 10000000 Then
                CalcBps(ticksDiff, bytesin, fsIn.Position)
                bytesin = fsIn.Position
                lastBpsCalc = Now.Ticks
            End If
            ' Progress follows ciphertext read from fsIn, not plaintext written; 1024 of 4096
            ' bytes gives 25. An empty source never enters the loop, so Length is never zero here.
            Percent = Math.Round((fsIn.Position / fsIn.Length) * 100, 0)
            If prevPos <> Percent Then
                prevPos = Percent
            End If
            Read = cs.Read(Buffer, 0, Buffer.Length)
        Loop

        ' Both streams are rewound so a caller holding them can read from the start.
        fsOut.Position = 0
        fsIn.Position = 0

        cs = Nothing

    End Sub

    'Encrypts file to file using streams
    Public Sub EncryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)

        Dim fsIn As IO.FileStream = Nothing
        Dim fsOut As IO.FileStream = Nothing

        Try

            fsIn = New IO.FileStream(FileInPath, IO.FileMode.Open, IO.FileAccess.Read)
            fsOut = New IO.FileStream(FileOutPath, IO.FileMode.Create, IO.FileAccess.Write)

            EncryptStream(fsIn, fsOut)

        Catch ex As Exception

            Throw ex

        Finally

            If fsIn IsNot Nothing Then fsIn.Close()
            fsIn = Nothing
            If fsOut IsNot Nothing Then fsOut.Close()
            fsOut = Nothing

        End Try

    End Sub

    'Encrypts input stream and writes to output stream
    Public Sub EncryptStream(ByVal fsIn As IO.Stream, ByRef fsOut As IO.Stream)

        Dim prevPos As Integer = 0
        Dim Read As Integer = 0
        Dim bytesin As Long = 0
        Dim lastBpsCalc As Long = 0
        Dim ticksDiff As Long = 0

        Dim enc As Security.Cryptography.ICryptoTransform
        ' Uses the same key and IV as the decryptor, which is what lets DecryptStream reverse this
        ' output.
        enc = sa.CreateEncryptor()

        Dim Buffer(2048) As Byte
        ' The CryptoStream wraps the destination in Write mode: plaintext goes in and ciphertext
        ' reaches fsOut.
        Dim cs As Security.Cryptography.CryptoStream = New Security.Cryptography.CryptoStream(fsOut, enc, Security.Cryptography.CryptoStreamMode.Write)
        fsIn.Position = 0
        Read = fsIn.Read(Buffer, 0, Buffer.Length)
        lastBpsCalc = Now.Ticks
        Do While Read > 0
            cs.Write(Buffer, 0, Read)
            ticksDiff = Now.Ticks - lastBpsCalc
            If ticksDiff > 10000000 Then
                CalcBps(ticksDiff, bytesin, fsIn.Position)
                bytesin = fsIn.Position
                lastBpsCalc = Now.Ticks
            End If
            Percent = Math.Round((fsIn.Position / fsIn.Length) * 100, 0)
            If prevPos <> Percent Then
                prevPos = Percent
            End If

            Read = fsIn.Read(Buffer, 0, Buffer.Length)
        Loop

        ' Writes the padded final block; without it the last partial block never reaches fsOut and
        ' decryption of the output fails.
        cs.FlushFinalBlock()

        fsOut.Position = 0
        fsIn.Position = 0

        cs = Nothing

    End Sub

    'Encrypts a string and returns the encrypted string
    Public Function EncryptString(ByVal Data As String) As String

        ' The platform's default encoding turns the text into bytes, so decrypting it back to the
        ' same text relies on that same encoding.
        Dim b() As Byte = System.Text.Encoding.Default.GetBytes(Data)

        ' TransformFinalBlock encrypts and pads the whole input in one call, and Base64 makes the
        ' ciphertext printable.
        EncryptString = Convert.ToBase64String(sa.CreateEncryptor.TransformFinalBlock(b, 0, b.Length))

    End Function

    Public Property Percent() As Integer
        Get
            Return intPercent
        End Get
        Set(ByVal value As Integer)
            intPercent = value
        End Set
    End Property

    Public Property Speedbps() As Long
        Get
            Return lngSpeedbps
        End Get
        Set(ByVal value As Long)
            lngSpeedbps = value
        End Set
    End Property

    Public Sub New()
        SelectedKeyType = KeyType.TripleDES
        ' Create resolves the algorithm by name, here the text "TripleDES" from the enum member.
        sa = Security.Cryptography.SymmetricAlgorithm.Create(SelectedKeyType.ToString)
        ' The decoded key and IV must have lengths the algorithm accepts, or these assignments
        ' throw and construction fails.
        sa.Key = Convert.FromBase64String(myb64KEY)
        sa.IV = Convert.FromBase64String(myb64IV)
    End Sub

End Class
End Namespace
