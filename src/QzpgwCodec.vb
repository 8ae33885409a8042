' Reads and edits a fixed-size save file whose header holds a CRC-32 and two format words, and
' whose 512-byte body is AES-ECB encrypted. Decode checks size, format, CRC and an AES round trip,
' then reads four little-endian XP words from the plaintext and maps each to a level through the
' threshold table. ChangeClassXp decodes the source, patches one XP word in a copy of the
' plaintext and re-encrypts it into a copy of the file. It then recomputes the CRC and confirms
' the result by decoding again and comparing every other plaintext byte. GetLevel and
' GetXpForLevel convert between XP and levels using the same table.
Imports System.Buffers.Binary
Imports System.IO
Imports System.Security.Cryptography

Friend NotInheritable Class ClassProgress
    Friend ReadOnly Property Index As Integer
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Xp As UInteger
    Friend ReadOnly Property Level As Integer

    Friend Sub New(index As Integer, className As String, xp As UInteger, level As Integer)
        Me.Index = index
        Name = className
        Me.Xp = xp
        Me.Level = level
    End Sub
End Class

Friend NotInheritable Class SaveProfile
    Friend ReadOnly Property Plaintext As Byte()
    Friend ReadOnly Property Classes As ClassProgress()

    Friend Sub New(plaintext As Byte(), classes As ClassProgress())
        Me.Plaintext = plaintext
        Me.Classes = classes
    End Sub
End Class

