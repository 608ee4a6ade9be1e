Option Strict Off
Option Explicit On

Module FatArchive
    ''' <summary>
    ''' Holds the archive most recently read by Open_Zbig. Generate_bh and generate_TronkFat read
    ''' only from here, so they must be called after Open_Zbig for the same archive and before the
    ''' next one is opened.
    ''' </summary>
    Public Zdata As ArchiveHeader

    ''' <summary>
    ''' Running total of entries over every Open_Zbig call. Nothing here resets it, and Generate_fat
    ''' sizes the whole table from it, so it must cover exactly the archives whose records are in
    ''' ExaFAT.
    ''' </summary>
    Public TotalFatEntry As UInteger

    Public Graficpass As Double

    Public Dirprogram, Testo, Scritto As String

    ''' <summary>
    ''' Keeps the raw big-endian offset and size bytes alongside their decoded values, because
    ''' Generate_bh and generate_TronkFat copy the raw bytes directly.
    ''' </summary>
    Structure FatEntry
        Dim offset_entry As Byte()
        Dim Offset As Integer
        Dim size_entry As Byte()
        Dim Size As Integer
        Dim compressed As Boolean
        Dim packed As Byte()
        ''' <summary>
        ''' Name bytes including the terminating zero, so Length is the name length plus one.
        ''' </summary>
        Dim txt_entry As Byte()
        Dim hash_entry As UInteger
    End Structure
    Structure ArchiveHeader
        Dim type_big As Integer
        Dim leng_big As Integer
        ''' <summary>
        ''' Entry count bytes exactly as read from offsets 8 to 11, copied unchanged into the header
        ''' file.
        ''' </summary>
        Dim num_entry As Byte()
        Dim EntryCount As Integer
        Dim end_header As Byte()
        Dim Entries() As FatEntry
    End Structure

    Public Sub Open_Zbig(ByVal path_Zbig As String, _
                         ByRef zd As Short)

        ReDim Zdata.num_entry(3)
        ReDim Zdata.end_header(3)

        Dim romread As System.IO.Stream
        Dim mioread As System.IO.BinaryReader

        'FILE PER LETTURA
        romread = System.IO.File.Open(path_Zbig, IO.FileMode.Open, IO.FileAccess.Read)

        'VIA DI LETTURA
        mioread = New System.IO.BinaryReader(romread)

        ' Files shorter than 12 bytes cannot hold the entry count, so the archive counts as empty
        ' and TotalFatEntry is left unchanged.
        If romread.Length < 12 Then
            Zdata.EntryCount = 0
            mioread.Close()
            romread.Close()
            Exit Sub
        End If

        Zdata.leng_big = romread.Length

        ' The count is read from bytes 8 to 11; the first eight bytes are skipped. The four bytes
        ' after the count are kept in end_header, so the entry table starts at offset 16.
        Idx = 8

        mioread.BaseStream.Seek(Idx, IO.SeekOrigin.Begin)

        Dim x As Short

        For x = 0 To 3
            Zdata.num_entry(x) = mioread.ReadByte
        Next x

        Zdata.EntryCount = ReadBigEndianUInt32(Zdata.num_entry)

        If Zdata.EntryCount < 1 Then
            mioread.Close()
            romread.Close()
            Exit Sub
        End If

        For x = 0 To 3
            Zdata.end_header(x) = mioread.ReadByte
        Next x

        ReDim Zdata.Entries(Zdata.EntryCount - 1)

        Dim i As Short

        ' Each table record is a 4-byte offset, a 4-byte size and a zero-terminated name, packed
        ' back to back with no padding.
        For i = 0 To Zdata.EntryCount - 1

            ReDim Zdata.Entries(i).offset_entry(3)

            ReDim Zdata.Entries(i).size_entry(3)

            ReDim Zdata.Entries(i).packed(2)

            For x = 0 To 3
                Zdata.Entries(i).offset_entry(x) = mioread.ReadByte
            Next x

            For x = 0 To 3
                Zdata.Entries(i).size_entry(x) = mioread.ReadByte
            Next x

            Zdata.Entries(i).Offset = ReadBigEndianUInt32(Zdata.Entries(i).offset_entry)

            Zdata.Entries(i).Size = ReadBigEndianUInt32(Zdata.Entries(i).size_entry)

            ReDim Zdata.Entries(i).txt_entry(50)

            ' Reads bytes up to and including the zero terminator, then trims the array to that
            ' length. A 5-byte name therefore gives a 6-element array.
            x = 0
            Do
                If x > UBound(Zdata.Entries(i).txt_entry) Then ReDim Preserve Zdata.Entries(i).txt_entry(x + 50)
                Zdata.Entries(i).txt_entry(x) = mioread.ReadByte
                x += 1
            Loop Until Zdata.Entries(i).txt_entry(x - 1) = 0
            ReDim Preserve Zdata.Entries(i).txt_entry(x - 1)

        Next i

        ' Runs as a second pass, after the whole table has been read, because each Seek here moves
        ' the reader away from the table.
        For i = 0 To Zdata.EntryCount - 1
            If (Zdata.Entries(i).Size = 0) Then
                Zdata.Entries(i).compressed = False
            Else
                mioread.BaseStream.Seek(Zdata.Entries(i).Offset, IO.SeekOrigin.Begin)
                ' VB's And does not short-circuit, so both marker bytes are always consumed. When
                ' the pair is &H10 &HFB, the next three bytes are stored in packed. Entries with
                ' Size 0 are never read.
                If (mioread.ReadByte = &H10) And (mioread.ReadByte = &HFB) Then
                    Zdata.Entries(i).compressed = True
                    Zdata.Entries(i).packed(0) = mioread.ReadByte
                    Zdata.Entries(i).packed(1) = mioread.ReadByte
                    Zdata.Entries(i).packed(2) = mioread.ReadByte
                Else
                    Zdata.Entries(i).compressed = False
                End If
            End If
        Next i

        ' The file is closed before hashing because the hash works only on the names already in
        ' memory.
        mioread.Close()
        romread.Close()

        Dim sum As ULong
        Dim j As Short

        For i = 0 To Zdata.EntryCount - 1

            ' Each name hash is sum = (sum + byte) * 33, kept to 32 bits and seeded with
            ' StartHash. The loop stops at Length - 2, so the terminator is left out.
            sum = StartHash

            For j = 0 To Zdata.Entries(i).txt_entry.Length - 2
                sum = sum + Zdata.Entries(i).txt_entry(j)
                sum = sum * 33
                ' Shifting the ULong left and then right by 32 clears the upper half. This keeps
                ' sum modulo 2^32, so the CUInt conversion below cannot overflow.
                sum = (sum << 32) >> 32
            Next j

            Zdata.Entries(i).hash_entry = CUInt(sum)

            ' Hashes equal to bescene or fescene are replaced with fixed values, and those
            ' replacements are what end up in the FAT.
            If Zdata.Entries(i).hash_entry = bescene Then Zdata.Entries(i).hash_entry = &HB775AF04UI
            If Zdata.Entries(i).hash_entry = fescene Then Zdata.Entries(i).hash_entry = &HCCE88408UI

        Next i

        TotalFatEntry += Zdata.EntryCount

    End Sub

    Public Sub Generate_bh(ByVal path_bh As String, _
                           ByRef zd As Short)

        Dim n_end As UInteger

        ' The header is 16 bytes plus 8 bytes per entry. For example, 3 entries give n_end = 40.
        n_end = (Zdata.EntryCount << 3) + 16

        ReDim ExaTxt(n_end - 1)

        ExaTxt(0) = &H42
        ExaTxt(1) = &H49
        ExaTxt(2) = &H4E
        ExaTxt(3) = &H46

        ' Stores n_end little-endian at bytes 4 to 7. Bytes 12 to 15 below hold the same value in
        ' reverse byte order, which makes it big-endian.
        ExaTxt(4) = n_end And &HFF
        ExaTxt(5) = (n_end >> 8) And &HFF
        ExaTxt(6) = (n_end >> 16) And &HFF
        ExaTxt(7) = (n_end >> 24) And &HFF

        For Idx = 8 To 11
            ExaTxt(Idx) = Zdata.num_entry(Idx - 8)
        Next

        ExaTxt(12) = ExaTxt(7)
        ExaTxt(13) = ExaTxt(6)
        ExaTxt(14) = ExaTxt(5)
        ExaTxt(15) = ExaTxt(4)

        Dim j As Integer

        For j = 0 To Zdata.EntryCount - 1

            ' Each entry occupies 8 bytes starting at 16 + j*8: the raw big-endian offset, then
            ' the raw big-endian size.
            Idx = (j << 3) + 16

            ExaTxt(Idx) = Zdata.Entries(j).offset_entry(0)
            ExaTxt(Idx + 1) = Zdata.Entries(j).offset_entry(1)
            ExaTxt(Idx + 2) = Zdata.Entries(j).offset_entry(2)
            ExaTxt(Idx + 3) = Zdata.Entries(j).offset_entry(3)

            ExaTxt(Idx + 4) = Zdata.Entries(j).size_entry(0)
            ExaTxt(Idx + 5) = Zdata.Entries(j).size_entry(1)
            ExaTxt(Idx + 6) = Zdata.Entries(j).size_entry(2)
            ExaTxt(Idx + 7) = Zdata.Entries(j).size_entry(3)

        Next j

        ' CreateNew throws an IOException if the file already exists, so an existing output is
        ' never overwritten.
        Dim fs As New System.IO.FileStream(path_bh, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
        fs.Write(ExaTxt, 0, ExaTxt.Length)
        fs.Close()

    End Sub

    ''' <summary>
    ''' Appends exactly 12 bytes per entry at iFAT: a 4-byte little-endian hash, a 3-byte entry
    ''' index, one archive byte taken from zd, and a 4-byte size field. ExaFAT must already be large
    ''' enough from iFAT onward.
    ''' </summary>
    Public Sub generate_TronkFat(ByRef zd As Short)

        Dim ze As UInteger

        Dim i As Short

        If Zdata.EntryCount > 0 Then
            For i = 0 To Zdata.EntryCount - 1

                ExaFAT(iFAT) = Zdata.Entries(i).hash_entry And &HFF
                ExaFAT(iFAT + 1) = (Zdata.Entries(i).hash_entry >> 8) And &HFF
                ExaFAT(iFAT + 2) = (Zdata.Entries(i).hash_entry >> 16) And &HFF
                ExaFAT(iFAT + 3) = (Zdata.Entries(i).hash_entry >> 24) And &HFF
                iFAT += 4

                ' Uses the entry's position within this archive, of which only the low 24 bits are
                ' written, little-endian.
                ze = CUInt(i)

                ExaFAT(iFAT) = ze And &HFF
                ExaFAT(iFAT + 1) = (ze >> 8) And &HFF
                ExaFAT(iFAT + 2) = (ze >> 16) And &HFF
                iFAT += 3

                If Zdata.Entries(i).compressed Then

                    ' The high bit marks a compressed entry. For example, zd = 5 gives &H85.
                    ExaFAT(iFAT) = zd Or &H80
                    iFAT += 1

                    ' Packs the first four name bytes big-endian. Name bytes &H6D &H37 &H32 &H33
                    ' give &H6D373233, which equals Prefix723.
                    If Zdata.Entries(i).txt_entry.Length < 4 Then ReDim Preserve Zdata.Entries(i).txt_entry(3)
                    ze = Zdata.Entries(i).txt_entry(0)
                    ze <<= 8
                    ze += Zdata.Entries(i).txt_entry(1)
                    ze <<= 8
                    ze += Zdata.Entries(i).txt_entry(2)
                    ze <<= 8
                    ze += Zdata.Entries(i).txt_entry(3)
                    If Zdata.Entries(i).txt_entry(0) = &H6D Then
                        ' For names starting with &H6D, a prefix match writes a fixed four-byte
                        ' value in place of the packed bytes. Prefix228 matches only when the name
                        ' plus terminator is under 20 bytes.
                        If (ze = Prefix228) And (Zdata.Entries(i).txt_entry.Length < 20) Then
                            ExaFAT(iFAT) = &H10
                            ExaFAT(iFAT + 1) = &H9E
                            ExaFAT(iFAT + 2) = &H8
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf (ze = Prefix432) Or (ze = Prefix495) Then
                            ExaFAT(iFAT) = &H90
                            ExaFAT(iFAT + 1) = &HCA
                            ExaFAT(iFAT + 2) = &H4
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf (ze = Prefix222) Then
                            ExaFAT(iFAT) = &H50
                            ExaFAT(iFAT + 1) = &H7C
                            ExaFAT(iFAT + 2) = &H1
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf (ze = Prefix44) Then
                            ExaFAT(iFAT) = &HE0
                            ExaFAT(iFAT + 1) = &H49
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf (ze = Prefix43) Then
                            ExaFAT(iFAT) = &H90
                            ExaFAT(iFAT + 1) = &H49
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf ze = Prefix723 Then
                            ExaFAT(iFAT) = &H40
                            ExaFAT(iFAT + 1) = &H98
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf ze = Prefix726 Then
                            ExaFAT(iFAT) = &H90
                            ExaFAT(iFAT + 1) = &H40
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf ze = Prefix727 Then
                            ExaFAT(iFAT) = &H70
                            ExaFAT(iFAT + 1) = &H32
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf ze = Prefix728 Then
                            ExaFAT(iFAT) = &H50
                            ExaFAT(iFAT + 1) = &HE5
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        ElseIf ze = Prefix316 Then
                            ExaFAT(iFAT) = &HD0
                            ExaFAT(iFAT + 1) = &H68
                            ExaFAT(iFAT + 2) = 0
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        Else
                            ' Writes the three bytes read after the marker in reverse order, then
                            ' a zero. Packed bytes 01 02 03 become 03 02 01 00.
                            ExaFAT(iFAT) = Zdata.Entries(i).packed(2)
                            ExaFAT(iFAT + 1) = Zdata.Entries(i).packed(1)
                            ExaFAT(iFAT + 2) = Zdata.Entries(i).packed(0)
                            ExaFAT(iFAT + 3) = 0
                            iFAT += 4
                        End If
                    ElseIf (Zdata.Entries(i).hash_entry = script) Or (Zdata.Entries(i).hash_entry = setplays) Then
                        ExaFAT(iFAT - 1) = zd
                        ExaFAT(iFAT) = Zdata.Entries(i).size_entry(3)
                        ExaFAT(iFAT + 1) = Zdata.Entries(i).size_entry(2)
                        ExaFAT(iFAT + 2) = Zdata.Entries(i).size_entry(1)
                        ExaFAT(iFAT + 3) = Zdata.Entries(i).size_entry(0)
                        iFAT += 4
                    Else
                        ExaFAT(iFAT) = Zdata.Entries(i).packed(2)
                        ExaFAT(iFAT + 1) = Zdata.Entries(i).packed(1)
                        ExaFAT(iFAT + 2) = Zdata.Entries(i).packed(0)
                        ExaFAT(iFAT + 3) = 0
                        iFAT += 4
                    End If

                Else

                    ' Reversing the stored big-endian size makes it little-endian. Size bytes 00
                    ' 00 01 02 are written as 02 01 00 00.
                    ExaFAT(iFAT) = zd
                    iFAT += 1
                    ExaFAT(iFAT) = Zdata.Entries(i).size_entry(3)
                    ExaFAT(iFAT + 1) = Zdata.Entries(i).size_entry(2)
                    ExaFAT(iFAT + 2) = Zdata.Entries(i).size_entry(1)
                    ExaFAT(iFAT + 3) = Zdata.Entries(i).size_entry(0)
                    iFAT += 4

                End If

            Next
        End If

    End Sub

    Public Sub Generate_fat(ByVal path_fat As String)

        Dim fs As System.IO.FileStream

        Dim bFatHead() As Byte = {&H42, &H46, &H41, &H54, &H62, &H2C, &H2, &H0, &H63, _
            &H0, &H0, &H0}

        Dim pFatFind() As Byte = {&HFF, &HFF, &HFF, &HFF, &HC, &H0, &H0, &H0}

        Dim tf As UInteger

        Dim i As Byte
        Dim j As Short
        Dim p As Byte()
        Dim x As Short

        ' The table is 1608 header bytes, then 12 bytes per entry, then 4 tail bytes. With
        ' TotalFatEntry = 10, tf = 1731 and the array holds 1732 bytes.
        tf = TotalFatEntry * 12 + 1611
        ' ReDim Preserve keeps existing contents. Entry records already placed from index 1608
        ' onward by generate_TronkFat survive, because only indices 0 to 1607 and the last four
        ' bytes are written here.
        ReDim Preserve ExaFAT(tf)
        iFAT = 0

        For Each i In bFatHead
            ExaFAT(iFAT) = i
            iFAT += 1
        Next

        ' Writes 99 slots of 16 bytes each, for 1584 bytes. Bytes 7 and 8 of each slot are the
        ' tens and units digits of x as ASCII digits, and the slot ends with four zero bytes.
        For x = 0 To 98
            p = {&H7A, &H64, &H61, &H74, &H61, &H5F, CByte(48 + Int(x / 10)), CByte((48 + (x Mod 10))), &H2E, &H62, &H69, &H67, &H0, &H0, &H0, &H0}
            For Each j In p
                ExaFAT(iFAT) = j
                iFAT += 1
            Next
        Next

        For Each i In pFatFind
            ExaFAT(iFAT) = i
            iFAT += 1
        Next

        ' Writes the total entry count little-endian at bytes 1604 to 1607, which completes the
        ' 1608-byte header.
        ExaFAT(iFAT) = TotalFatEntry And &HFF
        ExaFAT(iFAT + 1) = (TotalFatEntry >> 8) And &HFF
        ExaFAT(iFAT + 2) = (TotalFatEntry >> 16) And &HFF
        ExaFAT(iFAT + 3) = (TotalFatEntry >> 24) And &HFF
        iFAT += 4

        ' Moves iFAT to the last four bytes of the array, tf - 3 through tf, and fills them with
        ' &HFF.
        iFAT = tf - 3
        For j = 0 To 3
            ExaFAT(iFAT + j) = &HFF
        Next

        fs = New System.IO.FileStream(path_fat, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
        fs.Write(ExaFAT, 0, ExaFAT.Length)
        fs.Close()

    End Sub

    ''' <summary>
    ''' Combines four bytes with the first byte most significant. For example, bytes 00 00 01 02
    ''' give 258.
    ''' </summary>
    Public Function ReadBigEndianUInt32(ByVal num() As Byte) As UInteger

        ReadBigEndianUInt32 = 0

        ReadBigEndianUInt32 += num(3)
        ReadBigEndianUInt32 += CUInt(num(2)) << 8
        ReadBigEndianUInt32 += CUInt(num(1)) << 16
        ReadBigEndianUInt32 += CUInt(num(0)) << 24

    End Function

    ''' <summary>
    ''' These four constants are compared against computed name hashes in Open_Zbig and
    ''' generate_TronkFat.
    ''' </summary>
    Public Const bescene As UInteger = &HE833ADC4UI
    Public Const fescene As UInteger = &HFDA682C8UI
    Public Const setplays As UInteger = &H7187B537UI
    Public Const script As UInteger = &H4AA7885EUI
    ''' <summary>
    ''' These are compared against the first four name bytes packed big-endian in generate_TronkFat,
    ''' not against computed hashes.
    ''' </summary>
    Public Const Prefix228 As UInteger = &H6D323238UI
    Public Const Prefix432 As UInteger = &H6D343332UI
    Public Const Prefix495 As UInteger = &H6D343935UI
    Public Const Prefix44 As UInteger = &H6D34345FUI
    Public Const Prefix43 As UInteger = &H6D34335FUI
    Public Const Prefix723 As UInteger = &H6D373233UI
    Public Const Prefix726 As UInteger = &H6D373236UI
    Public Const Prefix727 As UInteger = &H6D373237UI
    Public Const Prefix728 As UInteger = &H6D373238UI
    Public Const Prefix222 As UInteger = &H6D323232UI
    Public Const Prefix316 As UInteger = &H6D333136UI
    ''' <summary>
    ''' Initial value of every name hash before any name byte is added.
    ''' </summary>
    Public Const StartHash As Integer = &H47B8A2

    ''' <summary>
    ''' Holds the same four bytes, in big-endian order, as Prefix723.
    ''' </summary>
    Public Prefix723Bytes() As Byte = {&H6D, &H37, &H32, &H33}

End Module
