' A plain stand-in for the device's bootloader, not the device's own code: it answers the frames
' of BootloaderFrameClient as the class expects and writes the pages into an image file.
' Usage: BootloaderDevice PORT IMAGE BIOS_VERSION BOOTLOADER_VERSION
Module BootloaderDevice
    Private port As IO.Ports.SerialPort

    Private Function Bajty(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        For i = 0 To n - 1
            b(i) = port.ReadByte()
        Next
        Return b
    End Function

    Private Function Suma(bajty As IEnumerable(Of Byte)) As Int16
        Dim crc As Int16 = 0
        For Each b In bajty
            crc = crc_xmodem_update(crc, b)
        Next
        Return crc
    End Function

    Sub Main(args() As String)
        port = New IO.Ports.SerialPort(args(0))
        port.Open()
        Dim obraz = IO.File.Open(args(1), IO.FileMode.OpenOrCreate)
        Do
            ' At least five 0xAA, then the address, type and length.
            Dim b As Integer, synchro As Integer = 0
            Do
                b = port.ReadByte()
                If b <> 170 AndAlso synchro >= 5 Then Exit Do
                synchro = If(b = 170, synchro + 1, 0)
            Loop
            Dim naglowek = New Byte() {b}.Concat(Bajty(3)).ToArray()
            ' Length 7: code and CRC; any other (0): code, 258 bytes and CRC.
            Dim ramka = naglowek.Concat(Bajty(If(naglowek(3) = 7, 3, 261))).ToArray()
            Dim dobra = BitConverter.ToInt16(ramka, ramka.Length - 2) = Suma(ramka.Take(ramka.Length - 2))
            Dim kod = ramka(4)
            Dim dane As Byte() = {}
            Select Case kod
                Case 250
                    If dobra Then
                        obraz.Position = (ramka(5) * 256 + ramka(6)) * 256
                        obraz.Write(ramka, 7, 256)
                        obraz.Flush()
                    End If
                    dane = {CByte(If(dobra, 1, 0))}
                Case 21
                    dane = {CByte(args(2))}
                Case 252
                    dane = {CByte(args(3))}
                Case 1, 2, 3, 249
                Case Else
                    Continue Do
            End Select
            If Not dobra AndAlso kod <> 250 Then Continue Do
            Dim odpowiedz = New Byte() {ramka(0), ramka(1), kod, CByte(6 + dane.Length)}.Concat(dane).ToArray()
            odpowiedz = Enumerable.Repeat(CByte(170), 8).Concat(odpowiedz).Concat(BitConverter.GetBytes(Suma(odpowiedz))).ToArray()
            port.Write(odpowiedz, 0, odpowiedz.Length)
        Loop
    End Sub
End Module