''' PGW/QZPGW includes an AES-256-ECB block.
''' The XP stats are kept as four 32-bit values starting at word 96 of that block.
Friend NotInheritable Class QzpgwCodec
    Private Const ExpectedFileLength As Integer = 4116
    Private Const CipherOffset As Integer = 12
    Private Const CipherLength As Integer = 512
    Private Const CrcOffset As Integer = 8
    Private Const CrcLength As Integer = 468
    Private Const StatsOffset As Integer = 96
    Private Const MaxClassXp As UInteger = 306200UI


    ''' <summary>
    ''' 64 hex digits give a 32-byte key, which selects AES-256.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = SoapHexBinary.Parse("BF238E52208261B11FB50901E78E45AC4660153565F09295305484E1F05166EC").Value
    Friend Shared ReadOnly ClassNames As String() = {"Rifleman", "Grenadier", "Scout", "Automatic Rifleman"}

    ''' Progress thresholds.
    ''' Level 20 needs 306200 XP.
    Private Shared ReadOnly Thresholds As UInteger() = {0UI, 4000UI, 8480UI, 13520UI, 19200UI, 25600UI, 32800UI, 41000UI, 50400UI, 61200UI, 73600UI, 87800UI, 104200UI, 123200UI, 145200UI, 170600UI, 199400UI, 231600UI, 267200UI, 306200UI}

    Friend Shared Function Decode([file] As Byte()) As SaveProfile
        ' The file must be exactly 4116 bytes, the word at offset 4 must be 2, and the word at
        ' offset 8 must equal the CRC length of 468.
        If [file].Length <> ExpectedFileLength OrElse ReadUInt32([file], 4) <> 2UI OrElse ReadUInt32([file], 8) <> CrcLength Then
            Throw New InvalidDataException("QZPGW does not have the expected size and version.")
        End If

        ' The checksum covers file bytes 8 through 475, which includes ciphertext bytes 12 through
        ' 475. It is stored at offset 0.
        If Crc32([file], CrcOffset, CrcLength) <> ReadUInt32([file], 0) Then
            Throw New InvalidDataException("QZPGW failed its CRC check.")
        End If

        Dim encrypted As Byte() = New Byte(CipherLength - 1) {}
        Buffer.BlockCopy([file], CipherOffset, encrypted, 0, CipherLength)
        Dim plaintext As Byte() = TransformAes(encrypted, False)
        If Not CryptographicOperations.FixedTimeEquals(encrypted, TransformAes(plaintext, True)) Then
            Throw New InvalidDataException("The AES block failed its round-trip check.")
        End If

        Dim classes As ClassProgress() = New ClassProgress(3) {}
        For i As Integer = 0 To classes.Length - 1
            ' Class i sits at plaintext word 96+i, so Scout (i=2) occupies bytes 392 through 395.
            Dim xp As UInteger = ReadUInt32(plaintext, (StatsOffset + i) * 4)
            ' One out-of-range class rejects the whole file.
            If xp > MaxClassXp Then
                Throw New InvalidDataException($"{ClassNames(i)} XP exceeds the configured maximum.")
            End If

            classes(i) = New ClassProgress(i, ClassNames(i), xp, GetLevel(xp))
        Next

        Return New SaveProfile(plaintext, classes)
    End Function

    ''' <summary>
    ''' Returns a new array and leaves source untouched. The source is fully validated by Decode
    ''' before any change is made.
    ''' </summary>
    Friend Shared Function ChangeClassXp(source As Byte(), classIndex As Integer, xp As UInteger) As Byte()
        If classIndex < 0 OrElse classIndex > 3 Then
            Throw New ArgumentOutOfRangeException(NameOf(classIndex))
        End If

        If xp > MaxClassXp Then
            Throw New ArgumentOutOfRangeException(NameOf(xp), "Maximum XP is 306200.")
        End If

        Dim profile As SaveProfile = Decode(source)
        Dim plaintext As Byte() = CType(profile.Plaintext.Clone(), Byte())
        Dim offset As Integer = (StatsOffset + classIndex) * 4
        WriteUInt32(plaintext, offset, xp)
        ' Cloning keeps the header and every byte after the ciphertext region (offsets 524 to
        ' 4115) exactly as they were.
        Dim output As Byte() = CType(source.Clone(), Byte())
        Buffer.BlockCopy(TransformAes(plaintext, True), 0, output, CipherOffset, CipherLength)
        ' This must follow the block copy, because the CRC range overlaps the new ciphertext.
        WriteUInt32(output, 0, Crc32(output, CrcOffset, CrcLength))

        ' Decoding again checks the new CRC, the format words and the written value together.
        If Decode(output).Classes(classIndex).Xp <> xp Then
            Throw New InvalidDataException("XP could not be confirmed after encrypting the save.")
        End If

        For i As Integer = 0 To plaintext.Length - 1
            If i < offset OrElse i >= offset + 4 Then
                If plaintext(i) <> profile.Plaintext(i) Then
                    Throw New InvalidDataException("Changes were detected outside the selected XP field.")
                End If
            End If
        Next

        Return output
    End Function

    ''' <summary>
    ''' Returns the highest level whose threshold xp reaches. For example, 8480 passes 4000 and
    ''' 8480, stops at 13520 and gives 3; 0 gives 1; 306200 gives 20.
    ''' </summary>
    Friend Shared Function GetLevel(xp As UInteger) As Integer
        Dim level As Integer = 1
        For index As Integer = 1 To Thresholds.Length - 1
            If xp < Thresholds(index) Then Exit For
            level = index + 1
        Next

        Return level
    End Function

    ''' <summary>
    ''' Inverse of GetLevel for levels 1 to 20: level 1 gives 0 and level 20 gives 306200.
    ''' </summary>
    Friend Shared Function GetXpForLevel(level As Integer) As UInteger
        If level < 1 OrElse level > Thresholds.Length Then
            Throw New ArgumentOutOfRangeException(NameOf(level))
        End If

        Return Thresholds(level - 1)
    End Function

    ''' <summary>
    ''' With ECB and no padding, the input must be a multiple of 16 bytes; 512 bytes form 32
    ''' independent blocks. Changing one XP word therefore alters only the 16-byte block that
    ''' contains it.
    ''' </summary>
    Private Shared Function TransformAes(bytes As Byte(), encrypt As Boolean) As Byte()
        Using cipher As Aes = Aes.Create()
            cipher.Mode = CipherMode.ECB
            cipher.Padding = PaddingMode.None
            cipher.Key = Key
            Using transform As ICryptoTransform = If(encrypt, cipher.CreateEncryptor(), cipher.CreateDecryptor())
                Return transform.TransformFinalBlock(bytes, 0, bytes.Length)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Standard reflected CRC-32 with polynomial 0xEDB88320, an all-ones start value and a final
    ''' inversion, the same checksum used by zip. "123456789" yields CBF43926.
    ''' </summary>
    Private Shared Function Crc32(bytes As Byte(), offset As Integer, count As Integer) As UInteger
        Dim crc As UInteger = UInteger.MaxValue
        For index As Integer = offset To offset + count - 1
            crc = crc Xor bytes(index)
            For bit As Integer = 0 To 7
                If (crc And 1UI) <> 0UI Then
                    crc = (crc >> 1) Xor &HEDB88320UI
                Else
                    crc = crc >> 1
                End If
            Next
        Next

        Return Not crc
    End Function

    Private Shared Function ReadUInt32(bytes As Byte(), offset As Integer) As UInteger
        ' Little-endian. AsSpan throws if fewer than 4 bytes remain at offset.
        Return BinaryPrimitives.ReadUInt32LittleEndian(bytes.AsSpan(offset, 4))
    End Function

    Private Shared Sub WriteUInt32(bytes As Byte(), offset As Integer, value As UInteger)
        BinaryPrimitives.WriteUInt32LittleEndian(bytes.AsSpan(offset, 4), value)
    End Sub
End Class
