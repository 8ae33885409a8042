Imports System.IO
Imports System.Reflection

''' <summary>
''' Checks the codec against the sample save: decoding, refusals, single-class edits and the level
''' table.
''' </summary>
Public Class QzpgwCodecTests
    ''' <summary>
    ''' Shared across tests, so each test that alters bytes clones it first.
    ''' </summary>
    Private Shared ReadOnly Sample As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QZPGW"))

    Private Shared Function CallCodec(name As String, ParamArray args As Object()) As Object
        ' Reaches private static codec members by reflection; a renamed member yields no method
        ' and the call throws.
        Return GetType(QzpgwCodec).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>Writes a CRC over the changed bytes, so only the rule under test refuses the file.</summary>
    Private Shared Function WithCrc(bytes As Byte()) As Byte()
        ' Runs the codec's private Crc32 with arguments 8 and 468 and stores its four bytes at the
        ' start, changing the array in place.
        BitConverter.GetBytes(CUInt(CallCodec("Crc32", bytes, 8, 468))).CopyTo(bytes, 0)
        Return bytes
    End Function

    Private Shared Function Edited(offset As Integer, value As UInteger) As Byte()
        Dim bytes = CType(Sample.Clone(), Byte())
        BitConverter.GetBytes(value).CopyTo(bytes, offset)
        Return bytes
    End Function

    <Fact>
    Public Sub DecodeReadsTheSampleAndRefusesBrokenSaves()
        Dim classes = QzpgwCodec.Decode(Sample).Classes
        Assert.Equal({"Rifleman", "Grenadier", "Scout", "Automatic Rifleman"}, classes.Select(Function(c) c.Name))
        Assert.Equal({1500UI, 8480UI, 100000UI, 306200UI}, classes.Select(Function(c) c.Xp))
        Assert.Equal({1, 3, 12, 20}, classes.Select(Function(c) c.Level))

        Dim sizeAndVersion = "QZPGW does not have the expected size and version."
        ' A truncated copy, one with an extra byte, and copies with 3 at offset 4 or 469 at offset
        ' 8 (each given a valid CRC) all fail the size and version check.
        For Each broken In {Sample.Take(4115).ToArray(), Sample.Concat({0}).ToArray(), WithCrc(Edited(4, 3UI)), WithCrc(Edited(8, 469UI))}
            Assert.Equal(sizeAndVersion, Assert.Throws(Of InvalidDataException)(Sub() QzpgwCodec.Decode(broken)).Message)
        Next

        Dim flipped = CType(Sample.Clone(), Byte())
        ' Flipping one bit at byte 475 without a new CRC gives the CRC message instead.
        flipped(475) = flipped(475) Xor CByte(1)
        Assert.Equal("QZPGW failed its CRC check.", Assert.Throws(Of InvalidDataException)(Sub() QzpgwCodec.Decode(flipped)).Message)

        Dim plaintext = QzpgwCodec.Decode(Sample).Plaintext
        ' The word at plaintext index 97 holds Grenadier's XP; 306201 is one over the maximum.
        BitConverter.GetBytes(306201UI).CopyTo(plaintext, 97 * 4)
        Dim overMaximum = CType(Sample.Clone(), Byte())
        ' The edited plaintext goes through TransformAes and back to offset 12, then gets a fresh
        ' CRC so only the XP maximum refuses it.
        CType(CallCodec("TransformAes", plaintext, True), Byte()).CopyTo(overMaximum, 12)
        Assert.Equal("Grenadier XP exceeds the configured maximum.", Assert.Throws(Of InvalidDataException)(Sub() QzpgwCodec.Decode(WithCrc(overMaximum))).Message)
    End Sub

    <Fact>
    Public Sub ChangeClassXpRewritesOnlyThatClass()
        Dim changed = QzpgwCodec.ChangeClassXp(Sample, 2, 25600UI)
        Assert.Equal({1500UI, 8480UI, 25600UI, 306200UI}, QzpgwCodec.Decode(changed).Classes.Select(Function(c) c.Xp))

        Dim before = QzpgwCodec.Decode(Sample).Plaintext
        Dim after = QzpgwCodec.Decode(changed).Plaintext
        ' Patching the Scout word at index 98 in the old plaintext must give the new plaintext
        ' exactly, so nothing else changed.
        BitConverter.GetBytes(25600UI).CopyTo(before, 98 * 4)
        Assert.Equal(before, after)
        ' Outside bytes 0 to 3 and 12 to 523 the file is untouched.
        Assert.All(Enumerable.Range(0, Sample.Length).Where(Function(i) i >= 4 AndAlso (i < 12 OrElse i >= 524)),
                   Sub(i) Assert.Equal(Sample(i), changed(i)))

        ' Class indexes outside 0 to 3 and XP above 306200 are rejected.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() QzpgwCodec.ChangeClassXp(Sample, -1, 0UI))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() QzpgwCodec.ChangeClassXp(Sample, 4, 0UI))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() QzpgwCodec.ChangeClassXp(Sample, 0, 306201UI))
    End Sub

    <Fact>
    Public Sub LevelsFollowTheThresholds()
        ' Worked thresholds: 3999 is still level 1, 4000 starts level 2, 306199 is level 19 and
        ' 306200 is level 20.
        Assert.Equal({1, 1, 2, 19, 20}, {0UI, 3999UI, 4000UI, 306199UI, 306200UI}.Select(AddressOf QzpgwCodec.GetLevel))
        Assert.Equal(0UI, QzpgwCodec.GetXpForLevel(1))
        Assert.Equal(306200UI, QzpgwCodec.GetXpForLevel(20))
        ' Only levels 1 to 20 have a starting XP.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() QzpgwCodec.GetXpForLevel(0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() QzpgwCodec.GetXpForLevel(21))
    End Sub
End Class
