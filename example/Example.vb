' Flashes a firmware file through BootloaderFrameClient.
' Usage: Example PORT FIRMWARE DESTINATION (1 to 3)
Module Example
    Private ReadOnly klient As New BootloaderFrameClient

    ' Sends one command with jest_odpowiedz cleared, reads the reply and prints what came back.
    Private Function Wykonaj(nazwa As String, polecenie As Action, Optional wynik As Func(Of Object) = Nothing) As Boolean
        ' Cleared first so that a reply stored by an earlier command cannot be taken as this
        ' command's answer.
        jest_odpowiedz = False
        polecenie()
        klient.odbierz_ramke()
        ' wynik is called only when an answer came, so the printed value is the one the reply just
        ' stored.
        Console.WriteLine(nazwa & ": " & If(Not jest_odpowiedz, "no answer", "answered" & If(wynik Is Nothing, "", " " & wynik().ToString())))
        Return jest_odpowiedz
    End Function

    Sub Main(args() As String)
        rs_port_new.PortName = args(0)
        rs_port_new.Open()
        Dim plik = IO.File.ReadAllBytes(args(1))
        przeznaczenie_pliku = CInt(args(2))
        ' These setup results are printed but not checked, so the page loop runs even if one went
        ' unanswered.
        Wykonaj("status read", AddressOf klient.wyslij_polecenie_odczytu_stanu)
        Wykonaj("start the bootloader", AddressOf klient.wyslij_polecenie_uruchomienia_bootloadera)
        Wykonaj("bootloader running", AddressOf klient.sprawdz_czy_botlader_uruchomiony)
        Wykonaj("BIOS version", AddressOf klient.wyslij_polecenie_odczytu_wersji_biosu, Function() odczytany_numer_wersji_biosu)
        Wykonaj("bootloader version", AddressOf klient.odczytaj_wersje_bootloadera, Function() wersja_bootloadera)
        Wykonaj("file destination", AddressOf klient.wyslij_polecenie_o_przeznaczeniu_pliku, Function() potwierdzone_przeznaczenie_pliku)
        ' Rounds up: a 600-byte file gives (600 + 255) \ 256 = 3 pages, the last holding 88 bytes.
        Dim strony = (plik.Length + 255) \ 256, zapisane = 0
        For nr = 0 To strony - 1
            ' Declared inside the loop so each lambda captures its own page number; the conversion
            ' to Int16 overflows past page 32767.
            Dim strona As Int16 = nr
            ' Zeroing pads the short last page with zeros rather than bytes left from the page
            ' before.
            Array.Clear(wysylana_zawartosc_strony, 0, 256)
            Array.Copy(plik, nr * 256, wysylana_zawartosc_strony, 0, Math.Min(256, plik.Length - nr * 256))
            If Not Wykonaj("page " & nr, Sub() klient.wyslij_strone(strona)) Then Exit For
            zapisane += 1
        Next
        Console.WriteLine(zapisane & " of " & strony & " pages written")
        rs_port_new.Close()
    End Sub
End Module
