Imports Xunit

' The device end of a socat pseudo-terminal pair, with rs_port_new open on the other end.
Public Class Linia
    Implements IDisposable
    ''' <summary>
    ''' The two-second ReadTimeout makes a missing byte fail the test with a timeout instead of
    ''' hanging it.
    ''' </summary>
    Public ReadOnly urzadzenie As IO.Ports.SerialPort
    Private ReadOnly socat As Process

    Public Sub New()
        Dim katalog = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(katalog)
        Dim a = IO.Path.Combine(katalog, "a"), b = IO.Path.Combine(katalog, "b")
        socat = Process.Start(New ProcessStartInfo("socat", $"-d -d pty,raw,echo=0,link={a} pty,raw,echo=0,link={b}") With {.RedirectStandardError = True, .UseShellExecute = False})
        ' Waits for the log line on standard error, which the -d -d flags enable, so both link
        ' paths exist before they are opened.
        Do Until socat.StandardError.ReadLine().Contains("starting data transfer loop")
        Loop
        ' The client sends and reads through the shared rs_port_new, so the fixture opens it on
        ' the other end.
        rs_port_new.PortName = a
        rs_port_new.Open()
        urzadzenie = New IO.Ports.SerialPort(b) With {.ReadTimeout = 2000}
        urzadzenie.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        rs_port_new.Close()
        urzadzenie.Close()
        socat.Kill()
    End Sub
End Class

