Public Module Wspolne
    ' The port and the reply state that BootloaderFrameClient shares with its caller.
    Public rs_port_new As New IO.Ports.SerialPort
    Public rs_problem As Boolean = False
    Public rs_zajety As Boolean = False
    Public potwierdzenie As Integer = 0
    Public jest_odpowiedz As Boolean = False
    Public potwierdzone_przeznaczenie_pliku As Integer = 0
    Public odczytany_numer_wersji_biosu As Byte = 0
    Public wersja_bootloadera As Byte = 0
    Public bufor_debranej_strony_SD(512) As Byte
    Public przeznaczenie_pliku As Integer = 0
    Public wysylana_zawartosc_strony(255) As Byte

    ' CRC-16/XMODEM (polynomial 0x1021, start 0), one byte at a time. The sum is kept in an
    ' Integer and masked to 16 bits, so no step overflows the Int16 that carries it.
    Public Function crc_xmodem_update(crc As Int16, data As Byte) As Int16
        Dim c As Integer = (crc And &HFFFF) Xor (CInt(data) << 8)
        For i As Integer = 1 To 8
            If (c And &H8000) <> 0 Then
                c = ((c << 1) Xor &H1021) And &HFFFF
            Else
                c = (c << 1) And &HFFFF
            End If
        Next
        If c > &H7FFF Then c = c - &H10000
        Return CShort(c)
    End Function
End Module
