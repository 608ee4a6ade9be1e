''' <summary>
''' All readers and writers share the cursor Idx over ExaTxt. Each call moves it past the bytes it
''' used, so callers must set Idx before a sequence of calls.
''' </summary>
Module Struttura
    Public Idx As UInt32
    Public Const NEGATIVO_INTERO As Short = &H8000S
    Public Const NEGATIVO_ASSOLUTO As Integer = &H80000000I
    Public ExaTxt() As Byte
    Public iFAT As UInt32
    Public ExaFAT() As Byte
    Public Selected As String

    Public Function GSin() As Single
        Dim Sing As String = Nothing
        Dim Q As Short
        For Q = 0 To 3
            Sing = Hex(ExaTxt(Idx + Q)) & Sing
            If Len(Sing) = (1 + Q * 2) Then Sing = "0" & Sing
        Next Q
        Idx = Idx + 4
        Sing = "&H" & Sing
        Return BitConverter.ToSingle(BitConverter.GetBytes(CUInt(Sing)), 0)
    End Function

    ''' <summary>
    ''' Reads a little-endian signed 32-bit value. Bit 7 of the top byte is masked off and
    ''' NEGATIVO_ASSOLUTO is added instead, so the sum never overflows. Bytes FE FF FF FF give
    ''' 16777214 + 2130706432 - 2147483648 = -2.
    ''' </summary>
    Public Function GLng() As Integer
        Dim Lng As Integer
        Lng = ExaTxt(Idx)
        Lng = Lng + ExaTxt(Idx + 1) * 256
        Lng = Lng + ExaTxt(Idx + 2) * 65536
        If (ExaTxt(Idx + 3) And &H80) = &H80 Then
            Lng = Lng + (ExaTxt(Idx + 3) And &H7F) * 16777216 + NEGATIVO_ASSOLUTO
        Else
            Lng = Lng + ExaTxt(Idx + 3) * 16777216
        End If
        Idx = Idx + 4
        Return Lng
    End Function

    ''' <summary>
    ''' Reads a 16-bit value low byte first, handling the sign bit the same way with
    ''' NEGATIVO_INTERO.
    ''' </summary>
    Public Function ReadInt16() As Short
        Dim Int As Short
        Int = ExaTxt(Idx)
        If (ExaTxt(Idx + 1) And &H80) = &H80 Then
            Int = Int + (ExaTxt(Idx + 1) And &H7F) * 256 + NEGATIVO_INTERO
        Else
            Int = Int + ExaTxt(Idx + 1) * 256
        End If
        Idx = Idx + 2
        Return Int
    End Function


    Public Sub GEnd(ByRef Valore As Integer)
        Dim Ctr As Short

        Valore = 0
        For Ctr = 0 To 3
            Valore = (Valore << 8) Or ExaTxt(Idx)
            Idx = Idx + 1
        Next
    End Sub

    ''' <summary>
    ''' Writes four bytes low first by flooring division by powers of 256. For example, 258 gives 02
    ''' 01 00 00, and -1 gives FF FF FF FF.
    ''' </summary>
    Public Sub WriteInt32(ByVal Valore As Integer)
        Dim Ctr As Short

        For Ctr = 0 To 3
            ExaTxt(Idx) = Int(Valore / (256 ^ Ctr)) And &HFF
            Idx = Idx + 1
        Next
    End Sub

    Public Sub WriteInt16(ByVal Valore As Short)
        Dim Ctr As Short

        For Ctr = 0 To 1
            ExaTxt(Idx) = Int(Valore / (256 ^ Ctr)) And &HFF
            Idx = Idx + 1
        Next
    End Sub

    ''' <summary>
    ''' Writes the bytes most significant first, so 258 gives 00 00 01 02.
    ''' </summary>
    Public Sub PEnd(ByVal Valore As Integer)
        Dim Ctr As Short

        For Ctr = 0 To 3
            ExaTxt(Idx) = Int(Valore / (256 ^ (3 - Ctr))) And &HFF
            Idx = Idx + 1
        Next
    End Sub
End Module