''' <summary>
''' One Linia serves every test in the class, while xUnit builds a new class instance, and so runs
''' the constructor, for each test.
''' </summary>
Public Class BootloaderFrameClientTests
    Implements IClassFixture(Of Linia)
    Private ReadOnly urzadzenie As IO.Ports.SerialPort
    Private ReadOnly klient As New BootloaderFrameClient

    Public Sub New(linia As Linia)
        urzadzenie = linia.urzadzenie
        ' Drops bytes left by an earlier test and clears jest_odpowiedz so that an earlier reply
        ' cannot make an assertion pass.
        urzadzenie.DiscardInBuffer()
        jest_odpowiedz = False
    End Sub

    ' Eight 0xAA, the bytes given, then their CRC-16/XMODEM, low byte first.
    Private Shared Function Ramka(ParamArray tresc() As Byte) As Byte()
        Dim suma As Int16 = 0
        For Each b In tresc
            suma = crc_xmodem_update(suma, b)
        Next
        ' BitConverter gives the low byte first on little-endian machines: the sum &H4DF0 becomes
        ' &HF0, &H4D, as in the frame checked below.
        Return Enumerable.Repeat(CByte(170), 8).Concat(tresc).Concat(BitConverter.GetBytes(suma)).ToArray()
    End Function

    ' A bootloader frame from address 1: length byte 0, the code and 258 more bytes.
    Private Shared Function RamkaBootloadera(kod As Byte, Optional reszta() As Byte = Nothing) As Byte()
        ' The header is address 1 with its low byte first, type 0 and length 0, then the code and
        ' 258 zero bytes unless reszta is given.
        Return Ramka(New Byte() {1, 0, 0, 0, kod}.Concat(If(reszta, New Byte(257) {})).ToArray())
    End Function

    ' Asserts that the device end receives exactly these bytes.
    Private Sub Sprawdz(oczekiwane() As Byte)
        Dim b(oczekiwane.Length - 1) As Byte, n As Integer
        ' Read can return fewer bytes than asked for, so the loop runs until the buffer is full.
        While n < b.Length
            n += urzadzenie.Read(b, n, b.Length - n)
        End While
        ' The pause lets any extra bytes arrive, so a frame longer than expected also fails.
        Threading.Thread.Sleep(50)
        Assert.Equal(0, urzadzenie.BytesToRead)
        Assert.Equal(oczekiwane, b)
    End Sub

    Private Sub Odpowiedz(bajty() As Byte)
        urzadzenie.Write(bajty, 0, bajty.Length)
        klient.odbierz_ramke()
    End Sub

    <Fact>
    Public Sub Crc_xmodem_daje_wartosc_kontrolna()
        Dim suma As Int16 = 0
        For Each b In Text.Encoding.ASCII.GetBytes("123456789")
            suma = crc_xmodem_update(suma, b)
        Next
        Assert.Equal(&H31C3S, suma)
    End Sub

    <Fact>
    Public Sub Odczyt_stanu_i_uruchomienie_bootloadera()
        klient.adres = &H1234
        klient.wyslij_polecenie_odczytu_stanu()
        ' Address &H1234 goes out low byte first as &H34, &H12, followed by type 0, length 7 and
        ' code 1.
        Sprawdz(Ramka(&H34, &H12, 0, 7, 1))
        klient.adres = 1
        klient.wyslij_polecenie_uruchomienia_bootloadera()
        Sprawdz(Enumerable.Repeat(CByte(170), 8).Concat(New Byte() {1, 0, 0, 7, &HF9, &HF0, &H4D}).ToArray())
        Odpowiedz(Ramka(1, 0, 249, 6))
        Assert.True(jest_odpowiedz)
        Assert.Equal(249, potwierdzenie)
    End Sub

    <Fact>
    Public Sub Odczyt_wersji_bootloadera()
        klient.odczytaj_wersje_bootloadera()
        Dim wyslana = RamkaBootloadera(252)
        ' 273 = 8 sync bytes + 5 header and code bytes + 258 body bytes + 2 CRC bytes.
        Assert.Equal(273, wyslana.Length)
        Sprawdz(wyslana)
        Odpowiedz(Ramka(1, 0, 252, 7, 42))
        Assert.True(jest_odpowiedz)
        Assert.Equal(42, wersja_bootloadera)
    End Sub

    <Fact>
    Public Sub Wersja_biosu_i_czy_bootloader_uruchomiony()
        klient.wyslij_polecenie_odczytu_wersji_biosu()
        Sprawdz(RamkaBootloadera(21))
        klient.sprawdz_czy_botlader_uruchomiony()
        ' Both calls send the same code-21 frame, and one reply with data byte 9 sets the BIOS
        ' version.
        Sprawdz(RamkaBootloadera(21))
        Odpowiedz(Ramka(1, 0, 21, 7, 9))
        Assert.True(jest_odpowiedz)
        Assert.Equal(9, odczytany_numer_wersji_biosu)
    End Sub

    <Fact>
    Public Sub Polecenie_o_przeznaczeniu_pliku()
        For przeznaczenie As Byte = 1 To 3
            przeznaczenie_pliku = przeznaczenie
            klient.wyslij_polecenie_o_przeznaczeniu_pliku()
            Sprawdz(RamkaBootloadera(przeznaczenie))
            ' A length-6 reply carries no data, and its code is stored as the confirmed
            ' destination.
            Odpowiedz(Ramka(1, 0, przeznaczenie, 6))
            Assert.Equal(przeznaczenie, potwierdzone_przeznaczenie_pliku)
        Next
    End Sub

    <Fact>
    Public Sub Zapis_strony()
        klient.odczytaj_wersje_bootloadera()
        Sprawdz(RamkaBootloadera(252))
        Dim strona = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        strona.CopyTo(wysylana_zawartosc_strony, 0)
        ' Page 300 is &H012C and goes out high byte first as 1, 44; the 256 page bytes follow,
        ' filling the 258-byte body.
        klient.wyslij_strone(300)
        Sprawdz(RamkaBootloadera(250, New Byte() {1, 44}.Concat(strona).ToArray()))
        ' Status byte 0 leaves jest_odpowiedz false, and status byte 1 sets it.
        Odpowiedz(Ramka(1, 0, 250, 7, 0))
        Assert.False(jest_odpowiedz)
        Odpowiedz(Ramka(1, 0, 250, 7, 1))
        Assert.True(jest_odpowiedz)
    End Sub

    <Fact>
    Public Sub Zasady_odbioru_ramki()
        Dim zla = Ramka(1, 0, 249, 6)
        ' Flipping the last CRC byte makes the checksum fail, so the frame gets no answer.
        zla(zla.Length - 1) = zla(zla.Length - 1) Xor CByte(1)
        Odpowiedz(zla)
        Assert.False(jest_odpowiedz)

        ' Short runs of 0xAA broken by 5 come before a good frame, which is still found after
        ' them.
        Odpowiedz(New Byte() {170, 170, 170, 5, 170, 170, 5}.Concat(Ramka(1, 0, 249, 6)).ToArray())
        Assert.True(jest_odpowiedz)

        ' Reset because the frame above left it set.
        jest_odpowiedz = False
        ' Values taken mod 251 do not repeat every 256 bytes, so a shifted copy would not match.
        Dim dane = Enumerable.Range(0, 512).Select(Function(i) CByte(i Mod 251)).ToArray()
        ' The length byte is 200, yet the assertion expects all 512 data bytes in
        ' bufor_debranej_strony_SD.
        Odpowiedz(Ramka(New Byte() {1, 0, 230, 200}.Concat(dane).ToArray()))
        Assert.True(jest_odpowiedz)
        Assert.Equal(dane, bufor_debranej_strony_SD.Take(512))
    End Sub
End Class
